<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFattura
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla con l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFattura))
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.pnlDati = New MSControls.MsPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lnkLegendaDURC = New System.Windows.Forms.LinkLabel()
        Me.picDURC = New System.Windows.Forms.PictureBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.cmbRegimeFiscale = New MSControls.MSComboBox(Me.components)
        Me.lblFatturaStudio = New System.Windows.Forms.Label()
        Me.cmdAnnullaFatturaStudio = New MSControls.MSButton()
        Me.pnlDatiIdentificativi = New System.Windows.Forms.Panel()
        Me.lblTipo = New MSControls.MSLinkLabel()
        Me.dtpDataFattura = New MSControls.MSDateTimePicker()
        Me.TextBox3 = New MSControls.MSTextBox()
        Me.lblNumero = New System.Windows.Forms.Label()
        Me.lblData = New System.Windows.Forms.Label()
        Me.cmdAnnullaTipoFattura = New MSControls.MSButton()
        Me.cmbTipoFattura = New MSControls.MSComboBox(Me.components)
        Me.pnlFornitore = New System.Windows.Forms.Panel()
        Me.lblFornitore = New System.Windows.Forms.Label()
        Me.cmdFornitore = New MSControls.MSButton()
        Me.lnkFornitore = New MSControls.MSLinkLabel()
        Me.cmdCollegaFornitore = New MSControls.MSButton()
        Me.lblCFPIVA = New System.Windows.Forms.Label()
        Me.cmdAnnullaContoPagamento = New MSControls.MSButton()
        Me.chkRegimeMinimi = New MSControls.MsCheckBox()
        Me.chkIgnoraRA = New MSControls.MsCheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbContoPagamento = New MSControls.MSComboBox(Me.components)
        Me.cmdScorporaDaTotale = New MSControls.MSButton()
        Me.cmdScorporaDaNetto = New MSControls.MSButton()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbCausaleFattura = New MSControls.MSComboBox(Me.components)
        Me.lblImponibile = New System.Windows.Forms.Label()
        Me.txtImponibile = New MSControls.MSTextBox()
        Me.cmdAnnullaCausaleFattura = New MSControls.MSButton()
        Me.lblNonImponibile = New System.Windows.Forms.Label()
        Me.txtTotaleFattura = New MSControls.MSTextBox()
        Me.txtNettoFattura = New MSControls.MSTextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtNonImponibile = New MSControls.MSTextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.MsTextBox1 = New MSControls.MSTextBox()
        Me.MsLinkLabel2 = New MSControls.MSLinkLabel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPercRitenutaAcconto = New MSControls.MSTextBox()
        Me.txtIva = New MSControls.MSTextBox()
        Me.txtRitenutaAcconto = New MSControls.MSTextBox()
        Me.txtPercIva = New MSControls.MSTextBox()
        Me.txtPercRitenutaPrevidenziale = New MSControls.MSTextBox()
        Me.lblRA = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtRitenutaPrevidenziale = New MSControls.MSTextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.cmdScollegaDocumentoElettronico = New MSControls.MSButton()
        Me.Button3 = New MSControls.MSButton()
        Me.Button4 = New MSControls.MSButton()
        Me.cmdCalcolaFattura = New MSControls.MSButton()
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.lnkSoggettoIVAMaNonRA = New System.Windows.Forms.LinkLabel()
        Me.MsBottomPanel.SuspendLayout
        Me.pnlDati.SuspendLayout
        CType(Me.picDURC,System.ComponentModel.ISupportInitialize).BeginInit
        Me.pnlDatiIdentificativi.SuspendLayout
        Me.pnlFornitore.SuspendLayout
        Me.Panel2.SuspendLayout
        Me.SuspendLayout
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlDati)
        Me.MsBottomPanel.Controls.Add(Me.Panel2)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5!
        Me.MsBottomPanel.GradientPercentPosition = 98!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 79)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = false
        Me.MsBottomPanel.Size = New System.Drawing.Size(647, 421)
        Me.MsBottomPanel.TabIndex = 11
        '
        'pnlDati
        '
        Me.pnlDati.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)),System.Windows.Forms.AnchorStyles)
        Me.pnlDati.BackColor = System.Drawing.Color.Transparent
        Me.pnlDati.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlDati.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlDati.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDati.Controls.Add(Me.lnkSoggettoIVAMaNonRA)
        Me.pnlDati.Controls.Add(Me.Label1)
        Me.pnlDati.Controls.Add(Me.lnkLegendaDURC)
        Me.pnlDati.Controls.Add(Me.picDURC)
        Me.pnlDati.Controls.Add(Me.Label24)
        Me.pnlDati.Controls.Add(Me.cmbRegimeFiscale)
        Me.pnlDati.Controls.Add(Me.lblFatturaStudio)
        Me.pnlDati.Controls.Add(Me.cmdAnnullaFatturaStudio)
        Me.pnlDati.Controls.Add(Me.pnlDatiIdentificativi)
        Me.pnlDati.Controls.Add(Me.pnlFornitore)
        Me.pnlDati.Controls.Add(Me.lblCFPIVA)
        Me.pnlDati.Controls.Add(Me.cmdAnnullaContoPagamento)
        Me.pnlDati.Controls.Add(Me.chkRegimeMinimi)
        Me.pnlDati.Controls.Add(Me.chkIgnoraRA)
        Me.pnlDati.Controls.Add(Me.Label3)
        Me.pnlDati.Controls.Add(Me.cmbContoPagamento)
        Me.pnlDati.Controls.Add(Me.cmdScorporaDaTotale)
        Me.pnlDati.Controls.Add(Me.cmdScorporaDaNetto)
        Me.pnlDati.Controls.Add(Me.Label14)
        Me.pnlDati.Controls.Add(Me.Label10)
        Me.pnlDati.Controls.Add(Me.cmbCausaleFattura)
        Me.pnlDati.Controls.Add(Me.lblImponibile)
        Me.pnlDati.Controls.Add(Me.txtImponibile)
        Me.pnlDati.Controls.Add(Me.cmdAnnullaCausaleFattura)
        Me.pnlDati.Controls.Add(Me.lblNonImponibile)
        Me.pnlDati.Controls.Add(Me.txtTotaleFattura)
        Me.pnlDati.Controls.Add(Me.txtNettoFattura)
        Me.pnlDati.Controls.Add(Me.Label15)
        Me.pnlDati.Controls.Add(Me.txtNonImponibile)
        Me.pnlDati.Controls.Add(Me.Label18)
        Me.pnlDati.Controls.Add(Me.Label4)
        Me.pnlDati.Controls.Add(Me.MsTextBox1)
        Me.pnlDati.Controls.Add(Me.MsLinkLabel2)
        Me.pnlDati.Controls.Add(Me.Label13)
        Me.pnlDati.Controls.Add(Me.Label6)
        Me.pnlDati.Controls.Add(Me.txtPercRitenutaAcconto)
        Me.pnlDati.Controls.Add(Me.txtIva)
        Me.pnlDati.Controls.Add(Me.txtRitenutaAcconto)
        Me.pnlDati.Controls.Add(Me.txtPercIva)
        Me.pnlDati.Controls.Add(Me.txtPercRitenutaPrevidenziale)
        Me.pnlDati.Controls.Add(Me.lblRA)
        Me.pnlDati.Controls.Add(Me.Label9)
        Me.pnlDati.Controls.Add(Me.txtRitenutaPrevidenziale)
        Me.pnlDati.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.pnlDati.Location = New System.Drawing.Point(12, 6)
        Me.pnlDati.Logo = My.Resources.Resources.Fiscali32
        Me.pnlDati.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlDati.MostraLogo = true
        Me.pnlDati.Name = "pnlDati"
        Me.pnlDati.SalvaStatoControllo = false
        Me.pnlDati.Size = New System.Drawing.Size(623, 374)
        Me.pnlDati.TabIndex = 334
        Me.pnlDati.Tag = ""
        Me.pnlDati.Titolo = "?????????"
        Me.pnlDati.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDati.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(12, 81)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 442
        Me.Label1.Text = "DURC"
        '
        'lnkLegendaDURC
        '
        Me.lnkLegendaDURC.AutoSize = true
        Me.lnkLegendaDURC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lnkLegendaDURC.Location = New System.Drawing.Point(73, 80)
        Me.lnkLegendaDURC.Name = "lnkLegendaDURC"
        Me.lnkLegendaDURC.Size = New System.Drawing.Size(49, 13)
        Me.lnkLegendaDURC.TabIndex = 441
        Me.lnkLegendaDURC.TabStop = true
        Me.lnkLegendaDURC.Text = "Legenda"
        '
        'picDURC
        '
        Me.picDURC.Location = New System.Drawing.Point(52, 79)
        Me.picDURC.Name = "picDURC"
        Me.picDURC.Size = New System.Drawing.Size(16, 16)
        Me.picDURC.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picDURC.TabIndex = 440
        Me.picDURC.TabStop = false
        '
        'Label24
        '
        Me.Label24.AutoSize = true
        Me.Label24.Location = New System.Drawing.Point(14, 114)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(76, 13)
        Me.Label24.TabIndex = 439
        Me.Label24.Text = "Regime fiscale"
        '
        'cmbRegimeFiscale
        '
        Me.cmbRegimeFiscale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbRegimeFiscale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRegimeFiscale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbRegimeFiscale.FormattingEnabled = true
        Me.cmbRegimeFiscale.ItemHeight = 13
        Me.cmbRegimeFiscale.Location = New System.Drawing.Point(96, 111)
        Me.cmbRegimeFiscale.Name = "cmbRegimeFiscale"
        Me.cmbRegimeFiscale.Nascondi = false
        Me.cmbRegimeFiscale.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbRegimeFiscale.SalvaStatoControllo = false
        Me.cmbRegimeFiscale.Size = New System.Drawing.Size(512, 21)
        Me.cmbRegimeFiscale.Sorted = true
        Me.cmbRegimeFiscale.TabIndex = 438
        Me.cmbRegimeFiscale.Tag = "Id_Regime_Fiscale"
        '
        'lblFatturaStudio
        '
        Me.lblFatturaStudio.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFatturaStudio.Location = New System.Drawing.Point(325, 342)
        Me.lblFatturaStudio.Name = "lblFatturaStudio"
        Me.lblFatturaStudio.Size = New System.Drawing.Size(261, 18)
        Me.lblFatturaStudio.TabIndex = 437
        Me.lblFatturaStudio.Text = "lblFatturaStudio"
        Me.lblFatturaStudio.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdAnnullaFatturaStudio
        '
        Me.cmdAnnullaFatturaStudio.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaFatturaStudio.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaFatturaStudio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaFatturaStudio.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaFatturaStudio.Enabled = false
        Me.cmdAnnullaFatturaStudio.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaFatturaStudio.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaFatturaStudio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaFatturaStudio.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaFatturaStudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaFatturaStudio.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaFatturaStudio.Location = New System.Drawing.Point(592, 338)
        Me.cmdAnnullaFatturaStudio.Name = "cmdAnnullaFatturaStudio"
        Me.cmdAnnullaFatturaStudio.Nascondi = false
        Me.cmdAnnullaFatturaStudio.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaFatturaStudio.TabIndex = 436
        Me.cmdAnnullaFatturaStudio.Tag = ""
        Me.cmdAnnullaFatturaStudio.UseVisualStyleBackColor = true
        '
        'pnlDatiIdentificativi
        '
        Me.pnlDatiIdentificativi.Controls.Add(Me.lblTipo)
        Me.pnlDatiIdentificativi.Controls.Add(Me.dtpDataFattura)
        Me.pnlDatiIdentificativi.Controls.Add(Me.TextBox3)
        Me.pnlDatiIdentificativi.Controls.Add(Me.lblNumero)
        Me.pnlDatiIdentificativi.Controls.Add(Me.lblData)
        Me.pnlDatiIdentificativi.Controls.Add(Me.cmdAnnullaTipoFattura)
        Me.pnlDatiIdentificativi.Controls.Add(Me.cmbTipoFattura)
        Me.pnlDatiIdentificativi.Location = New System.Drawing.Point(9, 213)
        Me.pnlDatiIdentificativi.Name = "pnlDatiIdentificativi"
        Me.pnlDatiIdentificativi.Size = New System.Drawing.Size(303, 83)
        Me.pnlDatiIdentificativi.TabIndex = 435
        '
        'lblTipo
        '
        Me.lblTipo.AggiornaLabel = false
        Me.lblTipo.AutoSize = true
        Me.lblTipo.BackColor = System.Drawing.Color.Transparent
        Me.lblTipo.ControlloSecondario = true
        Me.lblTipo.DefaultTestoAttivo = Nothing
        Me.lblTipo.DescrizioneAttiva = false
        Me.lblTipo.DisabledLinkColor = System.Drawing.Color.Blue
        Me.lblTipo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblTipo.LinkArea = New System.Windows.Forms.LinkArea(0, 0)
        Me.lblTipo.LinkColor = System.Drawing.Color.Blue
        Me.lblTipo.Location = New System.Drawing.Point(3, 8)
        Me.lblTipo.Name = "lblTipo"
        Me.lblTipo.Nascondi = false
        Me.lblTipo.NomeCampo = "Id_Tipo"
        Me.lblTipo.NomeCampoDescrittivo = Nothing
        Me.lblTipo.NomeProcedura = "Modifica"
        Me.lblTipo.OggettoCollegato = Nothing
        Me.lblTipo.SalvaStatoControllo = false
        Me.lblTipo.Size = New System.Drawing.Size(28, 13)
        Me.lblTipo.TabIndex = 427
        Me.lblTipo.Tag = ""
        Me.lblTipo.Text = "Tipo"
        '
        'dtpDataFattura
        '
        Me.dtpDataFattura.BackColor = System.Drawing.Color.Transparent
        Me.dtpDataFattura.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDataFattura.Formato = "dd/MM/yyyy"
        Me.dtpDataFattura.Location = New System.Drawing.Point(61, 60)
        Me.dtpDataFattura.Mask = "00/00/0000"
        Me.dtpDataFattura.Name = "dtpDataFattura"
        Me.dtpDataFattura.Nascondi = false
        Me.dtpDataFattura.PromptChar = Global.Microsoft.VisualBasic.ChrW(95)
        Me.dtpDataFattura.SalvaStatoControllo = false
        Me.dtpDataFattura.SelezionaTestoSuFocus = true
        Me.dtpDataFattura.Size = New System.Drawing.Size(101, 20)
        Me.dtpDataFattura.TabIndex = 7
        Me.dtpDataFattura.Tag = "Data"
        Me.dtpDataFattura.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.DateOrEmpty
        Me.dtpDataFattura.Value = ""
        '
        'TextBox3
        '
        Me.TextBox3.AccettaNumeriNegativi = true
        Me.TextBox3.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.TextBox3.FocusBackColor = System.Drawing.SystemColors.Window
        Me.TextBox3.Location = New System.Drawing.Point(61, 34)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Nascondi = false
        Me.TextBox3.NumeroDecimali = 0
        Me.TextBox3.SalvaStatoControllo = false
        Me.TextBox3.SelezionaTestoSuFocus = true
        Me.TextBox3.SimboloMigliaia = true
        Me.TextBox3.Size = New System.Drawing.Size(101, 20)
        Me.TextBox3.TabIndex = 6
        Me.TextBox3.Tag = "Numero_Fattura"
        Me.TextBox3.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Text
        '
        'lblNumero
        '
        Me.lblNumero.AutoSize = true
        Me.lblNumero.Location = New System.Drawing.Point(3, 37)
        Me.lblNumero.Name = "lblNumero"
        Me.lblNumero.Size = New System.Drawing.Size(44, 13)
        Me.lblNumero.TabIndex = 392
        Me.lblNumero.Text = "Numero"
        '
        'lblData
        '
        Me.lblData.AutoSize = true
        Me.lblData.Location = New System.Drawing.Point(3, 64)
        Me.lblData.Name = "lblData"
        Me.lblData.Size = New System.Drawing.Size(30, 13)
        Me.lblData.TabIndex = 395
        Me.lblData.Text = "Data"
        '
        'cmdAnnullaTipoFattura
        '
        Me.cmdAnnullaTipoFattura.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaTipoFattura.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaTipoFattura.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaTipoFattura.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaTipoFattura.Enabled = false
        Me.cmdAnnullaTipoFattura.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaTipoFattura.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaTipoFattura.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaTipoFattura.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaTipoFattura.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaTipoFattura.Image = CType(resources.GetObject("cmdAnnullaTipoFattura.Image"),System.Drawing.Image)
        Me.cmdAnnullaTipoFattura.Location = New System.Drawing.Point(263, 3)
        Me.cmdAnnullaTipoFattura.Name = "cmdAnnullaTipoFattura"
        Me.cmdAnnullaTipoFattura.Nascondi = false
        Me.cmdAnnullaTipoFattura.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaTipoFattura.TabIndex = 5
        Me.cmdAnnullaTipoFattura.Tag = ""
        Me.cmdAnnullaTipoFattura.UseVisualStyleBackColor = true
        '
        'cmbTipoFattura
        '
        Me.cmbTipoFattura.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbTipoFattura.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoFattura.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbTipoFattura.FormattingEnabled = true
        Me.cmbTipoFattura.ItemHeight = 13
        Me.cmbTipoFattura.Location = New System.Drawing.Point(61, 5)
        Me.cmbTipoFattura.Name = "cmbTipoFattura"
        Me.cmbTipoFattura.Nascondi = false
        Me.cmbTipoFattura.NomeCampoDaVisualizzare = "Calc_CodiceDescrizioneConNote"
        Me.cmbTipoFattura.SalvaStatoControllo = false
        Me.cmbTipoFattura.Size = New System.Drawing.Size(196, 21)
        Me.cmbTipoFattura.TabIndex = 4
        Me.cmbTipoFattura.Tag = "Id_Tipo"
        '
        'pnlFornitore
        '
        Me.pnlFornitore.Controls.Add(Me.lblFornitore)
        Me.pnlFornitore.Controls.Add(Me.cmdFornitore)
        Me.pnlFornitore.Controls.Add(Me.lnkFornitore)
        Me.pnlFornitore.Controls.Add(Me.cmdCollegaFornitore)
        Me.pnlFornitore.Location = New System.Drawing.Point(9, 46)
        Me.pnlFornitore.Name = "pnlFornitore"
        Me.pnlFornitore.Size = New System.Drawing.Size(307, 29)
        Me.pnlFornitore.TabIndex = 434
        '
        'lblFornitore
        '
        Me.lblFornitore.AutoSize = true
        Me.lblFornitore.Location = New System.Drawing.Point(3, 8)
        Me.lblFornitore.Name = "lblFornitore"
        Me.lblFornitore.Size = New System.Drawing.Size(48, 13)
        Me.lblFornitore.TabIndex = 423
        Me.lblFornitore.Text = "Fornitore"
        '
        'cmdFornitore
        '
        Me.cmdFornitore.BackColor = System.Drawing.Color.Transparent
        Me.cmdFornitore.BackgroundImageClick = CType(resources.GetObject("cmdFornitore.BackgroundImageClick"),System.Drawing.Image)
        Me.cmdFornitore.BackgroundImageHover = CType(resources.GetObject("cmdFornitore.BackgroundImageHover"),System.Drawing.Image)
        Me.cmdFornitore.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdFornitore.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdFornitore.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdFornitore.FlatAppearance.BorderSize = 0
        Me.cmdFornitore.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdFornitore.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdFornitore.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdFornitore.Image = CType(resources.GetObject("cmdFornitore.Image"),System.Drawing.Image)
        Me.cmdFornitore.Location = New System.Drawing.Point(57, 3)
        Me.cmdFornitore.Name = "cmdFornitore"
        Me.cmdFornitore.Nascondi = false
        Me.cmdFornitore.Size = New System.Drawing.Size(23, 23)
        Me.cmdFornitore.TabIndex = 0
        Me.cmdFornitore.Tag = "Id_anagrafica|Scegli Senza Caricare"
        Me.cmdFornitore.UseVisualStyleBackColor = false
        '
        'lnkFornitore
        '
        Me.lnkFornitore.AggiornaLabel = false
        Me.lnkFornitore.BackColor = System.Drawing.Color.Transparent
        Me.lnkFornitore.ControlloSecondario = false
        Me.lnkFornitore.DefaultTestoAttivo = "Inserisci un nuovo fornitore..."
        Me.lnkFornitore.DescrizioneAttiva = true
        Me.lnkFornitore.DisabledLinkColor = System.Drawing.Color.Blue
        Me.lnkFornitore.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lnkFornitore.LinkColor = System.Drawing.Color.Blue
        Me.lnkFornitore.Location = New System.Drawing.Point(112, 8)
        Me.lnkFornitore.Name = "lnkFornitore"
        Me.lnkFornitore.Nascondi = false
        Me.lnkFornitore.NomeCampo = "Id_Anagrafica"
        Me.lnkFornitore.NomeCampoDescrittivo = Nothing
        Me.lnkFornitore.NomeProcedura = "Modifica"
        Me.lnkFornitore.OggettoCollegato = Nothing
        Me.lnkFornitore.SalvaStatoControllo = false
        Me.lnkFornitore.Size = New System.Drawing.Size(188, 13)
        Me.lnkFornitore.TabIndex = 396
        Me.lnkFornitore.TabStop = true
        Me.lnkFornitore.Tag = ""
        Me.lnkFornitore.Text = "Inserisci un nuovo fornitore..."
        '
        'cmdCollegaFornitore
        '
        Me.cmdCollegaFornitore.BackColor = System.Drawing.Color.Transparent
        Me.cmdCollegaFornitore.BackgroundImageClick = CType(resources.GetObject("cmdCollegaFornitore.BackgroundImageClick"),System.Drawing.Image)
        Me.cmdCollegaFornitore.BackgroundImageHover = CType(resources.GetObject("cmdCollegaFornitore.BackgroundImageHover"),System.Drawing.Image)
        Me.cmdCollegaFornitore.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCollegaFornitore.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdCollegaFornitore.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCollegaFornitore.FlatAppearance.BorderSize = 0
        Me.cmdCollegaFornitore.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCollegaFornitore.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCollegaFornitore.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCollegaFornitore.Image = My.Resources.Resources.Add16
        Me.cmdCollegaFornitore.Location = New System.Drawing.Point(83, 3)
        Me.cmdCollegaFornitore.Name = "cmdCollegaFornitore"
        Me.cmdCollegaFornitore.Nascondi = false
        Me.cmdCollegaFornitore.Size = New System.Drawing.Size(23, 23)
        Me.cmdCollegaFornitore.TabIndex = 433
        Me.cmdCollegaFornitore.Tag = ""
        Me.cmdCollegaFornitore.UseVisualStyleBackColor = false
        '
        'lblCFPIVA
        '
        Me.lblCFPIVA.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCFPIVA.Location = New System.Drawing.Point(124, 81)
        Me.lblCFPIVA.Name = "lblCFPIVA"
        Me.lblCFPIVA.Size = New System.Drawing.Size(487, 13)
        Me.lblCFPIVA.TabIndex = 431
        Me.lblCFPIVA.Text = "lblCFPIVA"
        Me.lblCFPIVA.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdAnnullaContoPagamento
        '
        Me.cmdAnnullaContoPagamento.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaContoPagamento.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaContoPagamento.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaContoPagamento.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaContoPagamento.Enabled = false
        Me.cmdAnnullaContoPagamento.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaContoPagamento.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaContoPagamento.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaContoPagamento.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaContoPagamento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaContoPagamento.Image = CType(resources.GetObject("cmdAnnullaContoPagamento.Image"),System.Drawing.Image)
        Me.cmdAnnullaContoPagamento.Location = New System.Drawing.Point(592, 49)
        Me.cmdAnnullaContoPagamento.Name = "cmdAnnullaContoPagamento"
        Me.cmdAnnullaContoPagamento.Nascondi = false
        Me.cmdAnnullaContoPagamento.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaContoPagamento.TabIndex = 430
        Me.cmdAnnullaContoPagamento.Tag = ""
        Me.cmdAnnullaContoPagamento.UseVisualStyleBackColor = true
        '
        'chkRegimeMinimi
        '
        Me.chkRegimeMinimi.Location = New System.Drawing.Point(70, 312)
        Me.chkRegimeMinimi.Name = "chkRegimeMinimi"
        Me.chkRegimeMinimi.Nascondi = false
        Me.chkRegimeMinimi.SalvaStatoControllo = false
        Me.chkRegimeMinimi.Size = New System.Drawing.Size(257, 40)
        Me.chkRegimeMinimi.TabIndex = 432
        Me.chkRegimeMinimi.Tag = "Regime_Minimi"
        Me.chkRegimeMinimi.Text = "Soggetta al regime dei minimi o regime agevolato o  estero: verrà inserita anche"& _ 
            " nel modello 770"
        Me.chkRegimeMinimi.UseVisualStyleBackColor = true
        '
        'chkIgnoraRA
        '
        Me.chkIgnoraRA.AutoSize = true
        Me.chkIgnoraRA.Location = New System.Drawing.Point(70, 298)
        Me.chkIgnoraRA.Name = "chkIgnoraRA"
        Me.chkIgnoraRA.Nascondi = false
        Me.chkIgnoraRA.SalvaStatoControllo = false
        Me.chkIgnoraRA.Size = New System.Drawing.Size(241, 17)
        Me.chkIgnoraRA.TabIndex = 8
        Me.chkIgnoraRA.Tag = "Ignora_Versamento_RA"
        Me.chkIgnoraRA.Text = "Non proporre il modello F24 per questa fattura"
        Me.chkIgnoraRA.UseVisualStyleBackColor = true
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Location = New System.Drawing.Point(322, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(26, 13)
        Me.Label3.TabIndex = 429
        Me.Label3.Text = "C/C"
        '
        'cmbContoPagamento
        '
        Me.cmbContoPagamento.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbContoPagamento.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbContoPagamento.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbContoPagamento.FormattingEnabled = true
        Me.cmbContoPagamento.ItemHeight = 13
        Me.cmbContoPagamento.Location = New System.Drawing.Point(354, 51)
        Me.cmbContoPagamento.Name = "cmbContoPagamento"
        Me.cmbContoPagamento.Nascondi = false
        Me.cmbContoPagamento.NomeCampoDaVisualizzare = "Calc_RiferimentoPerCombo"
        Me.cmbContoPagamento.SalvaStatoControllo = false
        Me.cmbContoPagamento.Size = New System.Drawing.Size(232, 21)
        Me.cmbContoPagamento.TabIndex = 428
        Me.cmbContoPagamento.Tag = "Id_Conto_Pagamento"
        '
        'cmdScorporaDaTotale
        '
        Me.cmdScorporaDaTotale.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdScorporaDaTotale.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdScorporaDaTotale.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdScorporaDaTotale.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdScorporaDaTotale.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdScorporaDaTotale.FlatAppearance.BorderSize = 0
        Me.cmdScorporaDaTotale.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdScorporaDaTotale.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdScorporaDaTotale.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdScorporaDaTotale.Image = My.Resources.Resources.Calcolatrice16
        Me.cmdScorporaDaTotale.Location = New System.Drawing.Point(481, 292)
        Me.cmdScorporaDaTotale.Name = "cmdScorporaDaTotale"
        Me.cmdScorporaDaTotale.Nascondi = false
        Me.cmdScorporaDaTotale.Size = New System.Drawing.Size(20, 23)
        Me.cmdScorporaDaTotale.TabIndex = 19
        Me.cmdScorporaDaTotale.Tag = ""
        Me.cmdScorporaDaTotale.UseVisualStyleBackColor = true
        '
        'cmdScorporaDaNetto
        '
        Me.cmdScorporaDaNetto.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdScorporaDaNetto.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdScorporaDaNetto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdScorporaDaNetto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdScorporaDaNetto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdScorporaDaNetto.FlatAppearance.BorderSize = 0
        Me.cmdScorporaDaNetto.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdScorporaDaNetto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdScorporaDaNetto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdScorporaDaNetto.Image = My.Resources.Resources.Calcolatrice16
        Me.cmdScorporaDaNetto.Location = New System.Drawing.Point(481, 266)
        Me.cmdScorporaDaNetto.Name = "cmdScorporaDaNetto"
        Me.cmdScorporaDaNetto.Nascondi = false
        Me.cmdScorporaDaNetto.Size = New System.Drawing.Size(20, 23)
        Me.cmdScorporaDaNetto.TabIndex = 17
        Me.cmdScorporaDaNetto.Tag = ""
        Me.cmdScorporaDaNetto.UseVisualStyleBackColor = true
        '
        'Label14
        '
        Me.Label14.AutoSize = true
        Me.Label14.Location = New System.Drawing.Point(322, 194)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(112, 13)
        Me.Label14.TabIndex = 405
        Me.Label14.Text = "Ritenuta previdenziale"
        '
        'Label10
        '
        Me.Label10.AutoSize = true
        Me.Label10.Location = New System.Drawing.Point(486, 220)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(15, 13)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "%"
        '
        'cmbCausaleFattura
        '
        Me.cmbCausaleFattura.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbCausaleFattura.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCausaleFattura.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbCausaleFattura.FormattingEnabled = true
        Me.cmbCausaleFattura.ItemHeight = 13
        Me.cmbCausaleFattura.Location = New System.Drawing.Point(70, 163)
        Me.cmbCausaleFattura.Name = "cmbCausaleFattura"
        Me.cmbCausaleFattura.Nascondi = false
        Me.cmbCausaleFattura.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbCausaleFattura.SalvaStatoControllo = false
        Me.cmbCausaleFattura.Size = New System.Drawing.Size(196, 21)
        Me.cmbCausaleFattura.TabIndex = 1
        Me.cmbCausaleFattura.Tag = "Id_Tipo_Causale"
        '
        'lblImponibile
        '
        Me.lblImponibile.AutoSize = true
        Me.lblImponibile.Location = New System.Drawing.Point(322, 168)
        Me.lblImponibile.Name = "lblImponibile"
        Me.lblImponibile.Size = New System.Drawing.Size(91, 13)
        Me.lblImponibile.TabIndex = 398
        Me.lblImponibile.Text = "Importo imponibile"
        '
        'txtImponibile
        '
        Me.txtImponibile.AccettaNumeriNegativi = true
        Me.txtImponibile.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtImponibile.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtImponibile.Location = New System.Drawing.Point(521, 164)
        Me.txtImponibile.Name = "txtImponibile"
        Me.txtImponibile.Nascondi = false
        Me.txtImponibile.NumeroDecimali = 2
        Me.txtImponibile.SalvaStatoControllo = false
        Me.txtImponibile.SelezionaTestoSuFocus = true
        Me.txtImponibile.SimboloMigliaia = true
        Me.txtImponibile.Size = New System.Drawing.Size(87, 20)
        Me.txtImponibile.TabIndex = 10
        Me.txtImponibile.Tag = "Importo_Imponibile"
        Me.txtImponibile.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtImponibile.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'cmdAnnullaCausaleFattura
        '
        Me.cmdAnnullaCausaleFattura.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaCausaleFattura.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaCausaleFattura.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaCausaleFattura.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaCausaleFattura.Enabled = false
        Me.cmdAnnullaCausaleFattura.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaCausaleFattura.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaCausaleFattura.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaCausaleFattura.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaCausaleFattura.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaCausaleFattura.Image = CType(resources.GetObject("cmdAnnullaCausaleFattura.Image"),System.Drawing.Image)
        Me.cmdAnnullaCausaleFattura.Location = New System.Drawing.Point(272, 161)
        Me.cmdAnnullaCausaleFattura.Name = "cmdAnnullaCausaleFattura"
        Me.cmdAnnullaCausaleFattura.Nascondi = false
        Me.cmdAnnullaCausaleFattura.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaCausaleFattura.TabIndex = 2
        Me.cmdAnnullaCausaleFattura.Tag = ""
        Me.cmdAnnullaCausaleFattura.UseVisualStyleBackColor = true
        '
        'lblNonImponibile
        '
        Me.lblNonImponibile.AutoSize = true
        Me.lblNonImponibile.Location = New System.Drawing.Point(322, 142)
        Me.lblNonImponibile.Name = "lblNonImponibile"
        Me.lblNonImponibile.Size = New System.Drawing.Size(112, 13)
        Me.lblNonImponibile.TabIndex = 413
        Me.lblNonImponibile.Text = "Importo non imponibile"
        '
        'txtTotaleFattura
        '
        Me.txtTotaleFattura.AccettaNumeriNegativi = true
        Me.txtTotaleFattura.BackColor = System.Drawing.SystemColors.Window
        Me.txtTotaleFattura.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtTotaleFattura.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtTotaleFattura.Location = New System.Drawing.Point(507, 294)
        Me.txtTotaleFattura.Name = "txtTotaleFattura"
        Me.txtTotaleFattura.Nascondi = false
        Me.txtTotaleFattura.NumeroDecimali = 2
        Me.txtTotaleFattura.SalvaStatoControllo = false
        Me.txtTotaleFattura.SelezionaTestoSuFocus = true
        Me.txtTotaleFattura.SimboloMigliaia = true
        Me.txtTotaleFattura.Size = New System.Drawing.Size(101, 20)
        Me.txtTotaleFattura.TabIndex = 20
        Me.txtTotaleFattura.Tag = "Totale"
        Me.txtTotaleFattura.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtTotaleFattura.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'txtNettoFattura
        '
        Me.txtNettoFattura.AccettaNumeriNegativi = true
        Me.txtNettoFattura.BackColor = System.Drawing.SystemColors.Window
        Me.txtNettoFattura.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtNettoFattura.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtNettoFattura.Location = New System.Drawing.Point(507, 268)
        Me.txtNettoFattura.Name = "txtNettoFattura"
        Me.txtNettoFattura.Nascondi = false
        Me.txtNettoFattura.NumeroDecimali = 2
        Me.txtNettoFattura.SalvaStatoControllo = false
        Me.txtNettoFattura.SelezionaTestoSuFocus = true
        Me.txtNettoFattura.SimboloMigliaia = true
        Me.txtNettoFattura.Size = New System.Drawing.Size(101, 20)
        Me.txtNettoFattura.TabIndex = 18
        Me.txtNettoFattura.Tag = "Netto"
        Me.txtNettoFattura.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtNettoFattura.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'Label15
        '
        Me.Label15.AutoSize = true
        Me.Label15.Location = New System.Drawing.Point(486, 246)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(15, 13)
        Me.Label15.TabIndex = 412
        Me.Label15.Text = "%"
        '
        'txtNonImponibile
        '
        Me.txtNonImponibile.AccettaNumeriNegativi = true
        Me.txtNonImponibile.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtNonImponibile.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtNonImponibile.Location = New System.Drawing.Point(521, 138)
        Me.txtNonImponibile.Name = "txtNonImponibile"
        Me.txtNonImponibile.Nascondi = false
        Me.txtNonImponibile.NumeroDecimali = 2
        Me.txtNonImponibile.SalvaStatoControllo = false
        Me.txtNonImponibile.SelezionaTestoSuFocus = true
        Me.txtNonImponibile.SimboloMigliaia = true
        Me.txtNonImponibile.Size = New System.Drawing.Size(87, 20)
        Me.txtNonImponibile.TabIndex = 9
        Me.txtNonImponibile.Tag = "Importo_non_Imponibile"
        Me.txtNonImponibile.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtNonImponibile.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'Label18
        '
        Me.Label18.AutoSize = true
        Me.Label18.Location = New System.Drawing.Point(322, 297)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(70, 13)
        Me.Label18.TabIndex = 417
        Me.Label18.Text = "Totale fattura"
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.Location = New System.Drawing.Point(12, 192)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(54, 13)
        Me.Label4.TabIndex = 420
        Me.Label4.Text = "Protocollo"
        '
        'MsTextBox1
        '
        Me.MsTextBox1.AccettaNumeriNegativi = true
        Me.MsTextBox1.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.MsTextBox1.FocusBackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox1.Location = New System.Drawing.Point(70, 190)
        Me.MsTextBox1.Name = "MsTextBox1"
        Me.MsTextBox1.Nascondi = false
        Me.MsTextBox1.NumeroDecimali = 0
        Me.MsTextBox1.SalvaStatoControllo = false
        Me.MsTextBox1.SelezionaTestoSuFocus = true
        Me.MsTextBox1.SimboloMigliaia = true
        Me.MsTextBox1.Size = New System.Drawing.Size(101, 20)
        Me.MsTextBox1.TabIndex = 3
        Me.MsTextBox1.Tag = "Numero_Protocollo"
        Me.MsTextBox1.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Text
        '
        'MsLinkLabel2
        '
        Me.MsLinkLabel2.AggiornaLabel = false
        Me.MsLinkLabel2.AutoSize = true
        Me.MsLinkLabel2.BackColor = System.Drawing.Color.Transparent
        Me.MsLinkLabel2.ControlloSecondario = true
        Me.MsLinkLabel2.DefaultTestoAttivo = Nothing
        Me.MsLinkLabel2.DescrizioneAttiva = false
        Me.MsLinkLabel2.DisabledLinkColor = System.Drawing.Color.Blue
        Me.MsLinkLabel2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.MsLinkLabel2.LinkArea = New System.Windows.Forms.LinkArea(0, 0)
        Me.MsLinkLabel2.LinkColor = System.Drawing.Color.Blue
        Me.MsLinkLabel2.Location = New System.Drawing.Point(12, 167)
        Me.MsLinkLabel2.Name = "MsLinkLabel2"
        Me.MsLinkLabel2.Nascondi = false
        Me.MsLinkLabel2.NomeCampo = "Id_Tipo_Causale"
        Me.MsLinkLabel2.NomeCampoDescrittivo = Nothing
        Me.MsLinkLabel2.NomeProcedura = "Modifica"
        Me.MsLinkLabel2.OggettoCollegato = Nothing
        Me.MsLinkLabel2.SalvaStatoControllo = false
        Me.MsLinkLabel2.Size = New System.Drawing.Size(45, 13)
        Me.MsLinkLabel2.TabIndex = 419
        Me.MsLinkLabel2.Tag = ""
        Me.MsLinkLabel2.Text = "Causale"
        '
        'Label13
        '
        Me.Label13.AutoSize = true
        Me.Label13.Location = New System.Drawing.Point(486, 194)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(15, 13)
        Me.Label13.TabIndex = 408
        Me.Label13.Text = "%"
        '
        'Label6
        '
        Me.Label6.AutoSize = true
        Me.Label6.Location = New System.Drawing.Point(322, 270)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(109, 13)
        Me.Label6.TabIndex = 415
        Me.Label6.Text = "Totale netto a pagare"
        '
        'txtPercRitenutaAcconto
        '
        Me.txtPercRitenutaAcconto.AccettaNumeriNegativi = false
        Me.txtPercRitenutaAcconto.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtPercRitenutaAcconto.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtPercRitenutaAcconto.Location = New System.Drawing.Point(440, 242)
        Me.txtPercRitenutaAcconto.Name = "txtPercRitenutaAcconto"
        Me.txtPercRitenutaAcconto.Nascondi = false
        Me.txtPercRitenutaAcconto.NumeroDecimali = 2
        Me.txtPercRitenutaAcconto.SalvaStatoControllo = false
        Me.txtPercRitenutaAcconto.SelezionaTestoSuFocus = true
        Me.txtPercRitenutaAcconto.SimboloMigliaia = true
        Me.txtPercRitenutaAcconto.Size = New System.Drawing.Size(40, 20)
        Me.txtPercRitenutaAcconto.TabIndex = 15
        Me.txtPercRitenutaAcconto.Tag = "Ritenuta_Acc_Perc"
        Me.txtPercRitenutaAcconto.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtPercRitenutaAcconto.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'txtIva
        '
        Me.txtIva.AccettaNumeriNegativi = true
        Me.txtIva.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtIva.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtIva.Location = New System.Drawing.Point(521, 216)
        Me.txtIva.Name = "txtIva"
        Me.txtIva.Nascondi = false
        Me.txtIva.NumeroDecimali = 2
        Me.txtIva.SalvaStatoControllo = false
        Me.txtIva.SelezionaTestoSuFocus = true
        Me.txtIva.SimboloMigliaia = true
        Me.txtIva.Size = New System.Drawing.Size(87, 20)
        Me.txtIva.TabIndex = 14
        Me.txtIva.Tag = "Iva_Calc"
        Me.txtIva.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtIva.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'txtRitenutaAcconto
        '
        Me.txtRitenutaAcconto.AccettaNumeriNegativi = true
        Me.txtRitenutaAcconto.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtRitenutaAcconto.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtRitenutaAcconto.Location = New System.Drawing.Point(521, 242)
        Me.txtRitenutaAcconto.Name = "txtRitenutaAcconto"
        Me.txtRitenutaAcconto.Nascondi = false
        Me.txtRitenutaAcconto.NumeroDecimali = 2
        Me.txtRitenutaAcconto.SalvaStatoControllo = false
        Me.txtRitenutaAcconto.SelezionaTestoSuFocus = true
        Me.txtRitenutaAcconto.SimboloMigliaia = true
        Me.txtRitenutaAcconto.Size = New System.Drawing.Size(87, 20)
        Me.txtRitenutaAcconto.TabIndex = 16
        Me.txtRitenutaAcconto.Tag = "Ritenuta_Acc_Calc"
        Me.txtRitenutaAcconto.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtRitenutaAcconto.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'txtPercIva
        '
        Me.txtPercIva.AccettaNumeriNegativi = false
        Me.txtPercIva.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtPercIva.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtPercIva.Location = New System.Drawing.Point(440, 216)
        Me.txtPercIva.Name = "txtPercIva"
        Me.txtPercIva.Nascondi = false
        Me.txtPercIva.NumeroDecimali = 2
        Me.txtPercIva.SalvaStatoControllo = false
        Me.txtPercIva.SelezionaTestoSuFocus = true
        Me.txtPercIva.SimboloMigliaia = true
        Me.txtPercIva.Size = New System.Drawing.Size(40, 20)
        Me.txtPercIva.TabIndex = 13
        Me.txtPercIva.Tag = "Iva_Perc"
        Me.txtPercIva.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtPercIva.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'txtPercRitenutaPrevidenziale
        '
        Me.txtPercRitenutaPrevidenziale.AccettaNumeriNegativi = false
        Me.txtPercRitenutaPrevidenziale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtPercRitenutaPrevidenziale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtPercRitenutaPrevidenziale.Location = New System.Drawing.Point(440, 190)
        Me.txtPercRitenutaPrevidenziale.Name = "txtPercRitenutaPrevidenziale"
        Me.txtPercRitenutaPrevidenziale.Nascondi = false
        Me.txtPercRitenutaPrevidenziale.NumeroDecimali = 2
        Me.txtPercRitenutaPrevidenziale.SalvaStatoControllo = false
        Me.txtPercRitenutaPrevidenziale.SelezionaTestoSuFocus = true
        Me.txtPercRitenutaPrevidenziale.SimboloMigliaia = true
        Me.txtPercRitenutaPrevidenziale.Size = New System.Drawing.Size(40, 20)
        Me.txtPercRitenutaPrevidenziale.TabIndex = 11
        Me.txtPercRitenutaPrevidenziale.Tag = "Ritenuta_Prev_Perc"
        Me.txtPercRitenutaPrevidenziale.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtPercRitenutaPrevidenziale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'lblRA
        '
        Me.lblRA.AutoSize = true
        Me.lblRA.Location = New System.Drawing.Point(322, 246)
        Me.lblRA.Name = "lblRA"
        Me.lblRA.Size = New System.Drawing.Size(72, 13)
        Me.lblRA.TabIndex = 409
        Me.lblRA.Text = "Ritenuta Acc."
        '
        'Label9
        '
        Me.Label9.AutoSize = true
        Me.Label9.Location = New System.Drawing.Point(322, 220)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(57, 13)
        Me.Label9.TabIndex = 401
        Me.Label9.Text = "Totale IVA"
        '
        'txtRitenutaPrevidenziale
        '
        Me.txtRitenutaPrevidenziale.AccettaNumeriNegativi = true
        Me.txtRitenutaPrevidenziale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtRitenutaPrevidenziale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtRitenutaPrevidenziale.Location = New System.Drawing.Point(521, 190)
        Me.txtRitenutaPrevidenziale.Name = "txtRitenutaPrevidenziale"
        Me.txtRitenutaPrevidenziale.Nascondi = false
        Me.txtRitenutaPrevidenziale.NumeroDecimali = 2
        Me.txtRitenutaPrevidenziale.SalvaStatoControllo = false
        Me.txtRitenutaPrevidenziale.SelezionaTestoSuFocus = true
        Me.txtRitenutaPrevidenziale.SimboloMigliaia = true
        Me.txtRitenutaPrevidenziale.Size = New System.Drawing.Size(87, 20)
        Me.txtRitenutaPrevidenziale.TabIndex = 12
        Me.txtRitenutaPrevidenziale.Tag = "Ritenuta_Prev_Calc"
        Me.txtRitenutaPrevidenziale.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtRitenutaPrevidenziale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.Numero_Double
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.Panel2.Controls.Add(Me.cmdScollegaDocumentoElettronico)
        Me.Panel2.Controls.Add(Me.Button3)
        Me.Panel2.Controls.Add(Me.Button4)
        Me.Panel2.Controls.Add(Me.cmdCalcolaFattura)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 386)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(647, 35)
        Me.Panel2.TabIndex = 265
        Me.Panel2.Tag = ""
        '
        'cmdScollegaDocumentoElettronico
        '
        Me.cmdScollegaDocumentoElettronico.BackColor = System.Drawing.Color.Transparent
        Me.cmdScollegaDocumentoElettronico.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdScollegaDocumentoElettronico.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdScollegaDocumentoElettronico.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdScollegaDocumentoElettronico.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdScollegaDocumentoElettronico.FlatAppearance.BorderSize = 0
        Me.cmdScollegaDocumentoElettronico.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdScollegaDocumentoElettronico.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdScollegaDocumentoElettronico.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdScollegaDocumentoElettronico.Image = My.Resources.Resources.Reset16
        Me.cmdScollegaDocumentoElettronico.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdScollegaDocumentoElettronico.Location = New System.Drawing.Point(178, 6)
        Me.cmdScollegaDocumentoElettronico.Name = "cmdScollegaDocumentoElettronico"
        Me.cmdScollegaDocumentoElettronico.Nascondi = false
        Me.cmdScollegaDocumentoElettronico.Size = New System.Drawing.Size(194, 23)
        Me.cmdScollegaDocumentoElettronico.TabIndex = 9
        Me.cmdScollegaDocumentoElettronico.Tag = ""
        Me.cmdScollegaDocumentoElettronico.Text = "  Scollega documento elettronico"
        Me.cmdScollegaDocumentoElettronico.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdScollegaDocumentoElettronico.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdScollegaDocumentoElettronico.UseVisualStyleBackColor = false
        Me.cmdScollegaDocumentoElettronico.Visible = false
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Button3.BackColor = System.Drawing.Color.Transparent
        Me.Button3.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.Button3.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button3.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.Button3.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.Image = My.Resources.Resources.Annulla16
        Me.Button3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button3.Location = New System.Drawing.Point(555, 4)
        Me.Button3.Name = "Button3"
        Me.Button3.Nascondi = false
        Me.Button3.Size = New System.Drawing.Size(80, 27)
        Me.Button3.TabIndex = 1
        Me.Button3.Tag = "Annulla"
        Me.Button3.Text = " Annulla"
        Me.Button3.UseVisualStyleBackColor = false
        '
        'Button4
        '
        Me.Button4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Button4.BackColor = System.Drawing.Color.Transparent
        Me.Button4.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.Button4.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.Button4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button4.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.Button4.FlatAppearance.BorderSize = 0
        Me.Button4.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.Button4.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Button4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button4.Image = My.Resources.Resources.ok
        Me.Button4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button4.Location = New System.Drawing.Point(469, 4)
        Me.Button4.Name = "Button4"
        Me.Button4.Nascondi = false
        Me.Button4.Size = New System.Drawing.Size(80, 27)
        Me.Button4.TabIndex = 0
        Me.Button4.Tag = "SalvaChiudi"
        Me.Button4.Text = "OK"
        Me.Button4.UseVisualStyleBackColor = false
        '
        'cmdCalcolaFattura
        '
        Me.cmdCalcolaFattura.BackColor = System.Drawing.Color.Transparent
        Me.cmdCalcolaFattura.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdCalcolaFattura.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdCalcolaFattura.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCalcolaFattura.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCalcolaFattura.FlatAppearance.BorderSize = 0
        Me.cmdCalcolaFattura.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCalcolaFattura.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCalcolaFattura.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCalcolaFattura.Image = CType(resources.GetObject("cmdCalcolaFattura.Image"),System.Drawing.Image)
        Me.cmdCalcolaFattura.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCalcolaFattura.Location = New System.Drawing.Point(27, 6)
        Me.cmdCalcolaFattura.Name = "cmdCalcolaFattura"
        Me.cmdCalcolaFattura.Nascondi = false
        Me.cmdCalcolaFattura.Size = New System.Drawing.Size(150, 23)
        Me.cmdCalcolaFattura.TabIndex = 8
        Me.cmdCalcolaFattura.Tag = ""
        Me.cmdCalcolaFattura.Text = "  Copia da registrazione"
        Me.cmdCalcolaFattura.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCalcolaFattura.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdCalcolaFattura.UseVisualStyleBackColor = false
        '
        'MsTopPanel
        '
        Me.MsTopPanel.BackColor = System.Drawing.SystemColors.Control
        Me.MsTopPanel.BackColorGradient1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsTopPanel.BackColorGradient2 = System.Drawing.SystemColors.Window
        Me.MsTopPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsTopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MsTopPanel.GradientIntensity = 95!
        Me.MsTopPanel.GradientPercentPosition = 40!
        Me.MsTopPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsTopPanel.Location = New System.Drawing.Point(0, 0)
        Me.MsTopPanel.Logo = My.Resources.Resources.Fiscali48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = false
        Me.MsTopPanel.Size = New System.Drawing.Size(647, 79)
        Me.MsTopPanel.SottoTitolo = "????????????"
        Me.MsTopPanel.TabIndex = 10
        Me.MsTopPanel.Titolo = "???????????"
        '
        'lnkSoggettoIVAMaNonRA
        '
        Me.lnkSoggettoIVAMaNonRA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lnkSoggettoIVAMaNonRA.Location = New System.Drawing.Point(325, 320)
        Me.lnkSoggettoIVAMaNonRA.Name = "lnkSoggettoIVAMaNonRA"
        Me.lnkSoggettoIVAMaNonRA.Size = New System.Drawing.Size(283, 13)
        Me.lnkSoggettoIVAMaNonRA.TabIndex = 443
        Me.lnkSoggettoIVAMaNonRA.TabStop = true
        Me.lnkSoggettoIVAMaNonRA.Text = "lnkSoggettoIVAMaNonRA"
        Me.lnkSoggettoIVAMaNonRA.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmFattura
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(647, 500)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.KeyPreview = true
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "frmFattura"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmFattura"
        Me.MsBottomPanel.ResumeLayout(false)
        Me.pnlDati.ResumeLayout(false)
        Me.pnlDati.PerformLayout
        CType(Me.picDURC,System.ComponentModel.ISupportInitialize).EndInit
        Me.pnlDatiIdentificativi.ResumeLayout(false)
        Me.pnlDatiIdentificativi.PerformLayout
        Me.pnlFornitore.ResumeLayout(false)
        Me.pnlFornitore.PerformLayout
        Me.Panel2.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents pnlDati As MSControls.MsPanel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Button3 As MSControls.MSButton
    Friend WithEvents Button4 As MSControls.MSButton
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents cmbTipoFattura As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaTipoFattura As MSControls.MSButton
    Friend WithEvents lblTipo As MSControls.MSLinkLabel
    Friend WithEvents lblFornitore As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents lnkFornitore As MSControls.MSLinkLabel
    Friend WithEvents lblData As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents cmbCausaleFattura As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaCausaleFattura As MSControls.MSButton
    Friend WithEvents lblImponibile As Label
    Friend WithEvents txtImponibile As MSControls.MSTextBox
    Friend WithEvents cmdFornitore As MSControls.MSButton
    Friend WithEvents lblNonImponibile As Label
    Friend WithEvents txtTotaleFattura As MSControls.MSTextBox
    Friend WithEvents txtNettoFattura As MSControls.MSTextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents MsLinkLabel2 As MSControls.MSLinkLabel
    Friend WithEvents lblNumero As Label
    Friend WithEvents MsTextBox1 As MSControls.MSTextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents TextBox3 As MSControls.MSTextBox
    Friend WithEvents txtNonImponibile As MSControls.MSTextBox
    Friend WithEvents cmdCalcolaFattura As MSControls.MSButton
    Friend WithEvents Label13 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtPercRitenutaAcconto As MSControls.MSTextBox
    Friend WithEvents txtIva As MSControls.MSTextBox
    Friend WithEvents txtRitenutaAcconto As MSControls.MSTextBox
    Friend WithEvents txtPercIva As MSControls.MSTextBox
    Friend WithEvents txtPercRitenutaPrevidenziale As MSControls.MSTextBox
    Friend WithEvents lblRA As Label
    Friend WithEvents dtpDataFattura As MSControls.MSDateTimePicker
    Friend WithEvents Label9 As Label
    Friend WithEvents txtRitenutaPrevidenziale As MSControls.MSTextBox
    Friend WithEvents cmdScorporaDaTotale As MSControls.MSButton
    Friend WithEvents cmdScorporaDaNetto As MSControls.MSButton
    Friend WithEvents Label3 As Label
    Friend WithEvents cmbContoPagamento As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaContoPagamento As MSControls.MSButton
    Friend WithEvents lblCFPIVA As Label
    Friend WithEvents chkIgnoraRA As MSControls.MsCheckBox
    Friend WithEvents chkRegimeMinimi As MSControls.MsCheckBox
    Friend WithEvents cmdCollegaFornitore As MSControls.MSButton
    Friend WithEvents pnlFornitore As Panel
    Friend WithEvents pnlDatiIdentificativi As Panel
    Friend WithEvents lblFatturaStudio As Label
    Friend WithEvents cmdAnnullaFatturaStudio As MSControls.MSButton
    Friend WithEvents cmdScollegaDocumentoElettronico As MSControls.MSButton
    Friend WithEvents Label24 As Label
    Friend WithEvents cmbRegimeFiscale As MSControls.MSComboBox
    Friend WithEvents lnkLegendaDURC As LinkLabel
    Friend WithEvents picDURC As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents lnkSoggettoIVAMaNonRA As LinkLabel
End Class
