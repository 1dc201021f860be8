''' <summary>
''' Le opzioni generali di una stampa: se e come riportare la data di stampa (data scelta, forma
''' breve o lunga, ora). La data scelta vale anche per le stampe successive della sessione.
''' </summary>
Public Class frmOpzioniStampaGenerali
    Inherits Form

    ''' <summary>
    ''' Set by MostraOpzioniStampaGenerali. cmdOK writes the four parameters back into it.
    ''' </summary>
    Private mOpzioniStampa As COpzioniStampa

    Private ReadOnly lblTitolo As New Label
    Private WithEvents chkMostraDataStampa As New CheckBox
    Private ReadOnly dtpDataStampa As New DateTimePicker
    Private ReadOnly chkDataStampaBreve As New CheckBox
    Private ReadOnly chkOraStampa As New CheckBox
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdAnnulla As New Button

    Public Sub New()
        Me.Text = "Opzioni generali di stampa"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(420, 260)
        Me.MinimizeBox = False
        Me.MaximizeBox = False

        ' Controls use absolute positions. The date controls are indented under the box that
        ' enables them.
        lblTitolo.SetBounds(12, 8, 380, 36)
        chkMostraDataStampa.SetBounds(12, 50, 380, 22)
        chkMostraDataStampa.Text = "Riporta la data di stampa"
        dtpDataStampa.SetBounds(32, 76, 160, 22)
        dtpDataStampa.Format = DateTimePickerFormat.Short
        chkDataStampaBreve.SetBounds(32, 104, 360, 22)
        chkDataStampaBreve.Text = "Data in forma breve (gg/mm/aaaa)"
        chkOraStampa.SetBounds(32, 130, 360, 22)
        chkOraStampa.Text = "Riporta anche l'ora"
        cmdOK.SetBounds(196, 180, 96, 28)
        cmdOK.Text = "OK"
        cmdAnnulla.SetBounds(298, 180, 96, 28)
        cmdAnnulla.Text = "Annulla"
        Me.Controls.AddRange(New Control() {lblTitolo, chkMostraDataStampa, dtpDataStampa, chkDataStampaBreve, chkOraStampa, cmdOK, cmdAnnulla})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdAnnulla
    End Sub

    Public Sub MostraOpzioniStampaGenerali(pChiamante As Form, pOpzioniStampa As COpzioniStampa, pTitolo As String, pSottotitolo As String)
        mOpzioniStampa = pOpzioniStampa
        lblTitolo.Text = Txt_ConcatenaStringa(pTitolo, pSottotitolo, vbCrLf, False)

        chkMostraDataStampa.Checked = CBool(mOpzioniStampa.TrovaParametroPerNomeProprietà("MostraDataStampa", True, True, True).ValoreStringa)
        ' The default passed here is the date confirmed last in this session, or today while
        ' gUltimaDataStampa is still Date.MinValue.
        dtpDataStampa.Value = CDate(mOpzioniStampa.TrovaParametroPerNomeProprietà("DataStampa", True, IIf(gUltimaDataStampa = Date.MinValue, Today.Date, gUltimaDataStampa), False).ValoreStringa)
        chkDataStampaBreve.Checked = CBool(mOpzioniStampa.TrovaParametroPerNomeProprietà("DataStampaBreve", True, False, True).ValoreStringa)
        chkOraStampa.Checked = CBool(mOpzioniStampa.TrovaParametroPerNomeProprietà("OraStampa", True, False, True).ValoreStringa)
        ' Setting Checked raises CheckedChanged only when the value changes, so the enabled state
        ' is set explicitly for the values just loaded.
        AggiornaAbilitazioni()

        ' Shown modally with the caller as owner. The call returns when OK or Annulla closes the
        ' form.
        Me.ShowDialog(pChiamante)
    End Sub

    Private Sub AggiornaAbilitazioni()
        ' When the date is not shown, the date, short-form and time controls are disabled but keep
        ' their values, and OK still saves them.
        dtpDataStampa.Enabled = chkMostraDataStampa.Checked
        chkDataStampaBreve.Enabled = chkMostraDataStampa.Checked
        chkOraStampa.Enabled = chkMostraDataStampa.Checked
    End Sub

    Private Sub chkMostraDataStampa_CheckedChanged(sender As Object, e As EventArgs) Handles chkMostraDataStampa.CheckedChanged
        AggiornaAbilitazioni()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        mOpzioniStampa.TrovaParametroPerNomeProprietà("MostraDataStampa", True, True, True).ValoreStringa = CStr(chkMostraDataStampa.Checked)
        ' Only the date part is stored, so any time in the picker is dropped.
        mOpzioniStampa.TrovaParametroPerNomeProprietà("DataStampa", True, Today.Date, False).ValoreStringa = CStr(dtpDataStampa.Value.Date)
        mOpzioniStampa.TrovaParametroPerNomeProprietà("DataStampaBreve", True, False, True).ValoreStringa = CStr(chkDataStampaBreve.Checked)
        mOpzioniStampa.TrovaParametroPerNomeProprietà("OraStampa", True, False, True).ValoreStringa = CStr(chkOraStampa.Checked)
        ' Remembered for the session, so the next call uses this date as the default for
        ' DataStampa.
        gUltimaDataStampa = dtpDataStampa.Value.Date
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        ' Nothing is written, so the parameters and gUltimaDataStampa keep their previous values.
        ' The modal result is Cancel.
        Me.Close()
    End Sub

End Class
