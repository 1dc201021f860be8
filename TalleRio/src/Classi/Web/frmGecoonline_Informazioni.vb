''' <summary>
''' Informazioni sul sito condominiale: indirizzo, stato del servizio su questa postazione e
''' ultimo esito dello scambio dati.
''' </summary>
Public Class frmGecoonline_Informazioni
    Inherits Form

    Private ReadOnly txtInformazioni As New TextBox
    Private WithEvents cmdChiudi As New Button

    Public Sub New()
        Text = "SITO CONDOMINIALE - INFORMAZIONI"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(560, 360)
        ' The window has a fixed purpose, so the minimize and maximize boxes are turned off.
        MinimizeBox = False
        MaximizeBox = False

        txtInformazioni.Multiline = True
        txtInformazioni.ReadOnly = True
        txtInformazioni.ScrollBars = ScrollBars.Vertical
        txtInformazioni.Dock = DockStyle.Fill

        cmdChiudi.Text = "Chiudi"
        cmdChiudi.Dock = DockStyle.Bottom
        cmdChiudi.DialogResult = DialogResult.OK
        AcceptButton = cmdChiudi
        ' Chiudi is both the accept and the cancel button, so Enter and Esc both close the window
        ' with OK.
        CancelButton = cmdChiudi

        Controls.Add(txtInformazioni)
        Controls.Add(cmdChiudi)
    End Sub

    ''' <summary>
    ''' The text is built once on each opening; values that change later are not refreshed while the
    ''' window stays open.
    ''' </summary>
    Private Sub frmGecoonline_Informazioni_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim vRighe As New List(Of String)
        vRighe.Add("Indirizzo del sito: " & MainGecoonline.GetURL_Servizio())
        vRighe.Add("Servizio utilizzabile su questa postazione: " & If(MainGecoonline.VerificaServizio(Nothing, False), "sì", "no"))
        vRighe.Add("Sincronizzazione in corso: " & If(MainGecoonline.SincronizzazioneInCorso, "sì", "no"))
        vRighe.Add("Dati ricevuti da approvare: " & MainGecoonline.InviaRicevi.DatiRicevuti.DaApprovare.Count)
        ' The "Ultime operazioni" section is added only when the log has entries, with one line
        ' per message.
        If MainGecoonline.LOG.Count > 0 Then
            vRighe.Add("")
            vRighe.Add("Ultime operazioni:")
            For Each vMsg As CMessaggio In MainGecoonline.LOG
                vRighe.Add(" - " & vMsg.Testo)
            Next
        End If
        txtInformazioni.Text = String.Join(vbCrLf, vRighe)
        ' Moving the caret to the start keeps the first lines in view.
        txtInformazioni.SelectionStart = 0
    End Sub

End Class
