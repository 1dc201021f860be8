''' <summary>
''' The online privacy notices window: state of the privacy service and link to the privacy site of the edition
''' (URL_Privacy).
''' </summary>
Public Class frmPrivacyOnline
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblStato As New Label
    Private ReadOnly lnkSito As New LinkLabel
    Private ReadOnly cmdInformazioni As New Button
    Private ReadOnly cmdChiudi As New Button

    ''' <summary>
    ''' The same code is passed to the licence-service window and to GetServizioPrincipale, so the
    ''' button and the label refer to one service.
    ''' </summary>
    Public Const CODICE_SERVIZIO As String = "PRI"

    Public Sub New()
        Me.Text = "Informativa privacy online"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(460, 170)
        lblStato.SetBounds(12, 12, 436, 70)
        lnkSito.SetBounds(12, 90, 436, 20)
        cmdInformazioni.SetBounds(12, 125, 120, 30)
        cmdInformazioni.Text = "Stato servizio"
        cmdChiudi.SetBounds(368, 125, 80, 30)
        cmdChiudi.Text = "Chiudi"
        ' The button opens the licence window for CODICE_SERVIZIO, and the state itself is read
        ' only on Load.
        AddHandler cmdInformazioni.Click, Sub() MainGestoreServizi.ApriFormLicenzaServizio(CODICE_SERVIZIO)
        AddHandler cmdChiudi.Click, Sub() Me.Close()
        AddHandler lnkSito.LinkClicked, AddressOf ApriSito
        AddHandler Me.Load, Sub() MostraStato()
        Me.Controls.AddRange(New Control() {lblStato, lnkSito, cmdInformazioni, cmdChiudi})
    End Sub

    Private Sub MostraStato()
        ' The label shows the description from GetStatoServizio(True) of the service returned for
        ' CODICE_SERVIZIO.
        lblStato.Text = MainGestoreServizi.GetServizioPrincipale(CODICE_SERVIZIO, True, False).GetStatoServizio(True).Descrizione
        lnkSito.Text = MainInstaller.Applicazione_GetURLPrivacyOnline(False, True)
        ' The link is hidden when the edition's URL_Privacy is Nothing or empty, whatever text
        ' Applicazione_GetURLPrivacyOnline returned above.
        lnkSito.Visible = If(gConfigurazioneVersione.File.URL_Privacy, "") <> ""
    End Sub

    Private Sub ApriSito(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            ' The link text itself is what gets started, so the label must hold the full address.
            ' Any error becomes a message box.
            Process.Start(lnkSito.Text)
        Catch ex As Exception
            MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub
End Class
