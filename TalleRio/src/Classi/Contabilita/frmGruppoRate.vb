''' <summary>
''' L'editor di un gruppo di rate (CGruppoRate): l'editor generico dei suoi campi, delle scadenze, delle ripartizioni e
''' delle anagrafiche, con il pulsante che calcola le rate delle scadenze (CalcolaRate: le ordinarie dal preventivo
''' dell'esercizio ripartito per millesimi, le straordinarie dalle ripartizioni); il numero delle rate calcolate si
''' legge in "Numero Scadenze" e le rate nelle anagrafiche.
''' </summary>
Public Class frmGruppoRate
    Inherits frmEditorGenerico

    Private WithEvents cmdCalcolaRate As New Button

    Protected Overrides Sub AggiungiControlliAggiuntivi()
        cmdCalcolaRate.Text = "Calcola rate"
        cmdCalcolaRate.AutoSize = True
        AggiungiRiga("Rate", cmdCalcolaRate)
    End Sub

    Private Sub cmdCalcolaRate_Click(sender As Object, e As EventArgs) Handles cmdCalcolaRate.Click
        Dim vGruppo As CGruppoRate = TryCast(Elemento, CGruppoRate)
        If vGruppo Is Nothing Then Exit Sub
        If Not AssignedAndSet(vGruppo.LinkEsercizio) Then
            MSMsgBox("Indicare l'esercizio del gruppo di rate", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Cursor = Cursors.WaitCursor
        Try
            vGruppo.CalcolaRate(Date.MinValue, Nothing, eTipoSpalmaImportoSuRate.eTSISR_InPercentuale)
        Finally
            Cursor = Cursors.Default
        End Try
        AggiornaControlli()
    End Sub

End Class
