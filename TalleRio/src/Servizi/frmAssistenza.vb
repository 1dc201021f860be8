''' <summary>
''' The support window: the reseller's support contacts, the ticket page and the remote-assistance programs.
''' </summary>
Public Class frmAssistenza
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The controls are built in code with fixed bounds in the constructor, and the label gets its
    ''' text only when the form loads.
    ''' </summary>
    Private ReadOnly lblContatti As New Label
    Private ReadOnly cmdTicket As New Button
    Private ReadOnly cmdSupremo As New Button
    Private ReadOnly cmdRustDesk As New Button
    Private ReadOnly cmdChiudi As New Button

    Public Sub New()
        Me.Text = "Assistenza"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(460, 200)
        lblContatti.SetBounds(12, 12, 436, 110)
        cmdTicket.SetBounds(12, 150, 100, 30)
        cmdTicket.Text = "Ticket"
        cmdSupremo.SetBounds(120, 150, 100, 30)
        cmdSupremo.Text = "Supremo"
        cmdRustDesk.SetBounds(228, 150, 100, 30)
        cmdRustDesk.Text = "RustDesk"
        cmdChiudi.SetBounds(368, 150, 80, 30)
        cmdChiudi.Text = "Chiudi"
        ' Each button handler calls MainInstaller. The two remote-assistance buttons differ only
        ' in the executable name passed to LanciaAssistenzaRemota.
        AddHandler cmdTicket.Click, Sub() MainInstaller.ApriGestioneTicket()
        AddHandler cmdSupremo.Click, Sub() MainInstaller.LanciaAssistenzaRemota(MainInstaller.NomeExeSupremo)
        AddHandler cmdRustDesk.Click, Sub() MainInstaller.LanciaAssistenzaRemota(MainInstaller.NomeExeRustDesk)
        AddHandler cmdChiudi.Click, Sub() Me.Close()
        ' Contacts are read on Load, not in the constructor, so the reseller data is fetched when
        ' the window is first shown rather than when the object is created.
        AddHandler Me.Load, Sub() MostraContatti()
        Me.Controls.AddRange(New Control() {lblContatti, cmdTicket, cmdSupremo, cmdRustDesk, cmdChiudi})
    End Sub

    Private Sub MostraContatti()
        Dim lRivenditore As CGestoreServizi_Rivenditore = MainGestoreServizi.GetAnagraficaRivenditore()
        Dim lTesto As String = "Assistenza " & MainInstaller.Applicazione_GetNome() & vbCrLf & vbCrLf
        ' Both contacts are asked for with the Assistenza and Tecnica kinds. An empty ValoreVoce
        ' means no contact, and each line below is added only when its value is not empty.
        Dim lEmail As String = lRivenditore.GetRecapitoRivenditore("email", eTipoRecapitoRivenditore.Assistenza, eTipoRecapitoRivenditore.Tecnica).ValoreVoce
        Dim lTelefono As String = lRivenditore.GetRecapitoRivenditore("telefono", eTipoRecapitoRivenditore.Assistenza, eTipoRecapitoRivenditore.Tecnica).ValoreVoce
        If lEmail <> "" Then lTesto &= "E-mail: " & lEmail & vbCrLf
        If lTelefono <> "" Then lTesto &= "Telefono: " & lTelefono & vbCrLf
        ' When both values are empty, this single notice replaces them, so the label never shows
        ' just the heading and the customer code.
        If lEmail = "" AndAlso lTelefono = "" Then lTesto &= "Nessun recapito di assistenza ricevuto dal gestore delle licenze." & vbCrLf
        lTesto &= vbCrLf & "Codice cliente: " & MainInstaller.AnagraficaStudio.CodiceCliente
        lblContatti.Text = lTesto
        ' Only the ticket button depends on the demo flag. The remote-assistance buttons stay
        ' enabled either way.
        cmdTicket.Enabled = Not MainInstaller.AnagraficaStudio.IsDemo
    End Sub
End Class
