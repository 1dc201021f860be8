' Stand-in for TMaxCommon.CEsitoOperazione(Of T) of the in-house TMaxCommon library, which cannot be had: the result of an
' operation asked to the launcher. Kept in the TMaxCommon namespace (not TalleRio) so that files importing
' GecoWebScraping.Classi still get the C# library's own CEsitoOperazione.
Namespace Global.TMaxCommon
    ''' <summary>Result of an operation whose attached value is of type T (e.g. the launcher's reply).</summary>
    Public Class CEsitoOperazione(Of T)
        Inherits CEsitoOperazione

        Public Sub New()
        End Sub

        Public Sub New(ByVal pEsito As EsitoOperazioneEnum, ByVal pDescrizione As String)
            MyBase.New(pEsito, pDescrizione)
        End Sub

        Public Sub New(ByVal pEsito As EsitoOperazioneEnum, ByVal pCodiceErrore As TipoErroreEnum, ByVal pDescrizione As String)
            MyBase.New(pEsito, pCodiceErrore, pDescrizione)
        End Sub

        ''' <summary>The attached value as T (its default when none or of another type).</summary>
        Public Function GetdatoAggiuntivoTipizzato() As T
            If TypeOf datoAggiuntivo Is T Then Return DirectCast(datoAggiuntivo, T)
            Return Nothing
        End Function

    End Class
End Namespace
