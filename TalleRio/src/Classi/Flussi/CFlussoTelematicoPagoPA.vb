''' <summary>
''' Flusso di avvisi PagoPA: inviato al servizio (tramite il launcher) con un SubmissionId, i suoi gruppi sono
''' CFlussoTelematicoPagoPA_Gruppo e le disposizioni CFlussoTelematicoPagoPA_Disposizione.
''' </summary>
Public Class CFlussoTelematicoPagoPA
    Inherits CFlussoTelematico_Rate

    Public Sub New()
        MyBase.New()
        If Not MainInstaller().InizializzazioneModelliClassiInCorso Then
            LinkOrigine = MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.PagoPA)
        End If
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vDett As CPerDetails = DirectCast(vSender, CPerCollDetails).TrovaDalNome("Gruppi")
        vDett.ClasseElementi = GetType(CFlussoTelematicoPagoPA_Gruppo)
        vDett.AutoCaricamento = True
    End Sub

End Class
