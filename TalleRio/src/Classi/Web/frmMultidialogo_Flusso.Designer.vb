''' <summary>
''' La disposizione della maschera del flusso di postalizzazione (parte che il codice della
''' maschera dava per esistente): dati del flusso in alto, barra dei canali, pannelli dei canali
''' (posta, email, SMS, bollettini) e pulsanti di invio e chiusura; menu contestuale delle liste.
''' I controlli si legano ai campi del flusso col Tag.
''' </summary>
Partial Public Class frmMultidialogo_Flusso
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents tlbCanali As System.Windows.Forms.ToolStrip
    Friend WithEvents colInviareA_Posta As System.Windows.Forms.ColumnHeader
    Friend WithEvents colInviareA_Email As System.Windows.Forms.ColumnHeader
    Friend WithEvents colNome_SMS As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDescrizione_BPP As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblDescrizione As System.Windows.Forms.Label
    Friend WithEvents lblTipoFlusso As System.Windows.Forms.Label
    Friend WithEvents lblOggettoEmail As System.Windows.Forms.Label
    Friend WithEvents lblTestoEmail As System.Windows.Forms.Label
    Friend WithEvents lblSendCode As System.Windows.Forms.Label
    Friend WithEvents cmdInviaFlusso As MSControls.MSButton
    Friend WithEvents cmdBozza As MSControls.MSButton
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents cmdAnnulla As MSControls.MSButton
    Friend WithEvents mnuLvw As System.Windows.Forms.ContextMenuStrip

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Function NuovoPulsante(pTesto As String, pLarghezza As Integer) As MSControls.MSButton
        Dim vPulsante As New MSControls.MSButton
        vPulsante.Text = pTesto
        vPulsante.Size = New System.Drawing.Size(pLarghezza, 26)
        Return vPulsante
    End Function

    Private Function NuovaEtichetta(pTesto As String, pX As Integer, pY As Integer) As System.Windows.Forms.Label
        Return New System.Windows.Forms.Label With {.Text = pTesto, .AutoSize = True, .Location = New System.Drawing.Point(pX, pY)}
    End Function

    Private Function NuovaLista(pColonne As System.Windows.Forms.ColumnHeader()) As MSControls.MSListView
        Dim vLista As New MSControls.MSListView
        vLista.View = System.Windows.Forms.View.Details
        vLista.FullRowSelect = True
        vLista.HideSelection = False
        vLista.MultiSelect = True
        vLista.Dock = System.Windows.Forms.DockStyle.Fill
        vLista.Columns.AddRange(pColonne)
        Return vLista
    End Function

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container

        MsTopPanel = New MSControls.MSTopPanel
        pnlDati = New MSControls.MsPanel
        pnlFlusso = New MSControls.MsPanel
        MsBottomPanel = New MSControls.MSBottomPanel
        pnlSalvaChiudi = New MSControls.MsPanel
        pnlFlussoPosta = New MSControls.MsPanel
        pnlFlussoEmail = New MSControls.MsPanel
        pnlFlussoSMS = New MSControls.MsPanel
        pnlFlussoBPP = New MSControls.MsPanel
        tlbCanali = New System.Windows.Forms.ToolStrip
        mnuLvw = New System.Windows.Forms.ContextMenuStrip(components)
        dlgOpen = New System.Windows.Forms.OpenFileDialog

        SuspendLayout()

        ' Intestazione
        MsTopPanel.Dock = System.Windows.Forms.DockStyle.Top
        MsTopPanel.Height = 60
        MsTopPanel.Titolo = "POSTALIZZAZIONE"

        ' Dati del flusso
        pnlDati.Dock = System.Windows.Forms.DockStyle.Top
        pnlDati.Height = 230
        pnlDati.Titolo = "Dati del flusso"
        lblDescrizione = NuovaEtichetta("Descrizione", 10, 32)
        txtDescrizione = New MSControls.MSTextBox With {.Location = New System.Drawing.Point(110, 30), .Size = New System.Drawing.Size(420, 20), .Tag = "Descrizione", .Name = "txtDescrizione"}
        lblTipoFlusso = NuovaEtichetta("Tipo di invio", 550, 32)
        cmbTipoFlusso = New MSControls.MSComboBox(components) With {.Location = New System.Drawing.Point(640, 30), .Size = New System.Drawing.Size(200, 21), .Tag = "Id_Tipo", .Name = "cmbTipoFlusso", .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
        cmbTipoFlusso.NomeCampoDaVisualizzare = "Descrizione"
        lblOggettoEmail = NuovaEtichetta("Oggetto email", 10, 60)
        txtOggettoEmail = New MSControls.MSTextBox With {.Location = New System.Drawing.Point(110, 58), .Size = New System.Drawing.Size(420, 20), .Tag = "Oggetto_Email", .Name = "txtOggettoEmail"}
        cmdIncollaOggettoDaDescrizione = NuovoPulsante("Da descrizione", 110)
        cmdIncollaOggettoDaDescrizione.Location = New System.Drawing.Point(540, 55)
        lblTestoEmail = NuovaEtichetta("Testo email", 10, 88)
        txtTestoEmail = New MSControls.MSTextBox With {.Location = New System.Drawing.Point(110, 86), .Size = New System.Drawing.Size(540, 80), .Multiline = True, .ScrollBars = System.Windows.Forms.ScrollBars.Vertical, .Tag = "Testo_Email", .Name = "txtTestoEmail"}
        chkPEC = New MSControls.MsCheckBox With {.Text = "Invia tramite PEC", .AutoSize = True, .Location = New System.Drawing.Point(670, 88), .Tag = "Usa_PEC", .Name = "chkPEC"}
        chkMulticerta = New MSControls.MsCheckBox With {.Text = "Invio preferenziale (bozza)", .AutoSize = True, .Location = New System.Drawing.Point(670, 112), .Name = "chkMulticerta"}
        lblEsercizio = New MSControls.MSLinkLabel With {.AutoSize = True, .Location = New System.Drawing.Point(110, 176), .Name = "lblEsercizio"}
        lblSendCode = NuovaEtichetta("Codice invio", 10, 202)
        txtSendCode = New MSControls.MSTextBox With {.Location = New System.Drawing.Point(110, 200), .Size = New System.Drawing.Size(300, 20), .ReadOnly = True, .Tag = "Send_Code", .Name = "txtSendCode"}
        cmdSitoMultidialogo = NuovoPulsante("Sito del servizio", 130)
        cmdSitoMultidialogo.Location = New System.Drawing.Point(420, 197)
        pnlDati.Controls.AddRange(New System.Windows.Forms.Control() {lblDescrizione, txtDescrizione, lblTipoFlusso, cmbTipoFlusso, lblOggettoEmail, txtOggettoEmail, cmdIncollaOggettoDaDescrizione, lblTestoEmail, txtTestoEmail, chkPEC, chkMulticerta, lblEsercizio, lblSendCode, txtSendCode, cmdSitoMultidialogo})

        ' Barra dei canali e pulsanti di servizio
        pnlFlusso.Dock = System.Windows.Forms.DockStyle.Top
        pnlFlusso.Height = 64
        pnlFlusso.Titolo = "Destinatari e documenti"
        cmdFlussoPosta = New System.Windows.Forms.ToolStripButton("Flusso Postale")
        cmdFlussoEmail = New System.Windows.Forms.ToolStripButton("Flusso E-mail")
        cmdFlussoSMS = New System.Windows.Forms.ToolStripButton("Flusso SMS")
        cmdFlussoBPP = New System.Windows.Forms.ToolStripButton("Bollettini 896")
        tlbCanali.Dock = System.Windows.Forms.DockStyle.Bottom
        tlbCanali.Items.AddRange(New System.Windows.Forms.ToolStripItem() {cmdFlussoPosta, cmdFlussoEmail, cmdFlussoSMS, cmdFlussoBPP})
        cmdDatiValidi = NuovoPulsante("Dati", 60)
        cmdRispostaAPI = NuovoPulsante("Risposta API", 100)
        cmdAggiungiDocumentiCAFGECO = NuovoPulsante("Documenti CAF", 110)
        cmdOrdinaPDFCAFGECO = NuovoPulsante("Ordina PDF CAF", 110)
        cmdFixNomePerFileCAF = NuovoPulsante("Nomi file CAF", 110)
        cmdTest = NuovoPulsante("Test", 60)
        cmdDatiBozza = NuovoPulsante("Dati bozza", 90)
        cmdAggiungiDestinatariDaBPP = NuovoPulsante("Da bollettini", 100)
        Dim vX As Integer = 10
        For Each vPulsante As MSControls.MSButton In New MSControls.MSButton() {cmdDatiValidi, cmdRispostaAPI, cmdAggiungiDocumentiCAFGECO, cmdOrdinaPDFCAFGECO, cmdFixNomePerFileCAF, cmdTest, cmdDatiBozza, cmdAggiungiDestinatariDaBPP}
            vPulsante.Location = New System.Drawing.Point(vX, 4)
            vX += vPulsante.Width + 6
            pnlFlusso.Controls.Add(vPulsante)
        Next
        pnlFlusso.Controls.Add(tlbCanali)

        ' Pannello posta
        colNome_Posta = New System.Windows.Forms.ColumnHeader With {.Text = "Nominativo", .Width = 360, .Tag = "Calc_RagioneSocialeConMulticerta"}
        colInviareA_Posta = New System.Windows.Forms.ColumnHeader With {.Text = "Inviare a", .Width = 420, .Tag = "Calc_InviareA"}
        lvwDettagliPosta = NuovaLista(New System.Windows.Forms.ColumnHeader() {colNome_Posta, colInviareA_Posta})
        lvwDettagliPosta.ListaModelliGruppi.Add(New MSControls.MSGroupModel("Calc_DocumentoConNumeroDestinatariConControlloPath"))
        lvwDettagliPosta.ContextMenuStrip = mnuLvw
        optPosta_RaggruppaPerDocumento = New MSControls.MsRadioButton With {.Text = "Raggruppa per documento", .AutoSize = True, .Checked = True, .Location = New System.Drawing.Point(10, 4)}
        optPosta_RaggruppaPerNominativo = New MSControls.MsRadioButton With {.Text = "Raggruppa per nominativo", .AutoSize = True, .Location = New System.Drawing.Point(220, 4)}
        Dim pnlOpzioniPosta As New System.Windows.Forms.Panel With {.Dock = System.Windows.Forms.DockStyle.Top, .Height = 28}
        pnlOpzioniPosta.Controls.AddRange(New System.Windows.Forms.Control() {optPosta_RaggruppaPerDocumento, optPosta_RaggruppaPerNominativo})
        pnlFlussoPosta.Titolo = "Invii postali"
        pnlFlussoPosta.Controls.Add(lvwDettagliPosta)
        pnlFlussoPosta.Controls.Add(pnlOpzioniPosta)

        ' Pannello email (la colonna del recapito ha lo stesso indice di colTelefono)
        colNome_Email = New System.Windows.Forms.ColumnHeader With {.Text = "Nominativo", .Width = 360, .Tag = "Calc_RagioneSocialeConMulticerta"}
        colInviareA_Email = New System.Windows.Forms.ColumnHeader With {.Text = "Email", .Width = 420, .Tag = "Calc_InviareA"}
        lvwDettagliEmail = NuovaLista(New System.Windows.Forms.ColumnHeader() {colNome_Email, colInviareA_Email})
        lvwDettagliEmail.ListaModelliGruppi.Add(New MSControls.MSGroupModel("Calc_DocumentoConNumeroDestinatariConControlloPath"))
        lvwDettagliEmail.ContextMenuStrip = mnuLvw
        optEmail_RaggruppaPerDocumento = New MSControls.MsRadioButton With {.Text = "Raggruppa per documento", .AutoSize = True, .Checked = True, .Location = New System.Drawing.Point(10, 4)}
        optEmail_RaggruppaPerNominativo = New MSControls.MsRadioButton With {.Text = "Raggruppa per nominativo", .AutoSize = True, .Location = New System.Drawing.Point(220, 4)}
        Dim pnlOpzioniEmail As New System.Windows.Forms.Panel With {.Dock = System.Windows.Forms.DockStyle.Top, .Height = 28}
        pnlOpzioniEmail.Controls.AddRange(New System.Windows.Forms.Control() {optEmail_RaggruppaPerDocumento, optEmail_RaggruppaPerNominativo})
        pnlFlussoEmail.Titolo = "Invii email"
        pnlFlussoEmail.Controls.Add(lvwDettagliEmail)
        pnlFlussoEmail.Controls.Add(pnlOpzioniEmail)

        ' Pannello SMS
        colNome_SMS = New System.Windows.Forms.ColumnHeader With {.Text = "Nominativo", .Width = 360, .Tag = "Calc_RagioneSocialeConMulticerta"}
        colTelefono = New System.Windows.Forms.ColumnHeader With {.Text = "Cellulare", .Width = 200, .Tag = "Calc_InviareA"}
        lvwDettagliSMS = NuovaLista(New System.Windows.Forms.ColumnHeader() {colNome_SMS, colTelefono})
        lvwDettagliSMS.ContextMenuStrip = mnuLvw
        txtTestoSMS = New MSControls.MSTextBox With {.Dock = System.Windows.Forms.DockStyle.Bottom, .Height = 70, .Multiline = True, .Tag = "Testo_SMS", .Name = "txtTestoSMS"}
        lblNumeroCaratteriSMS = New System.Windows.Forms.Label With {.Dock = System.Windows.Forms.DockStyle.Bottom, .Height = 18}
        pnlFlussoSMS.Titolo = "Invii SMS"
        pnlFlussoSMS.Controls.Add(lvwDettagliSMS)
        pnlFlussoSMS.Controls.Add(lblNumeroCaratteriSMS)
        pnlFlussoSMS.Controls.Add(txtTestoSMS)

        ' Pannello bollettini
        colDescrizione_BPP = New System.Windows.Forms.ColumnHeader With {.Text = "Bollettini", .Width = 600}
        lvwBPP = NuovaLista(New System.Windows.Forms.ColumnHeader() {colDescrizione_BPP})
        lvwBPP.Tag = "BPP"
        pnlFlussoBPP.Titolo = "Bollettini premarcati"
        pnlFlussoBPP.Controls.Add(lvwBPP)

        MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        MsBottomPanel.Controls.AddRange(New System.Windows.Forms.Control() {pnlFlussoPosta, pnlFlussoEmail, pnlFlussoSMS, pnlFlussoBPP})

        ' Invio e chiusura
        pnlSalvaChiudi.Dock = System.Windows.Forms.DockStyle.Bottom
        pnlSalvaChiudi.Height = 44
        cmdInviaFlusso = NuovoPulsante("Invia flusso", 120)
        cmdBozza = NuovoPulsante("Apri bozza", 110)
        cmdOK = NuovoPulsante("Salva e chiudi", 120)
        cmdOK.Tag = "SalvaChiudi"
        cmdAnnulla = NuovoPulsante("Chiudi", 100)
        cmdAnnulla.Tag = "Chiudi Senza Salvare"
        Dim pnlPulsanti As New System.Windows.Forms.FlowLayoutPanel With {.Dock = System.Windows.Forms.DockStyle.Fill, .FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft}
        pnlPulsanti.Controls.AddRange(New System.Windows.Forms.Control() {cmdAnnulla, cmdOK, cmdBozza, cmdInviaFlusso})
        pnlSalvaChiudi.Controls.Add(pnlPulsanti)

        ' Menu contestuale delle liste
        AggiungiVoceMenu("Mostra documento", AddressOf mnuMostraDocumento_Click)
        AggiungiVoceMenu("Scheda anagrafica", AddressOf mnuSchedaAnagrafica_Click)
        AggiungiVoceMenu("Situazione personale", AddressOf mnuSituazionePersonale_Click)
        mnuLvw.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        AggiungiVoceMenu("Invia anche per email", AddressOf mnuAncheEmail_Click)
        AggiungiVoceMenu("Invia anche per posta", AddressOf mnuAnchePosta_Click)
        AggiungiVoceMenu("Invia ad altro indirizzo...", AddressOf mnuInviaAdAltroIndirizzo_Click)
        AggiungiVoceMenu("Affrancatura...", AddressOf mnuAffrancatura_Click)
        AggiungiVoceMenu("Vettore postale...", AddressOf mnuVettorePostale_Click)
        AggiungiVoceMenu("Ordina documenti...", AddressOf mnuOrdinaDocumenti_Click)
        mnuLvw.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        AggiungiVoceMenu("Assegna recapito preferenziale...", AddressOf mnuAssegnaRecapitoMulticerta_Click)
        AggiungiVoceMenu("Rimuovi recapito preferenziale", AddressOf mnuRimuoviRecapitoMulticerta_Click)
        AggiungiVoceMenu("Mostra testo personalizzato", AddressOf mnuMostraTestoPersonalizzato_Click)
        AggiungiVoceMenu("Mostra tutti i testi personalizzati", AddressOf mnuMostraTestiPersonalizzati_Click)
        mnuLvw.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        AggiungiVoceMenu("Rimuovi dall'invio", AddressOf mnuRimuoviDestinatarioDaInvioSpecifico_Click)
        AggiungiVoceMenu("Rimuovi i destinatari con PEC", AddressOf mnuRimuoviDestinatariEmailPEC_Click)
        AggiungiVoceMenu("Rimuovi i destinatari senza bollettino", AddressOf mnuRimuoviDestinatariSenzaBPP_Click)
        AggiungiVoceMenu("Modifica codice invio...", AddressOf mnuModificaSendcode_Click)

        ' Maschera
        ClientSize = New System.Drawing.Size(980, 700)
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "POSTALIZZAZIONE"
        KeyPreview = True
        Controls.Add(MsBottomPanel)
        Controls.Add(pnlSalvaChiudi)
        Controls.Add(pnlFlusso)
        Controls.Add(pnlDati)
        Controls.Add(MsTopPanel)

        ' Eventi
        AddHandler Load, AddressOf frmMultidialogo_Flusso_Load
        AddHandler Shown, AddressOf frmMultidialogo_Flusso_Shown
        AddHandler txtDescrizione.TextChanged, AddressOf txtDescrizione_TextChanged
        AddHandler cmdIncollaOggettoDaDescrizione.Click, AddressOf cmdIncollaOggettoDaDescrizione_Click
        AddHandler chkPEC.CheckedChanged, AddressOf chkPEC_CheckedChanged
        AddHandler chkMulticerta.Click, AddressOf chkMulticerta_Click
        AddHandler lblEsercizio.TextChanged, AddressOf lblEsercizio_TextChanged
        AddHandler lblEsercizio.LinkClicked, AddressOf lblEsercizio_LinkClicked
        AddHandler txtTestoSMS.TextChanged, AddressOf txtMessaggio_TextChanged
        AddHandler cmdDatiValidi.Click, AddressOf cmdDatiValidi_Click
        AddHandler cmdRispostaAPI.Click, AddressOf cmdRispostaAPI_Click
        AddHandler cmdAggiungiDocumentiCAFGECO.Click, AddressOf cmdAggiungiDocumentiCAFGECO_Click
        AddHandler cmdOrdinaPDFCAFGECO.Click, AddressOf cmdOrdinaPDFCAFGECO_Click
        AddHandler cmdFixNomePerFileCAF.Click, AddressOf cmdFixNomePerFileCAF_Click
        AddHandler cmdTest.Click, AddressOf cmdTest_Click
        AddHandler cmdDatiBozza.Click, AddressOf cmdDatiBozza_Click
        AddHandler cmdAggiungiDestinatariDaBPP.Click, AddressOf cmdAggiungiDestinatariDaBPP_Click
        AddHandler cmdFlussoBPP.Click, AddressOf cmdFlussoBPP_Click
        AddHandler lvwBPP.DoubleClick, AddressOf lvwBPP_DoubleClick
        AddHandler lvwBPP.KeyUp, AddressOf lvwBPP_KeyUp
        AddHandler lvwBPP.SelectedIndexChanged, AddressOf lvwBPP_SelectedIndexChanged
        AddHandler cmdInviaFlusso.Click, AddressOf cmdInviaFlusso_Click
        AddHandler cmdBozza.Click, AddressOf cmdBozza_Click
        AddHandler mnuLvw.Opening, AddressOf mnuLvw_Opening
        CollegaEventiCanali()

        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private Sub AggiungiVoceMenu(pTesto As String, pGestore As EventHandler)
        Dim vVoce As New System.Windows.Forms.ToolStripMenuItem(pTesto)
        AddHandler vVoce.Click, pGestore
        mnuLvw.Items.Add(vVoce)
    End Sub

End Class
