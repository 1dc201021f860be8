''' <summary>The warning shown when a function is refused by the licence, support-fee or workstation check.</summary>
Public Class frmCanoneGeCoNonPagato
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The labels are filled only by Mostra, so an instance shows empty texts until Mostra is
    ''' called.
    ''' </summary>
    Private ReadOnly lblTitolo As New Label
    Private ReadOnly lblTesto As New Label
    Private ReadOnly lnkPannello As New LinkLabel
    Private ReadOnly cmdOk As New Button

    Public Sub New()
        Me.Text = "Licenza"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(460, 200)
        lblTitolo.SetBounds(12, 12, 436, 40)
        lblTitolo.Font = New Font(Me.Font.FontFamily, 11, FontStyle.Bold)
        lblTesto.SetBounds(12, 60, 436, 70)
        lnkPannello.SetBounds(12, 140, 300, 20)
        lnkPannello.Text = "Apri il pannello cliente"
        cmdOk.SetBounds(368, 160, 80, 28)
        cmdOk.Text = "OK"
        cmdOk.DialogResult = DialogResult.OK
        Me.AcceptButton = cmdOk
        Me.Controls.AddRange(New Control() {lblTitolo, lblTesto, lnkPannello, cmdOk})
        ' The link opens the customer panel through MainGestoreServizi, and Mostra decides whether
        ' it is visible.
        AddHandler lnkPannello.LinkClicked, Sub() MainGestoreServizi.ApriPannelloCliente()
    End Sub

    ''' <summary>Shows pTitolo and pTesto until the user closes the window.</summary>
    Public Sub Mostra(pTitolo As String, pTesto As String)
        lblTitolo.Text = pTitolo
        lblTesto.Text = pTesto
        ' The link is hidden for demo installations and when the edition has no customer panel
        ' URL. If(..., "") treats a Nothing URL like an empty one.
        lnkPannello.Visible = Not MainInstaller.AnagraficaStudio.IsDemo AndAlso If(gConfigurazioneVersione.File.URL_PannelloUtente, "") <> ""
        ' ShowDialog blocks until OK or the window is closed, so the caller resumes only after the
        ' user has dismissed the warning.
        Me.ShowDialog()
    End Sub
End Class
