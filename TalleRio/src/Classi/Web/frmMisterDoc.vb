''' <summary>
''' Le richieste fatte sul sito MisterDoc: filtro per date, elenco delle richieste con stato e
''' documenti, scarico dei documenti nuovi nella cartella del servizio e invio di nuove
''' richieste.
''' </summary>
Public Class frmMisterDoc
    Inherits Form

    Private ReadOnly pnlFiltri As New FlowLayoutPanel
    Private ReadOnly dtpDal As New DateTimePicker
    Private ReadOnly dtpAl As New DateTimePicker
    Private ReadOnly chkEscludiTerminate As New CheckBox
    Private WithEvents cmdAggiorna As New Button
    Private WithEvents cmdNuovaRichiesta As New Button
    Private WithEvents cmdScaricaDocumenti As New Button
    Private ReadOnly lvwRichieste As New ListView
    ''' <summary>
    ''' One collection is reused by every refresh; Aggiorna sets its filter fields before each
    ''' download.
    ''' </summary>
    Private ReadOnly mRichieste As New CMisterDoc_RichiesteSuSito

    Public Sub New()
        Text = "RICHIESTE " & MainGestoreMisterDoc.GetNomeServizio.ToUpper
        Size = New Size(900, 520)

        ' The start date is active and set three months back; the end date is unchecked, so by
        ' default DataFine stays Nothing and the range is open-ended.
        dtpDal.ShowCheckBox = True
        dtpDal.Value = Today.AddMonths(-3)
        dtpAl.ShowCheckBox = True
        dtpAl.Checked = False
        chkEscludiTerminate.Text = "Escludi le terminate"
        chkEscludiTerminate.AutoSize = True
        ' Terminated requests are excluded by default.
        chkEscludiTerminate.Checked = True
        cmdAggiorna.Text = "Aggiorna dal sito"
        cmdAggiorna.AutoSize = True
        cmdNuovaRichiesta.Text = "Nuova richiesta..."
        cmdNuovaRichiesta.AutoSize = True
        cmdScaricaDocumenti.Text = "Scarica documenti nuovi"
        cmdScaricaDocumenti.AutoSize = True
        pnlFiltri.Dock = DockStyle.Top
        pnlFiltri.AutoSize = True
        pnlFiltri.Controls.AddRange(New Control() {New Label With {.Text = "Dal", .AutoSize = True}, dtpDal, New Label With {.Text = "al", .AutoSize = True}, dtpAl, chkEscludiTerminate, cmdAggiorna, cmdScaricaDocumenti, cmdNuovaRichiesta})

        lvwRichieste.View = View.Details
        lvwRichieste.FullRowSelect = True
        lvwRichieste.Dock = DockStyle.Fill
        lvwRichieste.Columns.Add("Condominio", 200)
        lvwRichieste.Columns.Add("Data", 90)
        lvwRichieste.Columns.Add("Servizio", 150)
        lvwRichieste.Columns.Add("Richiesta", 260)
        lvwRichieste.Columns.Add("Stato", 150)
        lvwRichieste.Columns.Add("Documenti", 80)

        ' The Fill list is added before the auto-sized filter panel, so the panel takes the top
        ' edge and the list fills the rest.
        Controls.Add(lvwRichieste)
        Controls.Add(pnlFiltri)
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        Aggiorna()
    End Sub

    ''' <summary>
    ''' Public, so it can be called from outside as well as from the refresh button.
    ''' </summary>
    Public Sub Aggiorna()
        ' Clearing the log first means the message window shows only this run's messages.
        MainGestoreMisterDoc.LOG.Clear()
        ' An unchecked picker passes Nothing; a checked one passes only the date part.
        mRichieste.DataInizio = If(dtpDal.Checked, dtpDal.Value.Date, Nothing)
        mRichieste.DataFine = If(dtpAl.Checked, dtpAl.Value.Date, Nothing)
        mRichieste.EscludiTerminate = chkEscludiTerminate.Checked
        Cursor = Cursors.WaitCursor
        ' The wait cursor stays on while the requests are downloaded from the site.
        mRichieste.ScaricaRichieste()
        Cursor = Cursors.Default
        ' The rows are rebuilt from scratch on each refresh from the collection just downloaded.
        lvwRichieste.Items.Clear()
        For Each vRichiesta As CMisterDoc_RichiestaSuSito In mRichieste.GetRichieste(True, False, FunzioniEStampeBralaTix.eTipoOrdinamento.eTO_Data)
            Dim vItem As ListViewItem = lvwRichieste.Items.Add(vRichiesta.getCampo("Calc_GruppoCondominio").AsString)
            vItem.SubItems.Add(FormattaData(vRichiesta.DataRichiesta, eTipoFormatoData.eTFD_Italiano))
            vItem.SubItems.Add(vRichiesta.getCampo("Calc_Tipo").AsString)
            vItem.SubItems.Add(Txt_ConcatenaStringa(vRichiesta.Riferimento, vRichiesta.Descrizione, " - ", False))
            vItem.SubItems.Add(Txt_ConcatenaStringa(vRichiesta.getCampo("Calc_Stato").AsString, vRichiesta.DescrizioneNuoviDati, " - ", False))
            vItem.SubItems.Add(CStr(vRichiesta.Documenti.Count))
            ' The Tag keeps the request so the download button can reach its documents.
            vItem.Tag = vRichiesta
        Next
        MostraLog()
    End Sub

    ''' <summary>Scarica nella cartella del servizio i documenti nuovi delle richieste scaricabili.</summary>
    Private Sub cmdScaricaDocumenti_Click(sender As Object, e As EventArgs) Handles cmdScaricaDocumenti.Click
        MainGestoreMisterDoc.LOG.Clear()
        Dim sCartella As String = MainGestoreMisterDoc.GetCartella()
        ' If GetCartella returns no folder, the download stops without a message.
        If sCartella = "" Then Exit Sub
        ' Only requests currently in the list are handled, so Aggiorna must have filled it first.
        For Each vItem As ListViewItem In lvwRichieste.Items
            Dim vRichiesta As CMisterDoc_RichiestaSuSito = CType(vItem.Tag, CMisterDoc_RichiestaSuSito)
            ' Requests in the DownloadBloccato state are skipped entirely.
            If vRichiesta.Stato = eMisterDoc_StatoRisposta.DownloadBloccato Then Continue For
            For Each vDoc As CMisterDoc_Documento In vRichiesta.Documenti
                ' Only documents flagged Nuovo are downloaded; the others are left alone.
                If Not vDoc.Nuovo Then Continue For
                Dim sFile As String = IO.Path.Combine(sCartella, FILE_FixName(vDoc.NomeFile))
                ' Only successful downloads add a log entry here.
                If MainGestoreMisterDoc.ScaricaDocumento(vDoc, sFile) Then
                    MainGestoreMisterDoc.LOG.Add(New CMessaggio(My.Resources.Lvw_Ok16, vDoc.NomeFile & " scaricato in " & sCartella, CGestoreMisterDoc.GRUPPO_LOG, "", False))
                End If
            Next
        Next
        MostraLog()
    End Sub

    Private Sub cmdNuovaRichiesta_Click(sender As Object, e As EventArgs) Handles cmdNuovaRichiesta.Click
        Dim vFrm As New frmMisterDoc_InviaRichieste
        ' Opens modally; the request list is not refreshed when it closes.
        vFrm.ShowDialog(Me)
    End Sub

    Private Sub MostraLog()
        ' MostraLog opens the message window only when the log has entries.
        If MainGestoreMisterDoc.LOG.Count = 0 Then Exit Sub
        Dim vFrm As New frmMessaggio
        vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, MainGestoreMisterDoc.LOG, Text, "", "Collegamento al sito", "Dettagli")
    End Sub

End Class
