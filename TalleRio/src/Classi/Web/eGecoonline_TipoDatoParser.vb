''' <summary>
''' Il tipo di dato scambiato col sito condominiale (il parser che lo tratta).
''' 0 = nessuno (CPerElement.GetParserGeCoOnline).
''' </summary>
Public Enum eGecoonline_TipoDatoParser
    NonDefinito = 0
    Amministratore = 1
    Condominio = 2
    Anagrafica = 3
    Esercizio = 4
    Unità_Immobiliare = 5
    RegolaRipartizione = 6
    Download_Allegato_Generico = 7
    SchedaLavoro_Intervento = 8
End Enum
