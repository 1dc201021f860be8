''' <summary>
''' The splash and login form: the program's name and version, the username and the password.
''' Confirming checks the credentials with MainController.VerificaCredenziali: a right pair
''' closes the form with OK and makes the user current, a wrong one shows why and asks again.
''' </summary>
Public Class frmSplashELogIn
    Inherits Form

    Private ReadOnly lblTitolo As New Label
    Private ReadOnly lblVersione As New Label
    Private ReadOnly lblUtente As New Label
    Private ReadOnly lblPassword As New Label
    Private ReadOnly lblMessaggio As New Label
    Friend WithEvents txtUtente As New TextBox
    Friend WithEvents txtPassword As New TextBox
    Friend WithEvents cmdOk As New Button
    Friend WithEvents cmdAnnulla As New Button

    Public Sub New()
        Me.Text = "Accesso"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(380, 230)

        ' ProductName and ProductVersion come from the entry assembly's attributes.
        lblTitolo.Text = Application.ProductName
        lblTitolo.Font = New Font(Me.Font.FontFamily, 16, FontStyle.Bold)
        lblTitolo.SetBounds(20, 15, 340, 32)
        lblVersione.Text = "Versione " & Application.ProductVersion
        lblVersione.SetBounds(20, 50, 340, 18)

        lblUtente.Text = "Utente"
        lblUtente.SetBounds(20, 86, 90, 20)
        txtUtente.SetBounds(115, 83, 245, 22)
        lblPassword.Text = "Password"
        lblPassword.SetBounds(20, 116, 90, 20)
        txtPassword.SetBounds(115, 113, 245, 22)
        txtPassword.UseSystemPasswordChar = True

        ' Shows the reason the last Accedi attempt did not log in.
        lblMessaggio.ForeColor = Color.DarkRed
        lblMessaggio.SetBounds(20, 145, 340, 36)

        cmdOk.Text = "Accedi"
        cmdOk.SetBounds(184, 190, 85, 28)
        cmdAnnulla.Text = "Annulla"
        cmdAnnulla.SetBounds(275, 190, 85, 28)
        ' Clicking it, or pressing Esc through CancelButton, ends the dialog with Cancel. Its
        ' Click handler still runs to record the message.
        cmdAnnulla.DialogResult = DialogResult.Cancel

        Me.Controls.AddRange(New Control() {lblTitolo, lblVersione, lblUtente, txtUtente, lblPassword, txtPassword, lblMessaggio, cmdOk, cmdAnnulla})
        ' Enter in either box triggers Accedi.
        Me.AcceptButton = cmdOk
        Me.CancelButton = cmdAnnulla
    End Sub

    ''' <summary>The username typed.</summary>
    Public Property Utente As String
        Get
            ' Lets the caller prefill the username before showing the form and read it afterwards.
            Return txtUtente.Text
        End Get
        Set(value As String)
            txtUtente.Text = value
        End Set
    End Property

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' A blank or spaces-only username stops here, without asking MainController.
        If txtUtente.Text.Trim = "" Then
            lblMessaggio.Text = "Indicare l'utente"
            txtUtente.Focus()
            Exit Sub
        End If
        ' The username is trimmed but the password is passed exactly as typed.
        If MainController.VerificaCredenziali(txtUtente.Text.Trim, txtPassword.Text) Then
            ' With DialogResult OK, ShowDialog returns OK to the caller.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' MainController.UltimoMessaggio holds the text explaining the rejection.
            lblMessaggio.Text = MainController.UltimoMessaggio
            ' Only the password is cleared, so a retry needs just the password typed again.
            txtPassword.Text = ""
            txtPassword.Focus()
        End If
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        ' Records why login ended, for whoever reads UltimoMessaggio after Cancel.
        MainController.UltimoMessaggio = "Accesso annullato"
    End Sub

End Class
