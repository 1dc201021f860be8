''' <summary>
''' The licence window (ApriGestioneLicenza): customer code, state of the licence, of this workstation and of the
''' support fee; asks the licence server again, registers this workstation, opens the studio's licence data.
''' </summary>
Public Class frmGestioneLicenza
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These controls are created in code. lstStato holds one line per state and is rebuilt from
    ''' scratch by MostraStato after every action.
    ''' </summary>
    Private ReadOnly lblCodice As New Label
    Private ReadOnly lstStato As New ListBox
    Private ReadOnly cmdAggiorna As New Button
    Private ReadOnly cmdAttivaPostazione As New Button
    Private ReadOnly cmdDatiLicenza As New Button
    Private ReadOnly cmdChiudi As New Button

    Public Sub New()
        Me.Text = "Licenza"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(560, 300)
        lblCodice.SetBounds(10, 10, 540, 20)
        lstStato.SetBounds(10, 35, 540, 200)
        cmdAggiorna.SetBounds(10, 250, 130, 30)
        cmdAggiorna.Text = "Verifica sul server"
        cmdAttivaPostazione.SetBounds(150, 250, 130, 30)
        cmdAttivaPostazione.Text = "Attiva postazione"
        cmdDatiLicenza.SetBounds(290, 250, 130, 30)
        cmdDatiLicenza.Text = "Dati licenza"
        cmdChiudi.SetBounds(470, 250, 80, 30)
        cmdChiudi.Text = "Chiudi"
        ' DialogResult.Cancel together with CancelButton closes the dialog on this button or on
        ' Esc, with no click handler needed.
        cmdChiudi.DialogResult = DialogResult.Cancel
        Me.CancelButton = cmdChiudi
        Me.Controls.AddRange(New Control() {lblCodice, lstStato, cmdAggiorna, cmdAttivaPostazione, cmdDatiLicenza, cmdChiudi})
        AddHandler cmdAggiorna.Click, AddressOf Aggiorna
        AddHandler cmdAttivaPostazione.Click, AddressOf AttivaPostazione
        ' Opens the studio data for editing with this form as owner. The state list is not redrawn
        ' afterwards.
        AddHandler cmdDatiLicenza.Click, Sub() MainInstaller.AnagraficaStudio.RichiamaModifica(Nothing, Me)
        AddHandler Me.Load, Sub() MostraStato()
    End Sub

    ''' <summary>
    ''' Reads the licence from MainGestoreServizi again on each call. It lists the demo line only
    ''' for demo licences, then the states of the licence, this workstation and the support fee.
    ''' GetStatoServizio is given True for the licence and fee and False for the workstation.
    ''' </summary>
    Private Sub MostraStato()
        Dim lLicenza As CGestoreServizi_LicenzaGeCo = MainGestoreServizi.GetLicenzaGeCo()
        lblCodice.Text = "Codice cliente: " & MainInstaller.AnagraficaStudio.CodiceCliente & "   -   " & lLicenza.CreaDescrizioneLunga(False)
        lstStato.Items.Clear()
        If lLicenza.IsLicenzaDemo Then lstStato.Items.Add("Licenza DEMO: nessun servizio attivo")
        lstStato.Items.Add(lLicenza.GetStatoServizio(True).Descrizione)
        lstStato.Items.Add("Questa postazione: " & lLicenza.GetPostazioneAttuale().GetStatoServizio(False).Descrizione)
        lstStato.Items.Add(lLicenza.GetCanone().GetStatoServizio(True).Descrizione)
        ' Workstation activation is offered only for non-demo licences.
        cmdAttivaPostazione.Enabled = Not lLicenza.IsLicenzaDemo
    End Sub

    Private Sub Aggiorna(sender As Object, e As EventArgs)
        ' The log is cleared before the download so it holds only what this check writes.
        ' ScaricaDatiOnline(True) then refreshes the data that MostraStato reads again.
        MainGestoreServizi.LOG.Clear()
        MainGestoreServizi.ScaricaDatiOnline(True)
        MostraStato()
    End Sub

    Private Sub AttivaPostazione(sender As Object, e As EventArgs)
        Dim lPostazione As CGestoreServizi_LicenzaGeCo_Postazione = MainGestoreServizi.GetLicenzaGeCo().GetPostazioneAttuale()
        ' A workstation that cannot be activated gets the explanatory warning and no server call.
        ' Otherwise it is sent to the web with both flags True.
        If Not lPostazione.PuòEssereAttivata() Then
            lPostazione.AvvisoPostazioneLicenzaNonAttivi()
        Else
            lPostazione.AggiornaPostazioneSuWeb(True, True)
        End If
        ' The list is redrawn in both branches, so it shows any change the activation made.
        MostraStato()
    End Sub
End Class
