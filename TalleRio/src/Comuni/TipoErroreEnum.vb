' Stand-in for TMaxCommon.TipoErroreEnum of the in-house TMaxCommon library, which cannot be had: the result of an
' operation asked to the launcher. Kept in the TMaxCommon namespace (not TalleRio) so that files importing
' GecoWebScraping.Classi still get the C# library's own CEsitoOperazione.
Namespace Global.TMaxCommon
    ''' <summary>Error code of a failed operation; Nessuno when there is none.</summary>
    Public Enum TipoErroreEnum
        Nessuno = 0
        ErroreGenerico = 1
    End Enum
End Namespace
