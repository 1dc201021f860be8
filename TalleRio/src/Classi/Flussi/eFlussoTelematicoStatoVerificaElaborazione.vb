''' <summary>
''' Esito della verifica di una disposizione prima della registrazione.
''' </summary>
Public Enum eFlussoTelematicoStatoVerificaElaborazione
    Non_Definito = 0
    Elaborabile = 1
    Codice_Bollettino_Non_Valido = 2
    Dati_Non_Corrispondenti = 3
    Eiste_Registrazione_Simile = 4
    Esercizio_Non_Trovato = 5
    Nominativo_Non_Associato = 6
    Oggetto_DB_Non_Associato = 7
End Enum
