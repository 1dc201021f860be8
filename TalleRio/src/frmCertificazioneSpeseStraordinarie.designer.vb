Partial Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCertificazioneSpeseStraordinarie))
        Dim ListViewGroup25 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup26 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup11 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup12 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup13 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup14 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.pnlSfondoRecord1 = New System.Windows.Forms.Panel()
        Me.pnlRecord1 = New MSControls.MsPanel()
        Me.cmdFunzioniAvanzate = New MSControls.MSButton()
        Me.cmdEsportaCoefficienti = New MSControls.MSButton()
        Me.cmdEsportaPerVisto = New MSControls.MSButton()
        Me.cmdCIR_Comunicazione = New MSControls.MSButton()
        Me.cmdGeneraFileCLPC = New MSControls.MSButton()
        Me.cmdGestisciCeditiSconti = New MSControls.MSButton()
        Me.cmdPreventivo = New MSControls.MSButton()
        Me.cmdContabilizza = New MSControls.MSButton()
        Me.chkMostraStringaCatastale = New MSControls.MsCheckBox()
        Me.cmdAssegnaSN = New MSControls.MSButton()
        Me.cmdRichiediDati = New MSControls.MSButton()
        Me.cmdVerifica = New MSControls.MSButton()
        Me.cmdStampeRecord1 = New MSControls.MSButton()
        Me.lvwRecord1 = New MSControls.MSListView()
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader12 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader21 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader13 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader20 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader14 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader17 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader16 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader15 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colCessioneSconto = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader11 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.mnuLvwRecord1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuVersatoTutto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVersatoNulloParziale = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPersonalizza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLegendaFlagCessioneSconto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModelliCIR = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRecuperaDatiDaCIR = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTentaRecuperoOpzioni2023 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSchedaAnagraficaPersona = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPertinenze = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.pnlSfondoImpostazioni = New System.Windows.Forms.Panel()
        Me.pnlElencoRegistrazioni = New MSControls.MsPanel()
        Me.cmdTipoIntervento18 = New MSControls.MSButton()
        Me.optRegistrazioniPerTipoPagamento = New MSControls.MsRadioButton()
        Me.optRegistrazioniPerIntervento = New MSControls.MsRadioButton()
        Me.optRegistrazioniPerEsercizio = New MSControls.MsRadioButton()
        Me.cmdAssegnaProsecuzioneLavori = New MSControls.MSButton()
        Me.cmdAssegnaTipoIntervento = New MSControls.MSButton()
        Me.lvwSpese = New MSControls.MSListView()
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRegistrazioni1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader19 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colTipoBanca = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colTipoPagamento = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.cmdTipoPagamento = New MSControls.MSButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAnnoFiscale = New MSControls.MSTextBox()
        Me.lblCondominio = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmdCondominio = New MSControls.MSButton()
        Me.txtCodCond = New MSControls.MSTextBox()
        Me.pnlSfondoRipartizione = New System.Windows.Forms.Panel()
        Me.pnlElencoRiparto = New MSControls.MsPanel()
        Me.optRaggruppaRipartoPerIntervento = New MSControls.MsRadioButton()
        Me.lvwRiparto = New MSControls.MSListView()
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.collRiferimentoRiparto = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.optRaggruppaRipartoPerUI = New MSControls.MsRadioButton()
        Me.optRaggruppaRipartoPerNominativo = New MSControls.MsRadioButton()
        Me.cmdStampeRiparto = New MSControls.MSButton()
        Me.tbrMain = New System.Windows.Forms.ToolStrip()
        Me.cmdImpostazioni = New System.Windows.Forms.ToolStripButton()
        Me.cmdRipartizione = New System.Windows.Forms.ToolStripButton()
        Me.cmdRecord1 = New System.Windows.Forms.ToolStripButton()
        Me.pnlSfondo = New System.Windows.Forms.Panel()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.mnuSeparatore1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVersatoAnagrafica = New System.Windows.Forms.ToolStripMenuItem()
        Me.MsBottomPanel.SuspendLayout()
        Me.pnlSfondoRecord1.SuspendLayout()
        Me.pnlRecord1.SuspendLayout()
        Me.mnuLvwRecord1.SuspendLayout()
        Me.pnlSfondoImpostazioni.SuspendLayout()
        Me.pnlElencoRegistrazioni.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.pnlSfondoRipartizione.SuspendLayout()
        Me.pnlElencoRiparto.SuspendLayout()
        Me.tbrMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'MsTopPanel
        '
        Me.MsTopPanel.BackColor = System.Drawing.SystemColors.Control
        Me.MsTopPanel.BackColorGradient1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsTopPanel.BackColorGradient2 = System.Drawing.SystemColors.Window
        Me.MsTopPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsTopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MsTopPanel.GradientIntensity = 95.0!
        Me.MsTopPanel.GradientPercentPosition = 40.0!
        Me.MsTopPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsTopPanel.Location = New System.Drawing.Point(0, 0)
        Me.MsTopPanel.Logo = My.Resources.Resources.CertificazioneSpeseStraordinarie48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(1005, 63)
        Me.MsTopPanel.SottoTitolo = "Elenco delle spese straordinarie da certificare"
        Me.MsTopPanel.TabIndex = 393
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "CERTIFICAZIONE SPESE STRAORDINARIE"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlSfondoRecord1)
        Me.MsBottomPanel.Controls.Add(Me.pnlSfondoImpostazioni)
        Me.MsBottomPanel.Controls.Add(Me.pnlSfondoRipartizione)
        Me.MsBottomPanel.Controls.Add(Me.tbrMain)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5.0!
        Me.MsBottomPanel.GradientPercentPosition = 80.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(1005, 471)
        Me.MsBottomPanel.TabIndex = 394
        '
        'pnlSfondoRecord1
        '
        Me.pnlSfondoRecord1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSfondoRecord1.BackColor = System.Drawing.Color.Transparent
        Me.pnlSfondoRecord1.Controls.Add(Me.pnlRecord1)
        Me.pnlSfondoRecord1.Location = New System.Drawing.Point(15, 27)
        Me.pnlSfondoRecord1.Name = "pnlSfondoRecord1"
        Me.pnlSfondoRecord1.Size = New System.Drawing.Size(958, 378)
        Me.pnlSfondoRecord1.TabIndex = 410
        '
        'pnlRecord1
        '
        Me.pnlRecord1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlRecord1.BackColor = System.Drawing.Color.Transparent
        Me.pnlRecord1.BackgroundImage = CType(resources.GetObject("pnlRecord1.BackgroundImage"), System.Drawing.Image)
        Me.pnlRecord1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlRecord1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlRecord1.Controls.Add(Me.cmdFunzioniAvanzate)
        Me.pnlRecord1.Controls.Add(Me.cmdEsportaCoefficienti)
        Me.pnlRecord1.Controls.Add(Me.cmdEsportaPerVisto)
        Me.pnlRecord1.Controls.Add(Me.cmdCIR_Comunicazione)
        Me.pnlRecord1.Controls.Add(Me.cmdGeneraFileCLPC)
        Me.pnlRecord1.Controls.Add(Me.cmdGestisciCeditiSconti)
        Me.pnlRecord1.Controls.Add(Me.cmdPreventivo)
        Me.pnlRecord1.Controls.Add(Me.cmdContabilizza)
        Me.pnlRecord1.Controls.Add(Me.chkMostraStringaCatastale)
        Me.pnlRecord1.Controls.Add(Me.cmdAssegnaSN)
        Me.pnlRecord1.Controls.Add(Me.cmdRichiediDati)
        Me.pnlRecord1.Controls.Add(Me.cmdVerifica)
        Me.pnlRecord1.Controls.Add(Me.cmdStampeRecord1)
        Me.pnlRecord1.Controls.Add(Me.lvwRecord1)
        Me.pnlRecord1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlRecord1.Location = New System.Drawing.Point(7, 12)
        Me.pnlRecord1.Logo = My.Resources.Resources.Anagrafiche32
        Me.pnlRecord1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlRecord1.MostraLogo = True
        Me.pnlRecord1.Name = "pnlRecord1"
        Me.pnlRecord1.SalvaStatoControllo = False
        Me.pnlRecord1.Size = New System.Drawing.Size(938, 357)
        Me.pnlRecord1.TabIndex = 389
        Me.pnlRecord1.Titolo = "?????????"
        Me.pnlRecord1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlRecord1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdFunzioniAvanzate
        '
        Me.cmdFunzioniAvanzate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdFunzioniAvanzate.BackColor = System.Drawing.Color.Transparent
        Me.cmdFunzioniAvanzate.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdFunzioniAvanzate.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdFunzioniAvanzate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdFunzioniAvanzate.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdFunzioniAvanzate.FlatAppearance.BorderSize = 0
        Me.cmdFunzioniAvanzate.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdFunzioniAvanzate.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdFunzioniAvanzate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdFunzioniAvanzate.Image = My.Resources.Resources.Strumenti16
        Me.cmdFunzioniAvanzate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdFunzioniAvanzate.Location = New System.Drawing.Point(679, 320)
        Me.cmdFunzioniAvanzate.Name = "cmdFunzioniAvanzate"
        Me.cmdFunzioniAvanzate.Nascondi = False
        Me.cmdFunzioniAvanzate.Size = New System.Drawing.Size(148, 27)
        Me.cmdFunzioniAvanzate.TabIndex = 468
        Me.cmdFunzioniAvanzate.Tag = ""
        Me.cmdFunzioniAvanzate.Text = "  Funzioni avanzate"
        Me.cmdFunzioniAvanzate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdFunzioniAvanzate.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdFunzioniAvanzate.UseVisualStyleBackColor = False
        '
        'cmdEsportaCoefficienti
        '
        Me.cmdEsportaCoefficienti.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEsportaCoefficienti.BackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaCoefficienti.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdEsportaCoefficienti.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdEsportaCoefficienti.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdEsportaCoefficienti.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEsportaCoefficienti.FlatAppearance.BorderSize = 0
        Me.cmdEsportaCoefficienti.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaCoefficienti.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdEsportaCoefficienti.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEsportaCoefficienti.Image = My.Resources.Resources.Salva16
        Me.cmdEsportaCoefficienti.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaCoefficienti.Location = New System.Drawing.Point(355, 44)
        Me.cmdEsportaCoefficienti.Name = "cmdEsportaCoefficienti"
        Me.cmdEsportaCoefficienti.Nascondi = False
        Me.cmdEsportaCoefficienti.Size = New System.Drawing.Size(139, 27)
        Me.cmdEsportaCoefficienti.TabIndex = 467
        Me.cmdEsportaCoefficienti.Tag = ""
        Me.cmdEsportaCoefficienti.Text = "  Esporta coefficienti"
        Me.cmdEsportaCoefficienti.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaCoefficienti.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdEsportaCoefficienti.UseVisualStyleBackColor = False
        Me.cmdEsportaCoefficienti.Visible = False
        '
        'cmdEsportaPerVisto
        '
        Me.cmdEsportaPerVisto.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEsportaPerVisto.BackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaPerVisto.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdEsportaPerVisto.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdEsportaPerVisto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdEsportaPerVisto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEsportaPerVisto.FlatAppearance.BorderSize = 0
        Me.cmdEsportaPerVisto.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaPerVisto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdEsportaPerVisto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEsportaPerVisto.Image = My.Resources.Resources.Salva16
        Me.cmdEsportaPerVisto.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaPerVisto.Location = New System.Drawing.Point(500, 44)
        Me.cmdEsportaPerVisto.Name = "cmdEsportaPerVisto"
        Me.cmdEsportaPerVisto.Nascondi = False
        Me.cmdEsportaPerVisto.Size = New System.Drawing.Size(125, 27)
        Me.cmdEsportaPerVisto.TabIndex = 466
        Me.cmdEsportaPerVisto.Tag = ""
        Me.cmdEsportaPerVisto.Text = "  Esporta per visto"
        Me.cmdEsportaPerVisto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaPerVisto.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdEsportaPerVisto.UseVisualStyleBackColor = False
        Me.cmdEsportaPerVisto.Visible = False
        '
        'cmdCIR_Comunicazione
        '
        Me.cmdCIR_Comunicazione.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCIR_Comunicazione.BackColor = System.Drawing.Color.Transparent
        Me.cmdCIR_Comunicazione.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdCIR_Comunicazione.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdCIR_Comunicazione.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCIR_Comunicazione.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCIR_Comunicazione.FlatAppearance.BorderSize = 0
        Me.cmdCIR_Comunicazione.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCIR_Comunicazione.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCIR_Comunicazione.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCIR_Comunicazione.Image = My.Resources.Resources.AdE16
        Me.cmdCIR_Comunicazione.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCIR_Comunicazione.Location = New System.Drawing.Point(631, 44)
        Me.cmdCIR_Comunicazione.Name = "cmdCIR_Comunicazione"
        Me.cmdCIR_Comunicazione.Nascondi = False
        Me.cmdCIR_Comunicazione.Size = New System.Drawing.Size(141, 27)
        Me.cmdCIR_Comunicazione.TabIndex = 465
        Me.cmdCIR_Comunicazione.Tag = ""
        Me.cmdCIR_Comunicazione.Text = "  File telematico: CIR"
        Me.cmdCIR_Comunicazione.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCIR_Comunicazione.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdCIR_Comunicazione.UseVisualStyleBackColor = False
        '
        'cmdGeneraFileCLPC
        '
        Me.cmdGeneraFileCLPC.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdGeneraFileCLPC.BackColor = System.Drawing.Color.Transparent
        Me.cmdGeneraFileCLPC.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdGeneraFileCLPC.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdGeneraFileCLPC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdGeneraFileCLPC.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGeneraFileCLPC.FlatAppearance.BorderSize = 0
        Me.cmdGeneraFileCLPC.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdGeneraFileCLPC.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdGeneraFileCLPC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGeneraFileCLPC.Image = My.Resources.Resources.AdE16
        Me.cmdGeneraFileCLPC.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdGeneraFileCLPC.Location = New System.Drawing.Point(778, 44)
        Me.cmdGeneraFileCLPC.Name = "cmdGeneraFileCLPC"
        Me.cmdGeneraFileCLPC.Nascondi = False
        Me.cmdGeneraFileCLPC.Size = New System.Drawing.Size(142, 27)
        Me.cmdGeneraFileCLPC.TabIndex = 464
        Me.cmdGeneraFileCLPC.Tag = ""
        Me.cmdGeneraFileCLPC.Text = "  File telematico: CLPC"
        Me.cmdGeneraFileCLPC.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdGeneraFileCLPC.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdGeneraFileCLPC.UseVisualStyleBackColor = False
        '
        'cmdGestisciCeditiSconti
        '
        Me.cmdGestisciCeditiSconti.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdGestisciCeditiSconti.BackColor = System.Drawing.Color.Transparent
        Me.cmdGestisciCeditiSconti.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdGestisciCeditiSconti.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdGestisciCeditiSconti.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdGestisciCeditiSconti.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGestisciCeditiSconti.FlatAppearance.BorderSize = 0
        Me.cmdGestisciCeditiSconti.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdGestisciCeditiSconti.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdGestisciCeditiSconti.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGestisciCeditiSconti.Image = My.Resources.Resources.CreditoCeduto16
        Me.cmdGestisciCeditiSconti.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdGestisciCeditiSconti.Location = New System.Drawing.Point(535, 320)
        Me.cmdGestisciCeditiSconti.Name = "cmdGestisciCeditiSconti"
        Me.cmdGestisciCeditiSconti.Nascondi = False
        Me.cmdGestisciCeditiSconti.Size = New System.Drawing.Size(138, 27)
        Me.cmdGestisciCeditiSconti.TabIndex = 463
        Me.cmdGestisciCeditiSconti.Tag = ""
        Me.cmdGestisciCeditiSconti.Text = "  Cedi credito / sconto"
        Me.cmdGestisciCeditiSconti.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdGestisciCeditiSconti.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdGestisciCeditiSconti.UseVisualStyleBackColor = False
        '
        'cmdPreventivo
        '
        Me.cmdPreventivo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdPreventivo.BackColor = System.Drawing.Color.Transparent
        Me.cmdPreventivo.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdPreventivo.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdPreventivo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdPreventivo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdPreventivo.FlatAppearance.BorderSize = 0
        Me.cmdPreventivo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdPreventivo.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdPreventivo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPreventivo.Image = My.Resources.Resources.PreventivoServizio16
        Me.cmdPreventivo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPreventivo.Location = New System.Drawing.Point(199, 320)
        Me.cmdPreventivo.Name = "cmdPreventivo"
        Me.cmdPreventivo.Nascondi = False
        Me.cmdPreventivo.Size = New System.Drawing.Size(98, 27)
        Me.cmdPreventivo.TabIndex = 462
        Me.cmdPreventivo.Tag = ""
        Me.cmdPreventivo.Text = "  Preventivo"
        Me.cmdPreventivo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPreventivo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdPreventivo.UseVisualStyleBackColor = False
        Me.cmdPreventivo.Visible = False
        '
        'cmdContabilizza
        '
        Me.cmdContabilizza.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdContabilizza.BackColor = System.Drawing.Color.Transparent
        Me.cmdContabilizza.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdContabilizza.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdContabilizza.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdContabilizza.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdContabilizza.FlatAppearance.BorderSize = 0
        Me.cmdContabilizza.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdContabilizza.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdContabilizza.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdContabilizza.Image = My.Resources.Resources.Movimento16
        Me.cmdContabilizza.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdContabilizza.Location = New System.Drawing.Point(425, 320)
        Me.cmdContabilizza.Name = "cmdContabilizza"
        Me.cmdContabilizza.Nascondi = False
        Me.cmdContabilizza.Size = New System.Drawing.Size(104, 27)
        Me.cmdContabilizza.TabIndex = 460
        Me.cmdContabilizza.Tag = ""
        Me.cmdContabilizza.Text = "  Contabilizza"
        Me.cmdContabilizza.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdContabilizza.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdContabilizza.UseVisualStyleBackColor = False
        '
        'chkMostraStringaCatastale
        '
        Me.chkMostraStringaCatastale.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraStringaCatastale.Location = New System.Drawing.Point(13, 50)
        Me.chkMostraStringaCatastale.Name = "chkMostraStringaCatastale"
        Me.chkMostraStringaCatastale.Nascondi = False
        Me.chkMostraStringaCatastale.SalvaStatoControllo = False
        Me.chkMostraStringaCatastale.Size = New System.Drawing.Size(169, 17)
        Me.chkMostraStringaCatastale.TabIndex = 457
        Me.chkMostraStringaCatastale.Tag = "Mostra_Stringa_Catastale"
        Me.chkMostraStringaCatastale.Text = "Mostra i riferimenti catastali"
        Me.chkMostraStringaCatastale.UseVisualStyleBackColor = False
        '
        'cmdAssegnaSN
        '
        Me.cmdAssegnaSN.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAssegnaSN.BackColor = System.Drawing.Color.Transparent
        Me.cmdAssegnaSN.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAssegnaSN.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAssegnaSN.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAssegnaSN.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAssegnaSN.FlatAppearance.BorderSize = 0
        Me.cmdAssegnaSN.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAssegnaSN.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAssegnaSN.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAssegnaSN.Image = My.Resources.Resources.Incasso16
        Me.cmdAssegnaSN.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssegnaSN.Location = New System.Drawing.Point(313, 320)
        Me.cmdAssegnaSN.Name = "cmdAssegnaSN"
        Me.cmdAssegnaSN.Nascondi = False
        Me.cmdAssegnaSN.Size = New System.Drawing.Size(106, 27)
        Me.cmdAssegnaSN.TabIndex = 456
        Me.cmdAssegnaSN.Tag = ""
        Me.cmdAssegnaSN.Text = "  Assegna S/N"
        Me.cmdAssegnaSN.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssegnaSN.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAssegnaSN.UseVisualStyleBackColor = False
        '
        'cmdRichiediDati
        '
        Me.cmdRichiediDati.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRichiediDati.BackColor = System.Drawing.Color.Transparent
        Me.cmdRichiediDati.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdRichiediDati.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdRichiediDati.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdRichiediDati.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRichiediDati.FlatAppearance.BorderSize = 0
        Me.cmdRichiediDati.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdRichiediDati.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdRichiediDati.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRichiediDati.Image = My.Resources.Resources.DatiMancanti16
        Me.cmdRichiediDati.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRichiediDati.Location = New System.Drawing.Point(95, 320)
        Me.cmdRichiediDati.Name = "cmdRichiediDati"
        Me.cmdRichiediDati.Nascondi = False
        Me.cmdRichiediDati.Size = New System.Drawing.Size(98, 27)
        Me.cmdRichiediDati.TabIndex = 445
        Me.cmdRichiediDati.Tag = ""
        Me.cmdRichiediDati.Text = "  Richiedi dati"
        Me.cmdRichiediDati.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRichiediDati.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdRichiediDati.UseVisualStyleBackColor = False
        '
        'cmdVerifica
        '
        Me.cmdVerifica.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdVerifica.BackColor = System.Drawing.Color.Transparent
        Me.cmdVerifica.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdVerifica.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdVerifica.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdVerifica.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdVerifica.FlatAppearance.BorderSize = 0
        Me.cmdVerifica.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdVerifica.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdVerifica.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdVerifica.Image = My.Resources.Resources.Check16
        Me.cmdVerifica.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVerifica.Location = New System.Drawing.Point(12, 320)
        Me.cmdVerifica.Name = "cmdVerifica"
        Me.cmdVerifica.Nascondi = False
        Me.cmdVerifica.Size = New System.Drawing.Size(77, 27)
        Me.cmdVerifica.TabIndex = 444
        Me.cmdVerifica.Tag = ""
        Me.cmdVerifica.Text = "  Verifica"
        Me.cmdVerifica.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVerifica.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdVerifica.UseVisualStyleBackColor = False
        '
        'cmdStampeRecord1
        '
        Me.cmdStampeRecord1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStampeRecord1.BackColor = System.Drawing.Color.Transparent
        Me.cmdStampeRecord1.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdStampeRecord1.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdStampeRecord1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdStampeRecord1.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdStampeRecord1.FlatAppearance.BorderSize = 0
        Me.cmdStampeRecord1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdStampeRecord1.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdStampeRecord1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdStampeRecord1.Image = My.Resources.Resources.printer16
        Me.cmdStampeRecord1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStampeRecord1.Location = New System.Drawing.Point(840, 320)
        Me.cmdStampeRecord1.Name = "cmdStampeRecord1"
        Me.cmdStampeRecord1.Nascondi = False
        Me.cmdStampeRecord1.Size = New System.Drawing.Size(80, 27)
        Me.cmdStampeRecord1.TabIndex = 443
        Me.cmdStampeRecord1.Tag = ""
        Me.cmdStampeRecord1.Text = "  Stampe"
        Me.cmdStampeRecord1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStampeRecord1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdStampeRecord1.UseVisualStyleBackColor = False
        '
        'lvwRecord1
        '
        Me.lvwRecord1.AbilitaGestioneColonne = True
        Me.lvwRecord1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwRecord1.AttivaModificaVeloce = False
        Me.lvwRecord1.AutoRefreshAltriControlli = False
        Me.lvwRecord1.ChiaveSpostamento = False
        Me.lvwRecord1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader10, Me.ColumnHeader12, Me.ColumnHeader21, Me.ColumnHeader13, Me.ColumnHeader7, Me.ColumnHeader20, Me.ColumnHeader14, Me.ColumnHeader17, Me.ColumnHeader16, Me.ColumnHeader15, Me.colCessioneSconto, Me.ColumnHeader11})
        Me.lvwRecord1.ContextMenuStrip = Me.mnuLvwRecord1
        Me.lvwRecord1.FullRowSelect = True
        Me.lvwRecord1.GridLines = True
        ListViewGroup25.Header = "ListViewGroup"
        ListViewGroup25.Name = "ListViewGroup1"
        ListViewGroup26.Header = "ListViewGroup"
        ListViewGroup26.Name = "ListViewGroup2"
        Me.lvwRecord1.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup25, ListViewGroup26})
        Me.lvwRecord1.GruppoSelezionato = Nothing
        Me.lvwRecord1.HideSelection = False
        Me.lvwRecord1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lvwRecord1.IndiciColonneFisse = ""
        Me.lvwRecord1.IndiciColonneMobili = "1"
        Me.lvwRecord1.ListaModelliGruppi = CType(resources.GetObject("lvwRecord1.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwRecord1.Location = New System.Drawing.Point(12, 77)
        Me.lvwRecord1.MultiSelect = False
        Me.lvwRecord1.Name = "lvwRecord1"
        Me.lvwRecord1.Nascondi = False
        Me.lvwRecord1.NomeDettagliDaMostrare = Nothing
        Me.lvwRecord1.NumeroCaratteriIndentazione = 3
        Me.lvwRecord1.NumeroColonnaNomeProcedura = 1
        Me.lvwRecord1.NumeroColonneFisse = 0
        Me.lvwRecord1.OrdinamentoSuColumnClick = True
        Me.lvwRecord1.ProteggiDati = False
        Me.lvwRecord1.PuòAggiungere = False
        Me.lvwRecord1.PuòEliminare = False
        Me.lvwRecord1.PuòModificare = False
        Me.lvwRecord1.SalvaStatoControllo = True
        Me.lvwRecord1.Size = New System.Drawing.Size(908, 235)
        Me.lvwRecord1.TabIndex = 397
        Me.lvwRecord1.Tag = "Record1"
        Me.lvwRecord1.UseCompatibleStateImageBehavior = False
        Me.lvwRecord1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Tag = ""
        Me.ColumnHeader10.Text = ""
        Me.ColumnHeader10.Width = 22
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Tag = "Calc_RiferimentoDettaglio"
        Me.ColumnHeader12.Text = "Riferimento"
        Me.ColumnHeader12.Width = 210
        '
        'ColumnHeader21
        '
        Me.ColumnHeader21.Tag = "Calc_SituazioneParticolare"
        Me.ColumnHeader21.Text = "S.P."
        Me.ColumnHeader21.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader21.Width = 40
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Tag = "Soggetto_Codice_Fiscale"
        Me.ColumnHeader13.Text = "C.F."
        Me.ColumnHeader13.Width = 140
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Tag = "Calc_CodiceTipologiaSoggetto"
        Me.ColumnHeader7.Text = "Tipo"
        Me.ColumnHeader7.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader7.Width = 35
        '
        'ColumnHeader20
        '
        Me.ColumnHeader20.Tag = "Calc_Abitabilità"
        Me.ColumnHeader20.Text = "Abit."
        Me.ColumnHeader20.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader20.Width = 35
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Tag = "Calc_NumeroPertinenze"
        Me.ColumnHeader14.Text = "Pert."
        Me.ColumnHeader14.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader14.Width = 35
        '
        'ColumnHeader17
        '
        Me.ColumnHeader17.Tag = "Calc_ImportoAssegnato"
        Me.ColumnHeader17.Text = "Importo"
        Me.ColumnHeader17.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader17.Width = 80
        '
        'ColumnHeader16
        '
        Me.ColumnHeader16.Tag = "Calc_PagatoCompletamente"
        Me.ColumnHeader16.Text = "Versato"
        Me.ColumnHeader16.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader16.Width = 50
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Tag = "Calc_ImportoInDetrazione"
        Me.ColumnHeader15.Text = "Detrazione"
        Me.ColumnHeader15.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader15.Width = 75
        '
        'colCessioneSconto
        '
        Me.colCessioneSconto.Tag = "Calc_CreditoCeduto"
        Me.colCessioneSconto.Text = "Ces. / Sco."
        Me.colCessioneSconto.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colCessioneSconto.Width = 75
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Tag = "Calc_CIR_GiàDichiarato"
        Me.ColumnHeader11.Text = "CIR"
        Me.ColumnHeader11.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader11.Width = 75
        '
        'mnuLvwRecord1
        '
        Me.mnuLvwRecord1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVersatoTutto, Me.mnuVersatoNulloParziale, Me.ToolStripMenuItem2, Me.mnuVersatoAnagrafica, Me.mnuSeparatore1, Me.mnuPersonalizza, Me.mnuLegendaFlagCessioneSconto, Me.mnuModelliCIR, Me.mnuRecuperaDatiDaCIR, Me.mnuTentaRecuperoOpzioni2023, Me.ToolStripMenuItem1, Me.mnuSchedaAnagraficaPersona, Me.mnuPertinenze, Me.ToolStripMenuItem3})
        Me.mnuLvwRecord1.Name = "mnuPromemoria"
        Me.mnuLvwRecord1.Size = New System.Drawing.Size(257, 248)
        '
        'mnuVersatoTutto
        '
        Me.mnuVersatoTutto.Image = My.Resources.Resources.Ok16
        Me.mnuVersatoTutto.Name = "mnuVersatoTutto"
        Me.mnuVersatoTutto.Size = New System.Drawing.Size(256, 22)
        Me.mnuVersatoTutto.Text = "Versato completamente"
        '
        'mnuVersatoNulloParziale
        '
        Me.mnuVersatoNulloParziale.Image = My.Resources.Resources.Annulla16
        Me.mnuVersatoNulloParziale.Name = "mnuVersatoNulloParziale"
        Me.mnuVersatoNulloParziale.Size = New System.Drawing.Size(256, 22)
        Me.mnuVersatoNulloParziale.Text = "Versato parzialmente / non versato"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(253, 6)
        '
        'mnuPersonalizza
        '
        Me.mnuPersonalizza.Image = My.Resources.Resources.CreditoCeduto16
        Me.mnuPersonalizza.Name = "mnuPersonalizza"
        Me.mnuPersonalizza.Size = New System.Drawing.Size(256, 22)
        Me.mnuPersonalizza.Text = "Impostazioni avanzate"
        '
        'mnuLegendaFlagCessioneSconto
        '
        Me.mnuLegendaFlagCessioneSconto.Name = "mnuLegendaFlagCessioneSconto"
        Me.mnuLegendaFlagCessioneSconto.Size = New System.Drawing.Size(256, 22)
        Me.mnuLegendaFlagCessioneSconto.Text = "Legenda ""Flag cessione/sconto"""
        '
        'mnuModelliCIR
        '
        Me.mnuModelliCIR.Name = "mnuModelliCIR"
        Me.mnuModelliCIR.Size = New System.Drawing.Size(256, 22)
        Me.mnuModelliCIR.Text = "Modelli CIR"
        '
        'mnuRecuperaDatiDaCIR
        '
        Me.mnuRecuperaDatiDaCIR.Name = "mnuRecuperaDatiDaCIR"
        Me.mnuRecuperaDatiDaCIR.Size = New System.Drawing.Size(256, 22)
        Me.mnuRecuperaDatiDaCIR.Text = "Recupera dati da modello CIR"
        '
        'mnuTentaRecuperoOpzioni2023
        '
        Me.mnuTentaRecuperoOpzioni2023.Name = "mnuTentaRecuperoOpzioni2023"
        Me.mnuTentaRecuperoOpzioni2023.Size = New System.Drawing.Size(256, 22)
        Me.mnuTentaRecuperoOpzioni2023.Text = "Recupera dati opzioni"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(253, 6)
        '
        'mnuSchedaAnagraficaPersona
        '
        Me.mnuSchedaAnagraficaPersona.Image = My.Resources.Resources.Anagrafica16
        Me.mnuSchedaAnagraficaPersona.Name = "mnuSchedaAnagraficaPersona"
        Me.mnuSchedaAnagraficaPersona.Size = New System.Drawing.Size(256, 22)
        Me.mnuSchedaAnagraficaPersona.Text = "Scheda anagrafica"
        '
        'mnuPertinenze
        '
        Me.mnuPertinenze.Image = My.Resources.Resources.UnitaImmobiliare16
        Me.mnuPertinenze.Name = "mnuPertinenze"
        Me.mnuPertinenze.Size = New System.Drawing.Size(256, 22)
        Me.mnuPertinenze.Text = "Pertinenze"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(253, 6)
        '
        'pnlSfondoImpostazioni
        '
        Me.pnlSfondoImpostazioni.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSfondoImpostazioni.BackColor = System.Drawing.Color.Transparent
        Me.pnlSfondoImpostazioni.Controls.Add(Me.pnlElencoRegistrazioni)
        Me.pnlSfondoImpostazioni.Controls.Add(Me.MsPanel2)
        Me.pnlSfondoImpostazioni.Location = New System.Drawing.Point(3, 72)
        Me.pnlSfondoImpostazioni.Name = "pnlSfondoImpostazioni"
        Me.pnlSfondoImpostazioni.Size = New System.Drawing.Size(920, 387)
        Me.pnlSfondoImpostazioni.TabIndex = 408
        '
        'pnlElencoRegistrazioni
        '
        Me.pnlElencoRegistrazioni.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlElencoRegistrazioni.BackColor = System.Drawing.Color.Transparent
        Me.pnlElencoRegistrazioni.BackgroundImage = CType(resources.GetObject("pnlElencoRegistrazioni.BackgroundImage"), System.Drawing.Image)
        Me.pnlElencoRegistrazioni.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlElencoRegistrazioni.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElencoRegistrazioni.Controls.Add(Me.cmdTipoIntervento18)
        Me.pnlElencoRegistrazioni.Controls.Add(Me.optRegistrazioniPerTipoPagamento)
        Me.pnlElencoRegistrazioni.Controls.Add(Me.optRegistrazioniPerIntervento)
        Me.pnlElencoRegistrazioni.Controls.Add(Me.optRegistrazioniPerEsercizio)
        Me.pnlElencoRegistrazioni.Controls.Add(Me.cmdAssegnaProsecuzioneLavori)
        Me.pnlElencoRegistrazioni.Controls.Add(Me.cmdAssegnaTipoIntervento)
        Me.pnlElencoRegistrazioni.Controls.Add(Me.lvwSpese)
        Me.pnlElencoRegistrazioni.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlElencoRegistrazioni.Location = New System.Drawing.Point(7, 91)
        Me.pnlElencoRegistrazioni.Logo = My.Resources.Resources.CertificazioneSpeseStraordinarie32
        Me.pnlElencoRegistrazioni.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlElencoRegistrazioni.MostraLogo = True
        Me.pnlElencoRegistrazioni.Name = "pnlElencoRegistrazioni"
        Me.pnlElencoRegistrazioni.SalvaStatoControllo = False
        Me.pnlElencoRegistrazioni.Size = New System.Drawing.Size(908, 284)
        Me.pnlElencoRegistrazioni.TabIndex = 382
        Me.pnlElencoRegistrazioni.Titolo = "?????????"
        Me.pnlElencoRegistrazioni.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElencoRegistrazioni.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdTipoIntervento18
        '
        Me.cmdTipoIntervento18.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdTipoIntervento18.BackColor = System.Drawing.Color.Transparent
        Me.cmdTipoIntervento18.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdTipoIntervento18.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdTipoIntervento18.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdTipoIntervento18.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdTipoIntervento18.FlatAppearance.BorderSize = 0
        Me.cmdTipoIntervento18.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdTipoIntervento18.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdTipoIntervento18.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdTipoIntervento18.Image = My.Resources.Resources.Catalogo16
        Me.cmdTipoIntervento18.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdTipoIntervento18.Location = New System.Drawing.Point(173, 248)
        Me.cmdTipoIntervento18.Name = "cmdTipoIntervento18"
        Me.cmdTipoIntervento18.Nascondi = False
        Me.cmdTipoIntervento18.Size = New System.Drawing.Size(175, 27)
        Me.cmdTipoIntervento18.TabIndex = 451
        Me.cmdTipoIntervento18.Tag = ""
        Me.cmdTipoIntervento18.Text = "  Assegna tipo intervento 18"
        Me.cmdTipoIntervento18.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdTipoIntervento18.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdTipoIntervento18.UseVisualStyleBackColor = False
        '
        'optRegistrazioniPerTipoPagamento
        '
        Me.optRegistrazioniPerTipoPagamento.AutoSize = True
        Me.optRegistrazioniPerTipoPagamento.Location = New System.Drawing.Point(311, 40)
        Me.optRegistrazioniPerTipoPagamento.Name = "optRegistrazioniPerTipoPagamento"
        Me.optRegistrazioniPerTipoPagamento.Nascondi = False
        Me.optRegistrazioniPerTipoPagamento.SalvaStatoControllo = False
        Me.optRegistrazioniPerTipoPagamento.Size = New System.Drawing.Size(172, 17)
        Me.optRegistrazioniPerTipoPagamento.TabIndex = 450
        Me.optRegistrazioniPerTipoPagamento.Text = "Raggruppa per tipo pagamento"
        Me.optRegistrazioniPerTipoPagamento.UseVisualStyleBackColor = True
        '
        'optRegistrazioniPerIntervento
        '
        Me.optRegistrazioniPerIntervento.AutoSize = True
        Me.optRegistrazioniPerIntervento.Location = New System.Drawing.Point(159, 40)
        Me.optRegistrazioniPerIntervento.Name = "optRegistrazioniPerIntervento"
        Me.optRegistrazioniPerIntervento.Nascondi = False
        Me.optRegistrazioniPerIntervento.SalvaStatoControllo = False
        Me.optRegistrazioniPerIntervento.Size = New System.Drawing.Size(146, 17)
        Me.optRegistrazioniPerIntervento.TabIndex = 449
        Me.optRegistrazioniPerIntervento.Text = "Raggruppa per intervento"
        Me.optRegistrazioniPerIntervento.UseVisualStyleBackColor = True
        '
        'optRegistrazioniPerEsercizio
        '
        Me.optRegistrazioniPerEsercizio.AutoSize = True
        Me.optRegistrazioniPerEsercizio.Checked = True
        Me.optRegistrazioniPerEsercizio.Location = New System.Drawing.Point(13, 40)
        Me.optRegistrazioniPerEsercizio.Name = "optRegistrazioniPerEsercizio"
        Me.optRegistrazioniPerEsercizio.Nascondi = False
        Me.optRegistrazioniPerEsercizio.SalvaStatoControllo = False
        Me.optRegistrazioniPerEsercizio.Size = New System.Drawing.Size(140, 17)
        Me.optRegistrazioniPerEsercizio.TabIndex = 448
        Me.optRegistrazioniPerEsercizio.TabStop = True
        Me.optRegistrazioniPerEsercizio.Text = "Raggruppa per esercizio"
        Me.optRegistrazioniPerEsercizio.UseVisualStyleBackColor = True
        '
        'cmdAssegnaProsecuzioneLavori
        '
        Me.cmdAssegnaProsecuzioneLavori.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAssegnaProsecuzioneLavori.BackColor = System.Drawing.Color.Transparent
        Me.cmdAssegnaProsecuzioneLavori.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAssegnaProsecuzioneLavori.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAssegnaProsecuzioneLavori.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAssegnaProsecuzioneLavori.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAssegnaProsecuzioneLavori.FlatAppearance.BorderSize = 0
        Me.cmdAssegnaProsecuzioneLavori.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAssegnaProsecuzioneLavori.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAssegnaProsecuzioneLavori.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAssegnaProsecuzioneLavori.Image = My.Resources.Resources.Data16
        Me.cmdAssegnaProsecuzioneLavori.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssegnaProsecuzioneLavori.Location = New System.Drawing.Point(354, 248)
        Me.cmdAssegnaProsecuzioneLavori.Name = "cmdAssegnaProsecuzioneLavori"
        Me.cmdAssegnaProsecuzioneLavori.Nascondi = False
        Me.cmdAssegnaProsecuzioneLavori.Size = New System.Drawing.Size(166, 27)
        Me.cmdAssegnaProsecuzioneLavori.TabIndex = 409
        Me.cmdAssegnaProsecuzioneLavori.Tag = ""
        Me.cmdAssegnaProsecuzioneLavori.Text = "  Assegna inizio detrazione"
        Me.cmdAssegnaProsecuzioneLavori.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssegnaProsecuzioneLavori.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAssegnaProsecuzioneLavori.UseVisualStyleBackColor = False
        '
        'cmdAssegnaTipoIntervento
        '
        Me.cmdAssegnaTipoIntervento.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAssegnaTipoIntervento.BackColor = System.Drawing.Color.Transparent
        Me.cmdAssegnaTipoIntervento.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAssegnaTipoIntervento.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAssegnaTipoIntervento.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAssegnaTipoIntervento.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAssegnaTipoIntervento.FlatAppearance.BorderSize = 0
        Me.cmdAssegnaTipoIntervento.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAssegnaTipoIntervento.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAssegnaTipoIntervento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAssegnaTipoIntervento.Image = My.Resources.Resources.Catalogo16
        Me.cmdAssegnaTipoIntervento.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssegnaTipoIntervento.Location = New System.Drawing.Point(13, 248)
        Me.cmdAssegnaTipoIntervento.Name = "cmdAssegnaTipoIntervento"
        Me.cmdAssegnaTipoIntervento.Nascondi = False
        Me.cmdAssegnaTipoIntervento.Size = New System.Drawing.Size(154, 27)
        Me.cmdAssegnaTipoIntervento.TabIndex = 408
        Me.cmdAssegnaTipoIntervento.Tag = ""
        Me.cmdAssegnaTipoIntervento.Text = "  Assegna tipo intervento"
        Me.cmdAssegnaTipoIntervento.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssegnaTipoIntervento.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAssegnaTipoIntervento.UseVisualStyleBackColor = False
        '
        'lvwSpese
        '
        Me.lvwSpese.AbilitaGestioneColonne = True
        Me.lvwSpese.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwSpese.AttivaModificaVeloce = False
        Me.lvwSpese.AutoRefreshAltriControlli = False
        Me.lvwSpese.ChiaveSpostamento = False
        Me.lvwSpese.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.colRegistrazioni1, Me.ColumnHeader19, Me.ColumnHeader6, Me.colTipoBanca, Me.colTipoPagamento, Me.ColumnHeader1})
        Me.lvwSpese.FullRowSelect = True
        Me.lvwSpese.GridLines = True
        ListViewGroup11.Header = "ListViewGroup"
        ListViewGroup11.Name = "ListViewGroup1"
        ListViewGroup12.Header = "ListViewGroup"
        ListViewGroup12.Name = "ListViewGroup2"
        Me.lvwSpese.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup11, ListViewGroup12})
        Me.lvwSpese.GruppoSelezionato = Nothing
        Me.lvwSpese.HideSelection = False
        Me.lvwSpese.IndiciColonneFisse = ""
        Me.lvwSpese.IndiciColonneMobili = "1,3"
        Me.lvwSpese.ListaModelliGruppi = CType(resources.GetObject("lvwSpese.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwSpese.Location = New System.Drawing.Point(13, 63)
        Me.lvwSpese.MultiSelect = False
        Me.lvwSpese.Name = "lvwSpese"
        Me.lvwSpese.Nascondi = False
        Me.lvwSpese.NomeDettagliDaMostrare = Nothing
        Me.lvwSpese.NumeroCaratteriIndentazione = 3
        Me.lvwSpese.NumeroColonnaNomeProcedura = 1
        Me.lvwSpese.NumeroColonneFisse = 0
        Me.lvwSpese.OrdinamentoSuColumnClick = True
        Me.lvwSpese.ProteggiDati = False
        Me.lvwSpese.PuòAggiungere = False
        Me.lvwSpese.PuòEliminare = False
        Me.lvwSpese.PuòModificare = False
        Me.lvwSpese.SalvaStatoControllo = True
        Me.lvwSpese.Size = New System.Drawing.Size(881, 179)
        Me.lvwSpese.TabIndex = 397
        Me.lvwSpese.Tag = "Registrazioni"
        Me.lvwSpese.UseCompatibleStateImageBehavior = False
        Me.lvwSpese.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = ""
        Me.ColumnHeader3.Width = 22
        '
        'colRegistrazioni1
        '
        Me.colRegistrazioni1.Tag = "Calc_TipologiaSpesa"
        Me.colRegistrazioni1.Text = "Tipologia intervento"
        Me.colRegistrazioni1.Width = 210
        '
        'ColumnHeader19
        '
        Me.ColumnHeader19.Tag = "Calc_AnnoInizio"
        Me.ColumnHeader19.Text = "Inizio intervento"
        Me.ColumnHeader19.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader19.Width = 90
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Tag = "Descrizione"
        Me.ColumnHeader6.Text = "Descrizione"
        Me.ColumnHeader6.Width = 210
        '
        'colTipoBanca
        '
        Me.colTipoBanca.Tag = "Calc_TipoBanca"
        Me.colTipoBanca.Text = "Conto"
        Me.colTipoBanca.Width = 80
        '
        'colTipoPagamento
        '
        Me.colTipoPagamento.Tag = "Calc_TipoPagamento"
        Me.colTipoPagamento.Text = "Tipo"
        Me.colTipoPagamento.Width = 130
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = "Calc_ImportoPagato"
        Me.ColumnHeader1.Text = "Pagato"
        Me.ColumnHeader1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader1.Width = 110
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = CType(resources.GetObject("MsPanel2.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.cmdTipoPagamento)
        Me.MsPanel2.Controls.Add(Me.Label1)
        Me.MsPanel2.Controls.Add(Me.txtAnnoFiscale)
        Me.MsPanel2.Controls.Add(Me.lblCondominio)
        Me.MsPanel2.Controls.Add(Me.Label9)
        Me.MsPanel2.Controls.Add(Me.cmdCondominio)
        Me.MsPanel2.Controls.Add(Me.txtCodCond)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(7, 3)
        Me.MsPanel2.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(908, 82)
        Me.MsPanel2.TabIndex = 384
        Me.MsPanel2.Titolo = "Impostazioni"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdTipoPagamento
        '
        Me.cmdTipoPagamento.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdTipoPagamento.BackColor = System.Drawing.Color.Transparent
        Me.cmdTipoPagamento.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdTipoPagamento.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdTipoPagamento.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdTipoPagamento.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdTipoPagamento.FlatAppearance.BorderSize = 0
        Me.cmdTipoPagamento.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdTipoPagamento.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdTipoPagamento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdTipoPagamento.Image = My.Resources.Resources.Movimento16
        Me.cmdTipoPagamento.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdTipoPagamento.Location = New System.Drawing.Point(757, 49)
        Me.cmdTipoPagamento.Name = "cmdTipoPagamento"
        Me.cmdTipoPagamento.Nascondi = False
        Me.cmdTipoPagamento.Size = New System.Drawing.Size(127, 27)
        Me.cmdTipoPagamento.TabIndex = 411
        Me.cmdTipoPagamento.Tag = ""
        Me.cmdTipoPagamento.Text = "  Tipo pagamento"
        Me.cmdTipoPagamento.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdTipoPagamento.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdTipoPagamento.UseVisualStyleBackColor = False
        Me.cmdTipoPagamento.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.TabIndex = 442
        Me.Label1.Text = "Anno fiscale"
        '
        'txtAnnoFiscale
        '
        Me.txtAnnoFiscale.AccettaNumeriNegativi = False
        Me.txtAnnoFiscale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtAnnoFiscale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtAnnoFiscale.Location = New System.Drawing.Point(86, 43)
        Me.txtAnnoFiscale.Name = "txtAnnoFiscale"
        Me.txtAnnoFiscale.Nascondi = False
        Me.txtAnnoFiscale.NumeroDecimali = 0
        Me.txtAnnoFiscale.SalvaStatoControllo = False
        Me.txtAnnoFiscale.SelezionaTestoSuFocus = True
        Me.txtAnnoFiscale.SimboloMigliaia = False
        Me.txtAnnoFiscale.Size = New System.Drawing.Size(47, 20)
        Me.txtAnnoFiscale.TabIndex = 0
        Me.txtAnnoFiscale.Tag = "Anno_Fiscale"
        Me.txtAnnoFiscale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.CampoNumerico
        '
        'lblCondominio
        '
        Me.lblCondominio.BackColor = System.Drawing.Color.Transparent
        Me.lblCondominio.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCondominio.Location = New System.Drawing.Point(315, 43)
        Me.lblCondominio.Name = "lblCondominio"
        Me.lblCondominio.Size = New System.Drawing.Size(345, 20)
        Me.lblCondominio.TabIndex = 437
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(139, 46)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(62, 13)
        Me.Label9.TabIndex = 438
        Me.Label9.Text = "Condominio"
        '
        'cmdCondominio
        '
        Me.cmdCondominio.BackColor = System.Drawing.Color.Transparent
        Me.cmdCondominio.BackgroundImageClick = Nothing
        Me.cmdCondominio.BackgroundImageHover = Nothing
        Me.cmdCondominio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCondominio.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCondominio.FlatAppearance.BorderSize = 0
        Me.cmdCondominio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCondominio.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCondominio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCondominio.Image = My.Resources.Resources.Trova1_16
        Me.cmdCondominio.Location = New System.Drawing.Point(203, 41)
        Me.cmdCondominio.Name = "cmdCondominio"
        Me.cmdCondominio.Nascondi = False
        Me.cmdCondominio.Size = New System.Drawing.Size(23, 23)
        Me.cmdCondominio.TabIndex = 435
        Me.cmdCondominio.Tag = ""
        Me.cmdCondominio.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCondominio.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdCondominio.UseVisualStyleBackColor = False
        '
        'txtCodCond
        '
        Me.txtCodCond.AccettaNumeriNegativi = True
        Me.txtCodCond.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtCodCond.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtCodCond.Location = New System.Drawing.Point(232, 43)
        Me.txtCodCond.Name = "txtCodCond"
        Me.txtCodCond.Nascondi = False
        Me.txtCodCond.NumeroDecimali = 0
        Me.txtCodCond.SalvaStatoControllo = False
        Me.txtCodCond.SelezionaTestoSuFocus = True
        Me.txtCodCond.SimboloMigliaia = True
        Me.txtCodCond.Size = New System.Drawing.Size(77, 20)
        Me.txtCodCond.TabIndex = 1
        Me.txtCodCond.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.CampoTesto
        '
        'pnlSfondoRipartizione
        '
        Me.pnlSfondoRipartizione.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSfondoRipartizione.BackColor = System.Drawing.Color.Transparent
        Me.pnlSfondoRipartizione.Controls.Add(Me.pnlElencoRiparto)
        Me.pnlSfondoRipartizione.Location = New System.Drawing.Point(28, 47)
        Me.pnlSfondoRipartizione.Name = "pnlSfondoRipartizione"
        Me.pnlSfondoRipartizione.Size = New System.Drawing.Size(975, 416)
        Me.pnlSfondoRipartizione.TabIndex = 409
        '
        'pnlElencoRiparto
        '
        Me.pnlElencoRiparto.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlElencoRiparto.BackColor = System.Drawing.Color.Transparent
        Me.pnlElencoRiparto.BackgroundImage = CType(resources.GetObject("pnlElencoRiparto.BackgroundImage"), System.Drawing.Image)
        Me.pnlElencoRiparto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlElencoRiparto.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElencoRiparto.Controls.Add(Me.optRaggruppaRipartoPerIntervento)
        Me.pnlElencoRiparto.Controls.Add(Me.lvwRiparto)
        Me.pnlElencoRiparto.Controls.Add(Me.optRaggruppaRipartoPerUI)
        Me.pnlElencoRiparto.Controls.Add(Me.optRaggruppaRipartoPerNominativo)
        Me.pnlElencoRiparto.Controls.Add(Me.cmdStampeRiparto)
        Me.pnlElencoRiparto.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlElencoRiparto.Location = New System.Drawing.Point(7, 12)
        Me.pnlElencoRiparto.Logo = My.Resources.Resources.Anagrafiche32
        Me.pnlElencoRiparto.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlElencoRiparto.MostraLogo = True
        Me.pnlElencoRiparto.Name = "pnlElencoRiparto"
        Me.pnlElencoRiparto.SalvaStatoControllo = False
        Me.pnlElencoRiparto.Size = New System.Drawing.Size(955, 395)
        Me.pnlElencoRiparto.TabIndex = 389
        Me.pnlElencoRiparto.Titolo = "????????????????"
        Me.pnlElencoRiparto.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElencoRiparto.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'optRaggruppaRipartoPerIntervento
        '
        Me.optRaggruppaRipartoPerIntervento.AutoSize = True
        Me.optRaggruppaRipartoPerIntervento.Checked = True
        Me.optRaggruppaRipartoPerIntervento.Location = New System.Drawing.Point(12, 41)
        Me.optRaggruppaRipartoPerIntervento.Name = "optRaggruppaRipartoPerIntervento"
        Me.optRaggruppaRipartoPerIntervento.Nascondi = False
        Me.optRaggruppaRipartoPerIntervento.SalvaStatoControllo = False
        Me.optRaggruppaRipartoPerIntervento.Size = New System.Drawing.Size(146, 17)
        Me.optRaggruppaRipartoPerIntervento.TabIndex = 447
        Me.optRaggruppaRipartoPerIntervento.TabStop = True
        Me.optRaggruppaRipartoPerIntervento.Text = "Raggruppa per intervento"
        Me.optRaggruppaRipartoPerIntervento.UseVisualStyleBackColor = True
        '
        'lvwRiparto
        '
        Me.lvwRiparto.AbilitaGestioneColonne = True
        Me.lvwRiparto.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwRiparto.AttivaModificaVeloce = False
        Me.lvwRiparto.AutoRefreshAltriControlli = False
        Me.lvwRiparto.ChiaveSpostamento = False
        Me.lvwRiparto.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2, Me.collRiferimentoRiparto, Me.ColumnHeader5, Me.ColumnHeader9, Me.ColumnHeader8})
        Me.lvwRiparto.FullRowSelect = True
        Me.lvwRiparto.GridLines = True
        ListViewGroup13.Header = "ListViewGroup"
        ListViewGroup13.Name = "ListViewGroup1"
        ListViewGroup14.Header = "ListViewGroup"
        ListViewGroup14.Name = "ListViewGroup2"
        Me.lvwRiparto.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup13, ListViewGroup14})
        Me.lvwRiparto.GruppoSelezionato = Nothing
        Me.lvwRiparto.HideSelection = False
        Me.lvwRiparto.IndiciColonneFisse = ""
        Me.lvwRiparto.IndiciColonneMobili = "1"
        Me.lvwRiparto.ListaModelliGruppi = CType(resources.GetObject("lvwRiparto.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwRiparto.Location = New System.Drawing.Point(12, 65)
        Me.lvwRiparto.MultiSelect = False
        Me.lvwRiparto.Name = "lvwRiparto"
        Me.lvwRiparto.Nascondi = False
        Me.lvwRiparto.NomeDettagliDaMostrare = Nothing
        Me.lvwRiparto.NumeroCaratteriIndentazione = 3
        Me.lvwRiparto.NumeroColonnaNomeProcedura = 1
        Me.lvwRiparto.NumeroColonneFisse = 0
        Me.lvwRiparto.OrdinamentoSuColumnClick = True
        Me.lvwRiparto.ProteggiDati = False
        Me.lvwRiparto.PuòAggiungere = False
        Me.lvwRiparto.PuòEliminare = False
        Me.lvwRiparto.PuòModificare = False
        Me.lvwRiparto.SalvaStatoControllo = True
        Me.lvwRiparto.Size = New System.Drawing.Size(925, 291)
        Me.lvwRiparto.TabIndex = 397
        Me.lvwRiparto.Tag = "Riparto"
        Me.lvwRiparto.UseCompatibleStateImageBehavior = False
        Me.lvwRiparto.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = ""
        Me.ColumnHeader2.Width = 22
        '
        'collRiferimentoRiparto
        '
        Me.collRiferimentoRiparto.Tag = "Calc_RiferimentoRiparto"
        Me.collRiferimentoRiparto.Text = "Descrizione"
        Me.collRiferimentoRiparto.Width = 595
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Tag = "Calc_Ruolo"
        Me.ColumnHeader5.Text = "Ruolo"
        Me.ColumnHeader5.Width = 97
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Tag = "Calc_Spesa"
        Me.ColumnHeader9.Text = "Quota riparto"
        Me.ColumnHeader9.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader9.Width = 78
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Tag = "Calc_Versato"
        Me.ColumnHeader8.Text = "Versato"
        Me.ColumnHeader8.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader8.Width = 78
        '
        'optRaggruppaRipartoPerUI
        '
        Me.optRaggruppaRipartoPerUI.AutoSize = True
        Me.optRaggruppaRipartoPerUI.Location = New System.Drawing.Point(320, 41)
        Me.optRaggruppaRipartoPerUI.Name = "optRaggruppaRipartoPerUI"
        Me.optRaggruppaRipartoPerUI.Nascondi = False
        Me.optRaggruppaRipartoPerUI.SalvaStatoControllo = False
        Me.optRaggruppaRipartoPerUI.Size = New System.Drawing.Size(122, 17)
        Me.optRaggruppaRipartoPerUI.TabIndex = 446
        Me.optRaggruppaRipartoPerUI.Text = "Raggruppa per unità"
        Me.optRaggruppaRipartoPerUI.UseVisualStyleBackColor = True
        '
        'optRaggruppaRipartoPerNominativo
        '
        Me.optRaggruppaRipartoPerNominativo.AutoSize = True
        Me.optRaggruppaRipartoPerNominativo.Location = New System.Drawing.Point(164, 41)
        Me.optRaggruppaRipartoPerNominativo.Name = "optRaggruppaRipartoPerNominativo"
        Me.optRaggruppaRipartoPerNominativo.Nascondi = False
        Me.optRaggruppaRipartoPerNominativo.SalvaStatoControllo = False
        Me.optRaggruppaRipartoPerNominativo.Size = New System.Drawing.Size(150, 17)
        Me.optRaggruppaRipartoPerNominativo.TabIndex = 445
        Me.optRaggruppaRipartoPerNominativo.Text = "Raggruppa per nominativo"
        Me.optRaggruppaRipartoPerNominativo.UseVisualStyleBackColor = True
        '
        'cmdStampeRiparto
        '
        Me.cmdStampeRiparto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStampeRiparto.BackColor = System.Drawing.Color.Transparent
        Me.cmdStampeRiparto.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdStampeRiparto.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdStampeRiparto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdStampeRiparto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdStampeRiparto.FlatAppearance.BorderSize = 0
        Me.cmdStampeRiparto.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdStampeRiparto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdStampeRiparto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdStampeRiparto.Image = My.Resources.Resources.printer16
        Me.cmdStampeRiparto.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStampeRiparto.Location = New System.Drawing.Point(831, 361)
        Me.cmdStampeRiparto.Name = "cmdStampeRiparto"
        Me.cmdStampeRiparto.Nascondi = False
        Me.cmdStampeRiparto.Size = New System.Drawing.Size(106, 27)
        Me.cmdStampeRiparto.TabIndex = 444
        Me.cmdStampeRiparto.Tag = ""
        Me.cmdStampeRiparto.Text = "  Stampe"
        Me.cmdStampeRiparto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStampeRiparto.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdStampeRiparto.UseVisualStyleBackColor = False
        '
        'tbrMain
        '
        Me.tbrMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmdImpostazioni, Me.cmdRipartizione, Me.cmdRecord1})
        Me.tbrMain.Location = New System.Drawing.Point(0, 0)
        Me.tbrMain.Name = "tbrMain"
        Me.tbrMain.Size = New System.Drawing.Size(1005, 25)
        Me.tbrMain.TabIndex = 390
        Me.tbrMain.Text = "ToolStrip1"
        '
        'cmdImpostazioni
        '
        Me.cmdImpostazioni.Image = My.Resources.Resources.CertificazioneSpeseStraordinarie16
        Me.cmdImpostazioni.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdImpostazioni.Name = "cmdImpostazioni"
        Me.cmdImpostazioni.Size = New System.Drawing.Size(95, 22)
        Me.cmdImpostazioni.Text = "Impostazioni"
        '
        'cmdRipartizione
        '
        Me.cmdRipartizione.Enabled = False
        Me.cmdRipartizione.Image = My.Resources.Resources.Anagrafiche16
        Me.cmdRipartizione.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdRipartizione.Name = "cmdRipartizione"
        Me.cmdRipartizione.Size = New System.Drawing.Size(150, 22)
        Me.cmdRipartizione.Text = "Ripartizione da bilancio"
        '
        'cmdRecord1
        '
        Me.cmdRecord1.Enabled = False
        Me.cmdRecord1.Image = My.Resources.Resources.CertificazioneSpeseStraordinarie16
        Me.cmdRecord1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdRecord1.Name = "cmdRecord1"
        Me.cmdRecord1.Size = New System.Drawing.Size(131, 22)
        Me.cmdRecord1.Text = "Comunicazioni AdE"
        '
        'pnlSfondo
        '
        Me.pnlSfondo.BackColor = System.Drawing.Color.Transparent
        Me.pnlSfondo.Location = New System.Drawing.Point(12, 201)
        Me.pnlSfondo.Name = "pnlSfondo"
        Me.pnlSfondo.Size = New System.Drawing.Size(848, 464)
        Me.pnlSfondo.TabIndex = 395
        Me.pnlSfondo.Visible = False
        '
        'mnuSeparatore1
        '
        Me.mnuSeparatore1.Name = "mnuSeparatore1"
        Me.mnuSeparatore1.Size = New System.Drawing.Size(253, 6)
        '
        'mnuVersatoAnagrafica
        '
        Me.mnuVersatoAnagrafica.Name = "mnuVersatoAnagrafica"
        Me.mnuVersatoAnagrafica.Size = New System.Drawing.Size(256, 22)
        Me.mnuVersatoAnagrafica.Text = "Modifica ""versato"" per"
        '
        'frmCertificazioneSpeseStraordinarie
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1005, 534)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.pnlSfondo)
        Me.Controls.Add(Me.MsTopPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmCertificazioneSpeseStraordinarie"
        Me.Text = "CERTIFICAZIONE SPESE STRAORDINARIE"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.MsBottomPanel.PerformLayout()
        Me.pnlSfondoRecord1.ResumeLayout(False)
        Me.pnlRecord1.ResumeLayout(False)
        Me.pnlRecord1.PerformLayout()
        Me.mnuLvwRecord1.ResumeLayout(False)
        Me.pnlSfondoImpostazioni.ResumeLayout(False)
        Me.pnlElencoRegistrazioni.ResumeLayout(False)
        Me.pnlElencoRegistrazioni.PerformLayout()
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.pnlSfondoRipartizione.ResumeLayout(False)
        Me.pnlElencoRiparto.ResumeLayout(False)
        Me.pnlElencoRiparto.PerformLayout()
        Me.tbrMain.ResumeLayout(False)
        Me.tbrMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
