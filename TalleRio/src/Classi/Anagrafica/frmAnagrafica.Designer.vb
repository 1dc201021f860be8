' Layout of frmAnagrafica in its plainest working form: the controls its code uses, grouped in
' the section panels that VisualizzaPannello shows one at a time.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmAnagrafica

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlDatiAnagrafici As MsPanel
    Friend WithEvents cmbTitolo As MSComboBox
    Friend WithEvents cmdResetCmbTitolo As MSButton
    Friend WithEvents txtRagioneSociale As MSTextBox
    Friend WithEvents txtCognome As MSTextBox
    Friend WithEvents txtNome As MSTextBox
    Friend WithEvents cmbSesso As MSComboBox
    Friend WithEvents cmdAzzeraSesso As MSButton
    Friend WithEvents dtpNascita As MSDateTimePicker
    Friend WithEvents txtLuogoNascita As MSTextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtProvinciaNascita As MSTextBox
    Friend WithEvents txtCodiceFiscale As MSTextBox
    Friend WithEvents cmdVerificaCodiceFiscale As MSButton
    Friend WithEvents cmdScorporaCF As MSButton
    Friend WithEvents cmbCategoria As MSComboBox
    Friend WithEvents cmdResetCmbCategoria As MSButton
    Friend WithEvents lnkCategorieSecondarie As MSLinkLabel
    Friend WithEvents chkFornitore As MsCheckBox
    Friend WithEvents cmdCopiaDaLicenza As MSButton
    Friend WithEvents pnlSfondoRecapiti As MsPanel
    Friend WithEvents pnlRecapiti As MsPanel
    Friend WithEvents pnlContiCorrenti As MsPanel
    Friend WithEvents lnkIndirizzoResidenza As MSLinkLabel
    Friend WithEvents lnkIndirizzoDomicilio As MSLinkLabel
    Friend WithEvents lnkIndirizzoPostale As MSLinkLabel
    Friend WithEvents cmdAssegnaCCAFatture As MSButton
    Friend WithEvents pnlDatiFiscali As MsPanel
    Friend WithEvents pnlPIVA As MsPanel
    Friend WithEvents pnlAliquote As MsPanel
    Friend WithEvents cmbCodiceF24 As MSComboBox
    Friend WithEvents cmdAnnullaCodiceF24 As MSButton
    Friend WithEvents chk770Unico As MsCheckBox
    Friend WithEvents chkElencoFornitori As MsCheckBox
    Friend WithEvents chkRegimeMinimi As MsCheckBox
    Friend WithEvents cmdApplicaRegimeMinimi As MSButton
    Friend WithEvents cmdFattureFornitori As MSButton
    Friend WithEvents chkVerificaCertificati As MsCheckBox
    Friend WithEvents pnlVerificaCertificati As MsPanel
    Friend WithEvents txtPartitaIVA As MSTextBox
    Friend WithEvents cmdVerificaPartitaIVA As MSButton
    Friend WithEvents chkIVA As MsCheckBox
    Friend WithEvents lblIVA As System.Windows.Forms.Label
    Friend WithEvents txtIVA As MSTextBox
    Friend WithEvents cmdApplicaIVA As MSButton
    Friend WithEvents chkRitenutaAcconto As MsCheckBox
    Friend WithEvents lblRitenutaAcconto As System.Windows.Forms.Label
    Friend WithEvents txtRitenutaAcconto As MSTextBox
    Friend WithEvents lblTipoRitenutaAcconto As System.Windows.Forms.Label
    Friend WithEvents cmbTipoRitenutaAcconto As MSComboBox
    Friend WithEvents chkRitenutaPrevidenziale As MsCheckBox
    Friend WithEvents lblRitenutaPrevidenziale As System.Windows.Forms.Label
    Friend WithEvents txtRitenutaPrevidenziale As MSTextBox
    Friend WithEvents lblTipoRitenutaPrevidenziale As System.Windows.Forms.Label
    Friend WithEvents cmbTipoRitenutaPrevidenziale As MSComboBox
    Friend WithEvents chkRitenutaAccontoSuRitenutaPrevidenziale As MsCheckBox
    Friend WithEvents cmdRichiediDURC As MSButton
    Friend WithEvents cmdSincronizzaDURC As MSButton
    Friend WithEvents pnlOnline As MsPanel
    Friend WithEvents chkOnline As MsCheckBox
    Friend WithEvents pnlAccount As MsPanel
    Friend WithEvents chkOnline_Amministratore As MsCheckBox
    Friend WithEvents chkOnline_Fornitore As MsCheckBox
    Friend WithEvents chkOnline_Condòmino As MsCheckBox
    Friend WithEvents lblAffrancaturaMD As System.Windows.Forms.Label
    Friend WithEvents chkPermettiCambioPassword As MsCheckBox
    Friend WithEvents pnlNote As MsPanel
    Friend WithEvents txtNote As MSTextBox
    Friend WithEvents pnlSfondoSocietà As MsPanel
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents cmdDatiAnagrafici As MSButton
    Friend WithEvents cmdRecapiti As MSButton
    Friend WithEvents cmdDatiFiscali As MSButton
    Friend WithEvents cmdOnline As MSButton
    Friend WithEvents cmdNote As MSButton
    Friend WithEvents cmdSocietà As MSButton
    Friend WithEvents cmdAllegati As MSButton
    Friend WithEvents cmdSchedeLavoro As MSButton
    Friend WithEvents MsTopPanel1 As MSTopPanel
    Friend WithEvents MsBottomPanel As MSBottomPanel
    Private pnlPulsanti As System.Windows.Forms.FlowLayoutPanel
    ' Salva e chiudi / Annulla: comandi del controller (Tag SalvaChiudi e Annulla).
    Private cmdSalvaEChiudi As MSButton
    Private cmdChiudiSenzaSalvare As MSButton
    ' Apri i contatti (telefono, email...) e i conti correnti della scheda nel loro elenco.
    Friend WithEvents cmdElencoRecapiti As MSButton
    Friend WithEvents cmdElencoContiCorrenti As MSButton

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row (a caption and its controls) to a section's vertical list.
    ''' </summary>
    Private Shared Sub AggiungiRiga(ByVal pLista As FlowLayoutPanel, ByVal pEtichetta As String, ByVal ParamArray pControlli() As Control)
        Dim vRiga As New FlowLayoutPanel
        vRiga.AutoSize = True
        vRiga.WrapContents = False
        vRiga.Margin = New Padding(0)
        If pEtichetta <> "" Then
            Dim vEtichetta As New Label
            vEtichetta.Text = pEtichetta
            vEtichetta.Width = 130
            vEtichetta.Margin = New Padding(3, 7, 3, 3)
            vRiga.Controls.Add(vEtichetta)
        End If
        vRiga.Controls.AddRange(pControlli)
        pLista.Controls.Add(vRiga)
    End Sub

    ''' <summary>
    ''' A section panel with a title and a vertical, scrolling list of rows.
    ''' </summary>
    Private Shared Function ListaSezione(ByVal pPannello As MsPanel, ByVal pTitolo As String, ByVal pRiempi As Boolean) As FlowLayoutPanel
        Dim vLista As New FlowLayoutPanel
        pPannello.Titolo = pTitolo
        vLista.FlowDirection = FlowDirection.TopDown
        vLista.WrapContents = False
        vLista.Dock = DockStyle.Fill
        vLista.Padding = New Padding(4, 24, 4, 4)
        If pRiempi Then
            vLista.AutoScroll = True
        Else
            pPannello.AutoSize = True
            pPannello.AutoSizeMode = AutoSizeMode.GrowAndShrink
            vLista.AutoSize = True
        End If
        pPannello.Controls.Add(vLista)
        Return vLista
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim vLista As FlowLayoutPanel
        Me.components = New System.ComponentModel.Container()
        Me.pnlDatiAnagrafici = New MsPanel()
        Me.cmbTitolo = New MSComboBox(Me.components)
        Me.cmdResetCmbTitolo = New MSButton()
        Me.txtRagioneSociale = New MSTextBox()
        Me.txtCognome = New MSTextBox()
        Me.txtNome = New MSTextBox()
        Me.cmbSesso = New MSComboBox(Me.components)
        Me.cmdAzzeraSesso = New MSButton()
        Me.dtpNascita = New MSDateTimePicker()
        Me.txtLuogoNascita = New MSTextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtProvinciaNascita = New MSTextBox()
        Me.txtCodiceFiscale = New MSTextBox()
        Me.cmdVerificaCodiceFiscale = New MSButton()
        Me.cmdScorporaCF = New MSButton()
        Me.cmbCategoria = New MSComboBox(Me.components)
        Me.cmdResetCmbCategoria = New MSButton()
        Me.lnkCategorieSecondarie = New MSLinkLabel()
        Me.chkFornitore = New MsCheckBox()
        Me.chkAuguriCompleanno = New MSControls.MsCheckBox()
        Me.cmdCopiaDaLicenza = New MSButton()
        Me.pnlSfondoRecapiti = New MsPanel()
        Me.pnlRecapiti = New MsPanel()
        Me.pnlContiCorrenti = New MsPanel()
        Me.lnkIndirizzoResidenza = New MSLinkLabel()
        Me.lnkIndirizzoDomicilio = New MSLinkLabel()
        Me.lnkIndirizzoPostale = New MSLinkLabel()
        Me.cmdAssegnaCCAFatture = New MSButton()
        Me.pnlDatiFiscali = New MsPanel()
        Me.pnlPIVA = New MsPanel()
        Me.pnlAliquote = New MsPanel()
        Me.cmbCodiceF24 = New MSComboBox(Me.components)
        Me.cmdAnnullaCodiceF24 = New MSButton()
        Me.chk770Unico = New MsCheckBox()
        Me.chkElencoFornitori = New MsCheckBox()
        Me.chkRegimeMinimi = New MsCheckBox()
        Me.cmdApplicaRegimeMinimi = New MSButton()
        Me.cmbFrontaliereSvizzero = New MSControls.MSComboBox(Me.components)
        Me.chkProforme = New MSControls.MsCheckBox()
        Me.cmdFattureFornitori = New MSButton()
        Me.chkVerificaCertificati = New MsCheckBox()
        Me.pnlVerificaCertificati = New MsPanel()
        Me.txtPartitaIVA = New MSTextBox()
        Me.cmdVerificaPartitaIVA = New MSButton()
        Me.chkIVA = New MsCheckBox()
        Me.lblIVA = New System.Windows.Forms.Label()
        Me.txtIVA = New MSTextBox()
        Me.cmdApplicaIVA = New MSButton()
        Me.chkRitenutaAcconto = New MsCheckBox()
        Me.lblRitenutaAcconto = New System.Windows.Forms.Label()
        Me.txtRitenutaAcconto = New MSTextBox()
        Me.lblTipoRitenutaAcconto = New System.Windows.Forms.Label()
        Me.cmbTipoRitenutaAcconto = New MSComboBox(Me.components)
        Me.chkRitenutaPrevidenziale = New MsCheckBox()
        Me.lblRitenutaPrevidenziale = New System.Windows.Forms.Label()
        Me.txtRitenutaPrevidenziale = New MSTextBox()
        Me.lblTipoRitenutaPrevidenziale = New System.Windows.Forms.Label()
        Me.cmbTipoRitenutaPrevidenziale = New MSComboBox(Me.components)
        Me.chkRitenutaAccontoSuRitenutaPrevidenziale = New MsCheckBox()
        Me.cmdRichiediDURC = New MSButton()
        Me.cmdSincronizzaDURC = New MSButton()
        Me.pnlOnline = New MsPanel()
        Me.chkOnline = New MsCheckBox()
        Me.pnlAccount = New MsPanel()
        Me.chkOnline_Amministratore = New MsCheckBox()
        Me.chkOnline_Fornitore = New MsCheckBox()
        Me.chkOnline_Condòmino = New MsCheckBox()
        Me.lnkAffrancaturaDP = New System.Windows.Forms.LinkLabel()
        Me.cmdAnnullaAffrancaturaDP = New MSControls.MSButton()
        Me.lblAffrancaturaMD = New System.Windows.Forms.Label()
        Me.lnkAffrancaturaMD = New System.Windows.Forms.LinkLabel()
        Me.cmdAnnullaAffrancaturaMD = New MSControls.MSButton()
        Me.chkPermettiCambioPassword = New MsCheckBox()
        Me.pnlNote = New MsPanel()
        Me.txtNote = New MSTextBox()
        Me.pnlSfondoSocietà = New MsPanel()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.cmdDatiAnagrafici = New MSButton()
        Me.cmdRecapiti = New MSButton()
        Me.cmdDatiFiscali = New MSButton()
        Me.cmdOnline = New MSButton()
        Me.cmdNote = New MSButton()
        Me.cmdSocietà = New MSButton()
        Me.cmdAllegati = New MSButton()
        Me.cmdSchedeLavoro = New MSButton()
        Me.MsTopPanel1 = New MSTopPanel()
        Me.MsBottomPanel = New MSBottomPanel()
        Me.pnlPulsanti = New System.Windows.Forms.FlowLayoutPanel()
        Me.SuspendLayout()
        Me.pnlDatiAnagrafici.Name = "pnlDatiAnagrafici"
        Me.cmbTitolo.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbTitolo.Width = 220
        Me.cmbTitolo.Tag = "Id_Titolo"
        Me.cmbTitolo.Name = "cmbTitolo"
        Me.cmdResetCmbTitolo.Text = "X"
        Me.cmdResetCmbTitolo.AutoSize = True
        Me.cmdResetCmbTitolo.Name = "cmdResetCmbTitolo"
        Me.txtRagioneSociale.Width = 260
        Me.txtRagioneSociale.Tag = "Ragione_Sociale"
        Me.txtRagioneSociale.Name = "txtRagioneSociale"
        Me.txtCognome.Width = 260
        Me.txtCognome.Tag = "Cognome"
        Me.txtCognome.Name = "txtCognome"
        Me.txtNome.Width = 260
        Me.txtNome.Tag = "Nome"
        Me.txtNome.Name = "txtNome"
        Me.cmbSesso.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbSesso.Width = 220
        Me.cmbSesso.Tag = "Id_Sesso"
        Me.cmbSesso.Name = "cmbSesso"
        Me.cmdAzzeraSesso.Text = "X"
        Me.cmdAzzeraSesso.AutoSize = True
        Me.cmdAzzeraSesso.Name = "cmdAzzeraSesso"
        Me.dtpNascita.Width = 120
        Me.dtpNascita.Tag = "Data_Nascita"
        Me.dtpNascita.Name = "dtpNascita"
        Me.txtLuogoNascita.Width = 260
        Me.txtLuogoNascita.Tag = "Luogo_Nascita"
        Me.txtLuogoNascita.Name = "txtLuogoNascita"
        Me.Label18.Text = "Prov."
        Me.Label18.AutoSize = True
        Me.Label18.Margin = New Padding(3, 7, 3, 3)
        Me.Label18.Name = "Label18"
        Me.txtProvinciaNascita.Width = 40
        Me.txtProvinciaNascita.Tag = "Provincia_Nascita"
        Me.txtProvinciaNascita.Name = "txtProvinciaNascita"
        Me.txtCodiceFiscale.Width = 170
        Me.txtCodiceFiscale.Tag = "CF"
        Me.txtCodiceFiscale.Name = "txtCodiceFiscale"
        Me.cmdVerificaCodiceFiscale.Text = "Verifica"
        Me.cmdVerificaCodiceFiscale.AutoSize = True
        Me.cmdVerificaCodiceFiscale.Name = "cmdVerificaCodiceFiscale"
        Me.cmdScorporaCF.Text = "Calcola / scorpora"
        Me.cmdScorporaCF.AutoSize = True
        Me.cmdScorporaCF.Name = "cmdScorporaCF"
        Me.cmbCategoria.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbCategoria.Width = 220
        Me.cmbCategoria.Tag = "Id_Categoria"
        Me.cmbCategoria.Name = "cmbCategoria"
        Me.cmdResetCmbCategoria.Text = "X"
        Me.cmdResetCmbCategoria.AutoSize = True
        Me.cmdResetCmbCategoria.Name = "cmdResetCmbCategoria"
        Me.lnkCategorieSecondarie.AutoSize = True
        Me.lnkCategorieSecondarie.Margin = New Padding(3, 7, 3, 3)
        Me.lnkCategorieSecondarie.Name = "lnkCategorieSecondarie"
        Me.chkFornitore.Text = "Fornitore"
        Me.chkFornitore.AutoSize = True
        Me.chkFornitore.Tag = "Fornitore"
        Me.chkFornitore.Name = "chkFornitore"
        Me.chkAuguriCompleanno.Text = "Auguri di compleanno"
        Me.chkAuguriCompleanno.AutoSize = True
        Me.chkAuguriCompleanno.Tag = "Invia_Auguri_Compleanno"
        Me.chkAuguriCompleanno.Name = "chkAuguriCompleanno"
        Me.cmdCopiaDaLicenza.Text = "Copia dai dati della licenza"
        Me.cmdCopiaDaLicenza.AutoSize = True
        Me.cmdCopiaDaLicenza.Name = "cmdCopiaDaLicenza"
        Me.pnlSfondoRecapiti.Name = "pnlSfondoRecapiti"
        Me.pnlRecapiti.Name = "pnlRecapiti"
        Me.pnlContiCorrenti.Name = "pnlContiCorrenti"
        Me.lnkIndirizzoResidenza.AutoSize = True
        Me.lnkIndirizzoResidenza.Margin = New Padding(3, 7, 3, 3)
        Me.lnkIndirizzoResidenza.Name = "lnkIndirizzoResidenza"
        Me.lnkIndirizzoDomicilio.AutoSize = True
        Me.lnkIndirizzoDomicilio.Margin = New Padding(3, 7, 3, 3)
        Me.lnkIndirizzoDomicilio.Name = "lnkIndirizzoDomicilio"
        Me.lnkIndirizzoPostale.AutoSize = True
        Me.lnkIndirizzoPostale.Margin = New Padding(3, 7, 3, 3)
        Me.lnkIndirizzoPostale.Name = "lnkIndirizzoPostale"
        Me.cmdAssegnaCCAFatture.Text = "Assegna conto alle fatture"
        Me.cmdAssegnaCCAFatture.AutoSize = True
        Me.cmdAssegnaCCAFatture.Name = "cmdAssegnaCCAFatture"
        Me.pnlDatiFiscali.Name = "pnlDatiFiscali"
        Me.pnlPIVA.Name = "pnlPIVA"
        Me.pnlAliquote.Name = "pnlAliquote"
        Me.cmbCodiceF24.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbCodiceF24.Width = 220
        Me.cmbCodiceF24.Tag = "Id_Codice_Tributo_F24"
        Me.cmbCodiceF24.Name = "cmbCodiceF24"
        Me.cmdAnnullaCodiceF24.Text = "X"
        Me.cmdAnnullaCodiceF24.AutoSize = True
        Me.cmdAnnullaCodiceF24.Name = "cmdAnnullaCodiceF24"
        Me.chk770Unico.Text = "770 / Certificazione unica"
        Me.chk770Unico.AutoSize = True
        Me.chk770Unico.Name = "chk770Unico"
        Me.chk770Unico.Tag = "Abilita_Modelli_Fiscali"
        Me.chkElencoFornitori.Text = "Elenco fornitori"
        Me.chkElencoFornitori.AutoSize = True
        Me.chkElencoFornitori.Name = "chkElencoFornitori"
        Me.chkElencoFornitori.Tag = "Abilita_Clienti_Fornitori"
        Me.chkRegimeMinimi.Text = "Regime dei minimi"
        Me.chkRegimeMinimi.AutoSize = True
        Me.chkRegimeMinimi.Name = "chkRegimeMinimi"
        Me.chkRegimeMinimi.Tag = "Regime_Minimi"
        Me.cmdApplicaRegimeMinimi.Text = "Applica alle fatture"
        Me.cmdApplicaRegimeMinimi.AutoSize = True
        Me.cmdApplicaRegimeMinimi.Name = "cmdApplicaRegimeMinimi"
        Me.cmbFrontaliereSvizzero.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbFrontaliereSvizzero.Width = 220
        Me.cmbFrontaliereSvizzero.Tag = "Id_Frontaliero_Svizzero"
        Me.cmbFrontaliereSvizzero.Name = "cmbFrontaliereSvizzero"
        Me.chkProforme.Text = "Utilizza proforme"
        Me.chkProforme.AutoSize = True
        Me.chkProforme.Name = "chkProforme"
        Me.cmdFattureFornitori.Text = "Fatture"
        Me.cmdFattureFornitori.AutoSize = True
        Me.cmdFattureFornitori.Name = "cmdFattureFornitori"
        Me.chkVerificaCertificati.Text = "Verifica certificati (DURC, visura)"
        Me.chkVerificaCertificati.AutoSize = True
        Me.chkVerificaCertificati.Tag = "Verifica_Certificati"
        Me.chkVerificaCertificati.Name = "chkVerificaCertificati"
        Me.pnlVerificaCertificati.Name = "pnlVerificaCertificati"
        Me.txtPartitaIVA.Width = 260
        Me.txtPartitaIVA.Tag = "PIva"
        Me.txtPartitaIVA.Name = "txtPartitaIVA"
        Me.cmdVerificaPartitaIVA.Text = "Verifica"
        Me.cmdVerificaPartitaIVA.AutoSize = True
        Me.cmdVerificaPartitaIVA.Name = "cmdVerificaPartitaIVA"
        Me.chkIVA.Text = "IVA"
        Me.chkIVA.AutoSize = True
        Me.chkIVA.Name = "chkIVA"
        Me.lblIVA.Text = "%"
        Me.lblIVA.AutoSize = True
        Me.lblIVA.Margin = New Padding(3, 7, 3, 3)
        Me.lblIVA.Name = "lblIVA"
        Me.txtIVA.Width = 60
        Me.txtIVA.Tag = "Perc_IVA_Principale"
        Me.txtIVA.Name = "txtIVA"
        Me.cmdApplicaIVA.Text = "Cambia aliquota a tutti"
        Me.cmdApplicaIVA.AutoSize = True
        Me.cmdApplicaIVA.Name = "cmdApplicaIVA"
        Me.chkRitenutaAcconto.Text = "Ritenuta d'acconto"
        Me.chkRitenutaAcconto.AutoSize = True
        Me.chkRitenutaAcconto.Name = "chkRitenutaAcconto"
        Me.chkRitenutaAcconto.Tag = "Soggetto_Rit_Acc"
        Me.lblRitenutaAcconto.Text = "%"
        Me.lblRitenutaAcconto.AutoSize = True
        Me.lblRitenutaAcconto.Margin = New Padding(3, 7, 3, 3)
        Me.lblRitenutaAcconto.Name = "lblRitenutaAcconto"
        Me.txtRitenutaAcconto.Width = 60
        Me.txtRitenutaAcconto.Tag = "Perc_Ritenuta_Acconto"
        Me.txtRitenutaAcconto.Name = "txtRitenutaAcconto"
        Me.lblTipoRitenutaAcconto.Text = "Tipo"
        Me.lblTipoRitenutaAcconto.AutoSize = True
        Me.lblTipoRitenutaAcconto.Margin = New Padding(3, 7, 3, 3)
        Me.lblTipoRitenutaAcconto.Name = "lblTipoRitenutaAcconto"
        Me.cmbTipoRitenutaAcconto.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbTipoRitenutaAcconto.Width = 120
        Me.cmbTipoRitenutaAcconto.Tag = "Id_Tipo_Ritenuta_Acconto"
        Me.cmbTipoRitenutaAcconto.Name = "cmbTipoRitenutaAcconto"
        Me.chkRitenutaPrevidenziale.Text = "Ritenuta previdenziale"
        Me.chkRitenutaPrevidenziale.AutoSize = True
        Me.chkRitenutaPrevidenziale.Name = "chkRitenutaPrevidenziale"
        Me.lblRitenutaPrevidenziale.Text = "%"
        Me.lblRitenutaPrevidenziale.AutoSize = True
        Me.lblRitenutaPrevidenziale.Margin = New Padding(3, 7, 3, 3)
        Me.lblRitenutaPrevidenziale.Name = "lblRitenutaPrevidenziale"
        Me.txtRitenutaPrevidenziale.Width = 60
        Me.txtRitenutaPrevidenziale.Tag = "Perc_Ritenuta_Previdenziale"
        Me.txtRitenutaPrevidenziale.Name = "txtRitenutaPrevidenziale"
        Me.lblTipoRitenutaPrevidenziale.Text = "Tipo"
        Me.lblTipoRitenutaPrevidenziale.AutoSize = True
        Me.lblTipoRitenutaPrevidenziale.Margin = New Padding(3, 7, 3, 3)
        Me.lblTipoRitenutaPrevidenziale.Name = "lblTipoRitenutaPrevidenziale"
        Me.cmbTipoRitenutaPrevidenziale.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbTipoRitenutaPrevidenziale.Width = 120
        Me.cmbTipoRitenutaPrevidenziale.Tag = "Id_Tipo_Cassa_Previdenziale"
        Me.cmbTipoRitenutaPrevidenziale.Name = "cmbTipoRitenutaPrevidenziale"
        Me.chkRitenutaAccontoSuRitenutaPrevidenziale.Text = "Ritenuta d'acconto anche sulla previdenziale"
        Me.chkRitenutaAccontoSuRitenutaPrevidenziale.AutoSize = True
        Me.chkRitenutaAccontoSuRitenutaPrevidenziale.Name = "chkRitenutaAccontoSuRitenutaPrevidenziale"
        Me.cmdRichiediDURC.Text = "Richiedi DURC"
        Me.cmdRichiediDURC.AutoSize = True
        Me.cmdRichiediDURC.Name = "cmdRichiediDURC"
        Me.cmdSincronizzaDURC.Text = "Sincronizza DURC"
        Me.cmdSincronizzaDURC.AutoSize = True
        Me.cmdSincronizzaDURC.Name = "cmdSincronizzaDURC"
        Me.pnlOnline.Name = "pnlOnline"
        Me.chkOnline.Text = "Accesso online"
        Me.chkOnline.AutoSize = True
        Me.chkOnline.Name = "chkOnline"
        Me.pnlAccount.Name = "pnlAccount"
        Me.chkOnline_Amministratore.Text = "Amministratore"
        Me.chkOnline_Amministratore.AutoSize = True
        Me.chkOnline_Amministratore.Name = "chkOnline_Amministratore"
        Me.chkOnline_Fornitore.Text = "Fornitore"
        Me.chkOnline_Fornitore.AutoSize = True
        Me.chkOnline_Fornitore.Name = "chkOnline_Fornitore"
        Me.chkOnline_Condòmino.Text = "Condòmino"
        Me.chkOnline_Condòmino.AutoSize = True
        Me.chkOnline_Condòmino.Name = "chkOnline_Condòmino"
        Me.lnkAffrancaturaDP.AutoSize = True
        Me.lnkAffrancaturaDP.Margin = New Padding(3, 7, 3, 3)
        Me.lnkAffrancaturaDP.Name = "lnkAffrancaturaDP"
        Me.cmdAnnullaAffrancaturaDP.Text = "X"
        Me.cmdAnnullaAffrancaturaDP.AutoSize = True
        Me.cmdAnnullaAffrancaturaDP.Name = "cmdAnnullaAffrancaturaDP"
        Me.lblAffrancaturaMD.Text = "Affrancatura MD"
        Me.lblAffrancaturaMD.AutoSize = True
        Me.lblAffrancaturaMD.Margin = New Padding(3, 7, 3, 3)
        Me.lblAffrancaturaMD.Name = "lblAffrancaturaMD"
        Me.lnkAffrancaturaMD.AutoSize = True
        Me.lnkAffrancaturaMD.Margin = New Padding(3, 7, 3, 3)
        Me.lnkAffrancaturaMD.Name = "lnkAffrancaturaMD"
        Me.cmdAnnullaAffrancaturaMD.Text = "X"
        Me.cmdAnnullaAffrancaturaMD.AutoSize = True
        Me.cmdAnnullaAffrancaturaMD.Name = "cmdAnnullaAffrancaturaMD"
        Me.chkPermettiCambioPassword.Text = "Permetti cambio password"
        Me.chkPermettiCambioPassword.AutoSize = True
        Me.chkPermettiCambioPassword.Name = "chkPermettiCambioPassword"
        Me.pnlNote.Name = "pnlNote"
        Me.txtNote.Width = 260
        Me.txtNote.Tag = "Note"
        Me.txtNote.Name = "txtNote"
        Me.pnlSfondoSocietà.Name = "pnlSfondoSocietà"
        Me.Label19.Text = "Dati della società"
        Me.Label19.AutoSize = True
        Me.Label19.Margin = New Padding(3, 7, 3, 3)
        Me.Label19.Name = "Label19"
        Me.cmdDatiAnagrafici.Name = "cmdDatiAnagrafici"
        Me.cmdRecapiti.Name = "cmdRecapiti"
        Me.cmdDatiFiscali.Name = "cmdDatiFiscali"
        Me.cmdOnline.Name = "cmdOnline"
        Me.cmdNote.Name = "cmdNote"
        Me.cmdSocietà.Name = "cmdSocietà"
        Me.cmdAllegati.Name = "cmdAllegati"
        Me.cmdSchedeLavoro.Name = "cmdSchedeLavoro"
        Me.MsTopPanel1.Name = "MsTopPanel1"
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.txtNote.Multiline = True
        Me.txtNote.Height = 200
        Me.txtNote.Width = 520
        Me.txtNote.ScrollBars = ScrollBars.Vertical
        Me.lnkIndirizzoResidenza.Tag = "Residenza"
        Me.lnkIndirizzoDomicilio.Tag = "Domicilio"
        Me.lnkIndirizzoPostale.Tag = "Postale"
        Me.lnkIndirizzoResidenza.Text = "(nessun indirizzo)"
        Me.lnkIndirizzoDomicilio.Text = "(nessun indirizzo)"
        Me.lnkIndirizzoPostale.Text = "(nessun indirizzo)"
        Me.lnkCategorieSecondarie.Text = "Nessuna"
        vLista = ListaSezione(Me.pnlDatiAnagrafici, "Dati anagrafici", True)
        AggiungiRiga(vLista, "Titolo", Me.cmbTitolo, Me.cmdResetCmbTitolo)
        AggiungiRiga(vLista, "Ragione sociale", Me.txtRagioneSociale)
        AggiungiRiga(vLista, "Cognome", Me.txtCognome)
        AggiungiRiga(vLista, "Nome", Me.txtNome)
        AggiungiRiga(vLista, "Sesso", Me.cmbSesso, Me.cmdAzzeraSesso)
        AggiungiRiga(vLista, "Data di nascita", Me.dtpNascita)
        AggiungiRiga(vLista, "Luogo di nascita", Me.txtLuogoNascita, Me.Label18, Me.txtProvinciaNascita)
        AggiungiRiga(vLista, "Codice fiscale", Me.txtCodiceFiscale, Me.cmdVerificaCodiceFiscale, Me.cmdScorporaCF)
        AggiungiRiga(vLista, "Categoria", Me.cmbCategoria, Me.cmdResetCmbCategoria)
        AggiungiRiga(vLista, "Categorie secondarie", Me.lnkCategorieSecondarie)
        AggiungiRiga(vLista, "", Me.chkFornitore, Me.chkAuguriCompleanno)
        AggiungiRiga(vLista, "", Me.cmdCopiaDaLicenza)
        vLista = ListaSezione(Me.pnlSfondoRecapiti, "Recapiti", True)
        AggiungiRiga(vLista, "", Me.pnlRecapiti)
        AggiungiRiga(vLista, "", Me.pnlContiCorrenti)
        vLista = ListaSezione(Me.pnlRecapiti, "Indirizzi", False)
        AggiungiRiga(vLista, "Residenza", Me.lnkIndirizzoResidenza)
        AggiungiRiga(vLista, "Domicilio", Me.lnkIndirizzoDomicilio)
        AggiungiRiga(vLista, "Indirizzo postale", Me.lnkIndirizzoPostale)
        Me.cmdElencoRecapiti = New MSButton()
        Me.cmdElencoRecapiti.Text = "Contatti (telefono, email...)"
        Me.cmdElencoRecapiti.AutoSize = True
        AggiungiRiga(vLista, "", Me.cmdElencoRecapiti)
        vLista = ListaSezione(Me.pnlContiCorrenti, "Conti correnti", False)
        Me.cmdElencoContiCorrenti = New MSButton()
        Me.cmdElencoContiCorrenti.Text = "Conti correnti..."
        Me.cmdElencoContiCorrenti.AutoSize = True
        AggiungiRiga(vLista, "", Me.cmdElencoContiCorrenti, Me.cmdAssegnaCCAFatture)
        vLista = ListaSezione(Me.pnlDatiFiscali, "Dati fiscali", True)
        AggiungiRiga(vLista, "", Me.pnlPIVA)
        AggiungiRiga(vLista, "", Me.pnlAliquote)
        AggiungiRiga(vLista, "Codice tributo F24", Me.cmbCodiceF24, Me.cmdAnnullaCodiceF24)
        AggiungiRiga(vLista, "", Me.chk770Unico, Me.chkElencoFornitori)
        AggiungiRiga(vLista, "", Me.chkRegimeMinimi, Me.cmdApplicaRegimeMinimi)
        AggiungiRiga(vLista, "Frontaliero svizzero", Me.cmbFrontaliereSvizzero)
        AggiungiRiga(vLista, "", Me.chkProforme, Me.cmdFattureFornitori)
        AggiungiRiga(vLista, "", Me.chkVerificaCertificati)
        AggiungiRiga(vLista, "", Me.pnlVerificaCertificati)
        vLista = ListaSezione(Me.pnlPIVA, "Partita IVA", False)
        AggiungiRiga(vLista, "Partita IVA", Me.txtPartitaIVA, Me.cmdVerificaPartitaIVA)
        vLista = ListaSezione(Me.pnlAliquote, "Aliquote", False)
        AggiungiRiga(vLista, "", Me.chkIVA, Me.lblIVA, Me.txtIVA, Me.cmdApplicaIVA)
        AggiungiRiga(vLista, "", Me.chkRitenutaAcconto, Me.lblRitenutaAcconto, Me.txtRitenutaAcconto, Me.lblTipoRitenutaAcconto, Me.cmbTipoRitenutaAcconto)
        AggiungiRiga(vLista, "", Me.chkRitenutaPrevidenziale, Me.lblRitenutaPrevidenziale, Me.txtRitenutaPrevidenziale, Me.lblTipoRitenutaPrevidenziale, Me.cmbTipoRitenutaPrevidenziale)
        AggiungiRiga(vLista, "", Me.chkRitenutaAccontoSuRitenutaPrevidenziale)
        vLista = ListaSezione(Me.pnlVerificaCertificati, "DURC", False)
        AggiungiRiga(vLista, "", Me.cmdRichiediDURC, Me.cmdSincronizzaDURC)
        vLista = ListaSezione(Me.pnlOnline, "Accesso online e invii", True)
        AggiungiRiga(vLista, "", Me.chkOnline)
        AggiungiRiga(vLista, "", Me.pnlAccount)
        AggiungiRiga(vLista, "Ruoli", Me.chkOnline_Amministratore, Me.chkOnline_Fornitore, Me.chkOnline_Condòmino)
        AggiungiRiga(vLista, "Affrancatura DP", Me.lnkAffrancaturaDP, Me.cmdAnnullaAffrancaturaDP)
        AggiungiRiga(vLista, "", Me.lblAffrancaturaMD, Me.lnkAffrancaturaMD, Me.cmdAnnullaAffrancaturaMD)
        vLista = ListaSezione(Me.pnlAccount, "Account", False)
        AggiungiRiga(vLista, "", Me.chkPermettiCambioPassword)
        vLista = ListaSezione(Me.pnlNote, "Note / contatto", True)
        AggiungiRiga(vLista, "", Me.txtNote)
        vLista = ListaSezione(Me.pnlSfondoSocietà, "Società", True)
        AggiungiRiga(vLista, "", Me.Label19)
        '
        ' Top panel, section buttons and the bottom panel that hosts the sections.
        '
        Me.MsTopPanel1.Dock = DockStyle.Top
        Me.MsTopPanel1.Height = 60
        Me.MsTopPanel1.Titolo = "SCHEDA ANAGRAFICA"
        Me.pnlPulsanti.Dock = DockStyle.Left
        Me.pnlPulsanti.Width = 150
        Me.pnlPulsanti.FlowDirection = FlowDirection.TopDown
        Me.cmdDatiAnagrafici.Text = "Dati anagrafici"
        Me.cmdDatiAnagrafici.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdDatiAnagrafici)
        Me.cmdRecapiti.Text = "Recapiti"
        Me.cmdRecapiti.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdRecapiti)
        Me.cmdDatiFiscali.Text = "Dati fiscali"
        Me.cmdDatiFiscali.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdDatiFiscali)
        Me.cmdOnline.Text = "Online"
        Me.cmdOnline.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdOnline)
        Me.cmdNote.Text = "Note / Contatto"
        Me.cmdNote.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdNote)
        Me.cmdSocietà.Text = "Società"
        Me.cmdSocietà.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdSocietà)
        Me.cmdAllegati.Text = "Allegati"
        Me.cmdAllegati.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdAllegati)
        Me.cmdSchedeLavoro.Text = "Schede lavoro"
        Me.cmdSchedeLavoro.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdSchedeLavoro)
        Me.cmdSalvaEChiudi = New MSButton()
        Me.cmdSalvaEChiudi.Text = "Salva e chiudi"
        Me.cmdSalvaEChiudi.Tag = "SalvaChiudi"
        Me.cmdSalvaEChiudi.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdSalvaEChiudi)
        Me.cmdChiudiSenzaSalvare = New MSButton()
        Me.cmdChiudiSenzaSalvare.Text = "Annulla"
        Me.cmdChiudiSenzaSalvare.Tag = "Annulla"
        Me.cmdChiudiSenzaSalvare.Width = 140
        Me.pnlPulsanti.Controls.Add(Me.cmdChiudiSenzaSalvare)
        Me.MsBottomPanel.Dock = DockStyle.Fill
        Me.pnlDatiAnagrafici.Dock = DockStyle.Fill
        Me.MsBottomPanel.Controls.Add(Me.pnlDatiAnagrafici)
        Me.pnlSfondoRecapiti.Dock = DockStyle.Fill
        Me.MsBottomPanel.Controls.Add(Me.pnlSfondoRecapiti)
        Me.pnlDatiFiscali.Dock = DockStyle.Fill
        Me.MsBottomPanel.Controls.Add(Me.pnlDatiFiscali)
        Me.pnlOnline.Dock = DockStyle.Fill
        Me.MsBottomPanel.Controls.Add(Me.pnlOnline)
        Me.pnlNote.Dock = DockStyle.Fill
        Me.MsBottomPanel.Controls.Add(Me.pnlNote)
        Me.pnlSfondoSocietà.Dock = DockStyle.Fill
        Me.MsBottomPanel.Controls.Add(Me.pnlSfondoSocietà)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.pnlPulsanti)
        Me.Controls.Add(Me.MsTopPanel1)
        Me.ClientSize = New System.Drawing.Size(860, 620)
        Me.KeyPreview = True
        Me.Name = "frmAnagrafica"
        Me.Text = "SCHEDA ANAGRAFICA"
        AddHandler Me.Label18.Click, AddressOf Label18_Click
        AddHandler Me.Label19.Click, AddressOf Label19_Click
        AddHandler Me.chkAuguriCompleanno.CheckedChanged, AddressOf chkAuguriCompleanno_CheckedChanged
        AddHandler Me.chkAuguriCompleanno.Click, AddressOf chkAuguriCompleanno_Click
        AddHandler Me.chkFornitore.CheckedChanged, AddressOf chkFornitore_CheckedChanged
        AddHandler Me.chkIVA.CheckedChanged, AddressOf chkIVA_CheckedChanged
        AddHandler Me.chkIVA.Click, AddressOf chkIVA_Click
        AddHandler Me.chkOnline.CheckedChanged, AddressOf chkOnline_CheckedChanged
        AddHandler Me.chkProforme.CheckedChanged, AddressOf chkProforme_CheckedChanged
        AddHandler Me.chkProforme.Click, AddressOf chkProforme_Click
        AddHandler Me.chkRegimeMinimi.CheckedChanged, AddressOf chkRegimeMinimi_CheckedChanged
        AddHandler Me.chkRegimeMinimi.Click, AddressOf chkRegimeMinimi_Click
        AddHandler Me.chkRitenutaAcconto.CheckedChanged, AddressOf chkRitenutaAcconto_CheckedChanged
        AddHandler Me.chkRitenutaAcconto.Click, AddressOf chkRitenutaAcconto_Click
        AddHandler Me.chkRitenutaPrevidenziale.CheckedChanged, AddressOf chkRitenutaPrevidenziale_CheckedChanged
        AddHandler Me.chkRitenutaPrevidenziale.Click, AddressOf chkRitenutaPrevidenziale_Click
        AddHandler Me.chkVerificaCertificati.CheckedChanged, AddressOf chkVerificaCertificati_CheckedChanged
        AddHandler Me.cmbCategoria.SelectedIndexChanged, AddressOf cmbCategoria_SelectedIndexChanged
        AddHandler Me.cmbCodiceF24.SelectedIndexChanged, AddressOf cmbCodiceF24_SelectedIndexChanged
        AddHandler Me.cmbFrontaliereSvizzero.SelectedIndexChanged, AddressOf cmbFrontaliereSvizzero_SelectedIndexChanged
        AddHandler Me.cmbSesso.SelectedIndexChanged, AddressOf cmbSesso_SelectedIndexChanged
        AddHandler Me.cmbTitolo.SelectedIndexChanged, AddressOf cmbTitolo_SelectedIndexChanged
        AddHandler Me.cmdAnnullaAffrancaturaDP.Click, AddressOf cmdAnnullaAffrancaturaDP_Click
        AddHandler Me.cmdAnnullaAffrancaturaMD.Click, AddressOf cmdAnnullaAffrancaturaMD_Click
        AddHandler Me.cmdAnnullaCodiceF24.Click, AddressOf cmdAnnullaCodiceF24_Click
        AddHandler Me.cmdApplicaIVA.Click, AddressOf cmdApplicaIVA_Click
        AddHandler Me.cmdApplicaRegimeMinimi.Click, AddressOf cmdApplicaRegimeMinimi_Click
        AddHandler Me.cmdAssegnaCCAFatture.Click, AddressOf cmdAssegnaCCAFatture_Click
        AddHandler Me.cmdAzzeraSesso.Click, AddressOf cmdAzzeraSesso_Click
        AddHandler Me.cmdCopiaDaLicenza.Click, AddressOf cmdCopiaDaLicenza_Click
        AddHandler Me.cmdDatiAnagrafici.Click, AddressOf cmdDatiAnagrafici_Click
        AddHandler Me.cmdDatiFiscali.Click, AddressOf cmdDatiFiscali_Click
        AddHandler Me.cmdFattureFornitori.Click, AddressOf cmdFattureFornitori_Click
        AddHandler Me.cmdNote.Click, AddressOf cmdNote_Click
        AddHandler Me.cmdOnline.Click, AddressOf cmdOnline_Click
        AddHandler Me.cmdRecapiti.Click, AddressOf cmdRecapiti_Click
        AddHandler Me.cmdResetCmbCategoria.Click, AddressOf cmdResetCmbCategoria_Click
        AddHandler Me.cmdResetCmbTitolo.Click, AddressOf cmdResetCmbTitolo_Click
        AddHandler Me.cmdRichiediDURC.Click, AddressOf cmdRichiediDURC_Click
        AddHandler Me.cmdSchedeLavoro.Click, AddressOf cmdSchedeLavoro_Click
        AddHandler Me.cmdScorporaCF.Click, AddressOf cmdScorporaCF_Click
        AddHandler Me.cmdSincronizzaDURC.Click, AddressOf cmdSincronizzaDURC_Click
        AddHandler Me.cmdVerificaCodiceFiscale.Click, AddressOf cmdVerificaCodiceFiscale_Click
        AddHandler Me.cmdVerificaPartitaIVA.Click, AddressOf cmdVerificaPartitaIVA_Click
        AddHandler Me.FormClosed, AddressOf frmAnagrafica_FormClosed
        AddHandler Me.Invalidated, AddressOf frmAnagrafica_Invalidated
        AddHandler Me.KeyUp, AddressOf frmAnagrafica_KeyUp
        AddHandler Me.Load, AddressOf frmAnagrafica_Load
        AddHandler Me.Shown, AddressOf frmAnagrafica_Shown
        AddHandler Me.lnkAffrancaturaDP.LinkClicked, AddressOf lnkAffrancaturaDP_LinkClicked
        AddHandler Me.lnkAffrancaturaDP.TextChanged, AddressOf lnkAffrancaturaDP_TextChanged
        AddHandler Me.lnkAffrancaturaMD.LinkClicked, AddressOf lnkAffrancaturaMD_LinkClicked
        AddHandler Me.lnkAffrancaturaMD.TextChanged, AddressOf lnkAffrancaturaMD_TextChanged
        AddHandler Me.pnlRecapiti.Paint, AddressOf pnlRecapiti_Paint
        AddHandler Me.txtCodiceFiscale.TextChanged, AddressOf txtCodiceFiscale_TextChanged
        AddHandler Me.txtNome.TextChanged, AddressOf txtNome_TextChanged
        AddHandler Me.txtNote.TextChanged, AddressOf txtNote_TextChanged
        AddHandler Me.txtPartitaIVA.TextChanged, AddressOf txtPartitaIVA_TextChanged
        AddHandler Me.txtRagioneSociale.TextChanged, AddressOf txtRagioneSociale_TextChanged
        AddHandler Me.cmdSocietà.Click, AddressOf cmdSocietà_Click
        AddHandler Me.cmdAllegati.Click, AddressOf cmdAllegati_Click
        Me.ResumeLayout(False)
    End Sub

End Class
