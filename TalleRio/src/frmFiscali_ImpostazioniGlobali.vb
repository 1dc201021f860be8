''' <summary>
''' Settings form for the fiscal area: pressing Escape closes it, and loading it copies the top
''' panel's title into the window caption. Loading also reads one flag from the global version
''' configuration, which decides whether three controls are visible and whether the per-recipient
''' merge checkbox gets an asterisk. A button has the fiscal manager load the list of
''' municipalities.
''' </summary>
Public Class frmFiscali_ImpostazioniGlobali
    Private Sub frmAgenda_ImpostazioniUtente_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub frmFlussoEntratel_ImpostazioniGlobali_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.MsTopPanel.Titolo

        ' When the flag is off, the warning label, the 770 comparison checkbox and the old
        ' connection method checkbox stay hidden, and no asterisk is added.
        Dim bGestisciOggettoGenerico As Boolean = FunzioniGlobali.gConfigurazioneVersione.IsOggettoGenericoVisibile()
        Me.lblAvvisoCUAccorpate.Visible = bGestisciOggettoGenerico
        Me.chkConfrontoCU_770.Visible = bGestisciOggettoGenerico
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Visible = bGestisciOggettoGenerico

        If bGestisciOggettoGenerico Then
            ' The asterisk is appended only when the warning label is visible.
            Me.chkCUAccorpaModelliPerPercipiente.Text = Me.chkCUAccorpaModelliPerPercipiente.Text & "*"
        End If

    End Sub

    Private Sub txtCodiceAttività_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCodiceAttività.TextChanged

    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click

    End Sub

    Private Sub cmdVerificaElencoComuni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVerificaElencoComuni.Click
        ' A fiscal manager is fetched on every click rather than kept in a field.
        Dim gestoreFiscali = FunzioniEStampeBralaTix.MainGestoreFiscali()
        gestoreFiscali.CaricaElencoComuni(True)
    End Sub

    Private Sub chkCassettoFiscale_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCassettoFiscale.CheckedChanged

    End Sub
End Class
