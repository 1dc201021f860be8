' Stand-in for TMaxCommon.EsitoOperazioneEnum of the in-house TMaxCommon library, which cannot be had: the result of an
' operation asked to the launcher. Kept in the TMaxCommon namespace (not TalleRio) so that files importing
' GecoWebScraping.Classi still get the C# library's own CEsitoOperazione.
Namespace Global.TMaxCommon
    ''' <summary>Outcome of an operation.</summary>
    Public Enum EsitoOperazioneEnum
        Ok = 0
        Warning = 1
        Errore = 2
    End Enum
End Namespace
