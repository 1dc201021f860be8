''' <summary>
''' The data a column of a CSV file of people may hold (CCSV_AssociaCampo.IdentificativoCampo).
''' </summary>
Public Enum TCSV_AssociaCampo
    eTC_NonDefinito = 0
    eTC_Codice = 1
    eTC_RagioneSociale = 2
    eTC_Cognome = 3
    eTC_Nome = 4
    eTC_CodiceFiscale = 5
    eTC_PiVa = 6
    eTC_Indirizzo = 7
    eTC_Civico = 8
    eTC_CAP = 9
    eTC_Comune = 10
    eTC_Provincia = 11
    eTC_Telefono = 12
    eTC_Cellulare = 13
    eTC_Email = 14
    eTC_PEC = 15
    eTC_Sesso = 16
    eTC_DataNascita = 17
    eTC_ComuneNascita = 18
    eTC_IBAN = 19
    eTC_Note = 20
End Enum
