''' <summary>Helpers of frmMain for the services: the web notices and the licence window.</summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Shows the web notices from the last ones seen (or pAvviso alone when given), marks them as seen and stops the
    ''' blinking of the notices label.
    ''' </summary>
    Public Sub AvvisiWeb_Mostra(ByRef pAvviso As CAvvisiWeb_Dettaglio, pTimer As Timer, pEtichetta As ToolStripStatusLabel)
        Dim lAvvisi As New List(Of CAvvisiWeb_Dettaglio)
        If pAvviso IsNot Nothing Then
            lAvvisi.Add(pAvviso)
        Else
            Dim lWeb As New CAvvisiWeb
            lWeb.ServerTest = MainGestoreServizi.ServerTest
            lWeb.DataInizio = lWeb.GetVistiFinoA
            If lWeb.DataInizio = Date.MinValue OrElse lWeb.DataInizio < Today.AddMonths(-3) Then lWeb.DataInizio = Today.AddMonths(-3)
            lAvvisi.AddRange(lWeb.Avvisi)
        End If
        If pTimer IsNot Nothing Then pTimer.Stop()
        If pEtichetta IsNot Nothing Then
            pEtichetta.BackColor = Color.Transparent
            pEtichetta.Text = "Nessun nuovo avviso"
        End If
        If lAvvisi.Count = 0 Then
            MSMsgBox("Nessun nuovo avviso", Nothing, MsgBoxStyle.Information, "Avvisi")
            Exit Sub
        End If
        Dim lForm As New frmNotifiche
        lForm.Text = "Avvisi"
        Dim lNotifiche As New List(Of CNotifica)
        For Each lAvviso As CAvvisiWeb_Dettaglio In lAvvisi
            lNotifiche.Add(lAvviso.CreaNotifica())
        Next
        lForm.Carica(lNotifiche)
        lForm.Show()
        CAvvisiWeb.SetVistiFinoA(Today)
    End Sub

    ''' <summary>
    ''' The licence window: the state of the licence, of this workstation and of the support fee, after asking the
    ''' licence server again.
    ''' </summary>
    Public Sub ApriGestioneLicenza()
        Dim lForm As New frmGestioneLicenza
        lForm.ShowDialog()
    End Sub

End Module
