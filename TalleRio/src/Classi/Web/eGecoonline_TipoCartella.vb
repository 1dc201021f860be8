''' <summary>
''' Il tipo di cartella del sito condominiale in cui si pubblica.
''' </summary>
Public Enum eGecoonline_TipoCartella
    Notizia = 1
    Allegati = 2
End Enum
