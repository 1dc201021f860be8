''' <summary>
''' The warning shown at start-up while the licence server reports payments in arrears, with the date the arrears
''' were first seen.
''' </summary>
Public Class frmLicenza_ProblemiSituazioneContabile
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblTesto As New Label
    Private ReadOnly cmdOk As New Button

    Public Sub New()
        Me.Text = "Situazione contabile"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(460, 170)
        lblTesto.SetBounds(12, 12, 436, 110)
        cmdOk.SetBounds(368, 130, 80, 28)
        cmdOk.Text = "OK"
        cmdOk.DialogResult = DialogResult.OK
        Me.AcceptButton = cmdOk
        Me.Controls.AddRange(New Control() {lblTesto, cmdOk})
    End Sub

    ''' <summary>Shows the warning; pDataInizio is the first day the arrears were reported.</summary>
    Public Sub Mostra(pDataInizio As Date)
        Dim lGiorni As Integer = CInt(Math.Max(0, (Today - pDataInizio.Date).TotalDays))
        lblTesto.Text = "Risultano pagamenti non regolari per la licenza di " & MainInstaller.Applicazione_GetNome() &
                        " dal " & pDataInizio.ToString("dd/MM/yyyy") & " (" & lGiorni & " giorni)." & vbCrLf & vbCrLf &
                        "Per evitare la sospensione dei servizi contattare l'amministrazione o verificare la situazione nel pannello cliente."
        Me.ShowDialog()
    End Sub
End Class
