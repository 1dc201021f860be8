''' <summary>
''' L'operazione chiesta dal sito per un dato ricevuto.
''' </summary>
Public Enum eGecoonline_DatiRicevuti_Operazione
    NonDefinita = 0
    Inserimento = 1
    Modifica = 2
    Eliminazione = 3
End Enum
