<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIncassoRateBarcode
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmIncassoRateBarcode))
        Dim ListViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel1 = New MSControls.MSBottomPanel()
        Me.pnlElenco = New MSControls.MsPanel()
        Me.lvwElenco = New MSControls.MSListView()
        Me.ColumnHeader0 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.pnlOpzioniBollettino = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtCausale = New MSControls.MSTextBox()
        Me.dtpDataIncasso = New MSControls.MSDateTimePicker()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkDataIncasso = New MSControls.MsCheckBox()
        Me.optAScalare = New MSControls.MsRadioButton()
        Me.optInProporzione = New MSControls.MsRadioButton()
        Me.chkChiediImporto = New MSControls.MsCheckBox()
        Me.pnlCodice = New System.Windows.Forms.Panel()
        Me.txtBarcode = New MSControls.MSTextBox()
        Me.lblDescrizione = New System.Windows.Forms.Label()
        Me.picValido = New System.Windows.Forms.PictureBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmdCreaIncasso = New MSControls.MSButton()
        Me.chkCreaAutomaticamente = New MSControls.MsCheckBox()
        Me.cmdAnnullaTipoIncasso = New MSControls.MSButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbTipoIncasso = New MSControls.MSComboBox(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbTipoBolletino = New MSControls.MSComboBox(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdChiudi = New MSControls.MSButton()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.MsBottomPanel1.SuspendLayout()
        Me.pnlElenco.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.pnlOpzioniBollettino.SuspendLayout()
        Me.pnlCodice.SuspendLayout()
        CType(Me.picValido, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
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
        Me.MsTopPanel.Logo = Global.TalleRio.My.Resources.Resources.Barcode48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(632, 63)
        Me.MsTopPanel.SottoTitolo = "????????????????????"
        Me.MsTopPanel.TabIndex = 48
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "??????????"
        '
        'MsBottomPanel1
        '
        Me.MsBottomPanel1.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel1.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel1.Controls.Add(Me.pnlElenco)
        Me.MsBottomPanel1.Controls.Add(Me.MsPanel2)
        Me.MsBottomPanel1.Controls.Add(Me.Panel1)
        Me.MsBottomPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel1.GradientIntensity = 5.0!
        Me.MsBottomPanel1.GradientPercentPosition = 80.0!
        Me.MsBottomPanel1.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel1.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel1.Name = "MsBottomPanel1"
        Me.MsBottomPanel1.SalvaStatoControllo = False
        Me.MsBottomPanel1.Size = New System.Drawing.Size(632, 549)
        Me.MsBottomPanel1.TabIndex = 49
        '
        'pnlElenco
        '
        Me.pnlElenco.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlElenco.BackColor = System.Drawing.Color.Transparent
        Me.pnlElenco.BackgroundImage = CType(resources.GetObject("pnlElenco.BackgroundImage"), System.Drawing.Image)
        Me.pnlElenco.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlElenco.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElenco.Controls.Add(Me.lvwElenco)
        Me.pnlElenco.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlElenco.Location = New System.Drawing.Point(8, 213)
        Me.pnlElenco.Logo = Global.TalleRio.My.Resources.Resources.Movimento32
        Me.pnlElenco.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlElenco.MostraLogo = True
        Me.pnlElenco.Name = "pnlElenco"
        Me.pnlElenco.SalvaStatoControllo = False
        Me.pnlElenco.Size = New System.Drawing.Size(617, 294)
        Me.pnlElenco.TabIndex = 49
        Me.pnlElenco.Titolo = "????????????"
        Me.pnlElenco.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElenco.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'lvwElenco
        '
        Me.lvwElenco.AbilitaGestioneColonne = True
        Me.lvwElenco.AllowColumnReorder = True
        Me.lvwElenco.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvwElenco.AttivaModificaVeloce = False
        Me.lvwElenco.AutoRefreshAltriControlli = False
        Me.lvwElenco.ChiaveSpostamento = False
        Me.lvwElenco.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader0, Me.ColumnHeader5, Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lvwElenco.FullRowSelect = True
        Me.lvwElenco.GridLines = True
        ListViewGroup1.Header = "ListViewGroup"
        ListViewGroup1.Name = "ListViewGroup1"
        ListViewGroup2.Header = "ListViewGroup"
        ListViewGroup2.Name = "ListViewGroup2"
        Me.lvwElenco.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup1, ListViewGroup2})
        Me.lvwElenco.GruppoSelezionato = Nothing
        Me.lvwElenco.HideSelection = False
        Me.lvwElenco.IndiciColonneFisse = "0,2"
        Me.lvwElenco.IndiciColonneMobili = ""
        Me.lvwElenco.ListaModelliGruppi = CType(resources.GetObject("lvwElenco.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwElenco.Location = New System.Drawing.Point(17, 45)
        Me.lvwElenco.MultiSelect = False
        Me.lvwElenco.Name = "lvwElenco"
        Me.lvwElenco.Nascondi = False
        Me.lvwElenco.NomeDettagliDaMostrare = Nothing
        Me.lvwElenco.NumeroCaratteriIndentazione = 3
        Me.lvwElenco.NumeroColonnaNomeProcedura = 1
        Me.lvwElenco.NumeroColonneFisse = 1
        Me.lvwElenco.OrdinamentoSuColumnClick = False
        Me.lvwElenco.ProteggiDati = False
        Me.lvwElenco.PuòAggiungere = False
        Me.lvwElenco.PuòEliminare = False
        Me.lvwElenco.PuòModificare = False
        Me.lvwElenco.SalvaStatoControllo = True
        Me.lvwElenco.Size = New System.Drawing.Size(583, 238)
        Me.lvwElenco.TabIndex = 0
        Me.lvwElenco.Tag = "Dettagli"
        Me.lvwElenco.UseCompatibleStateImageBehavior = False
        Me.lvwElenco.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader0
        '
        Me.ColumnHeader0.Text = ""
        Me.ColumnHeader0.Width = 20
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Tag = "Calc_RiferimentoUI"
        Me.ColumnHeader5.Text = "Descrizione"
        Me.ColumnHeader5.Width = 367
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = "Calc_Importo"
        Me.ColumnHeader1.Text = "Importo"
        Me.ColumnHeader1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader1.Width = 80
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Tag = "Calc_GiàPagato"
        Me.ColumnHeader2.Text = "Pagato"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader2.Width = 78
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = CType(resources.GetObject("MsPanel2.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.pnlOpzioniBollettino)
        Me.MsPanel2.Controls.Add(Me.pnlCodice)
        Me.MsPanel2.Controls.Add(Me.Label2)
        Me.MsPanel2.Controls.Add(Me.cmbTipoBolletino)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(8, 6)
        Me.MsPanel2.Logo = Global.TalleRio.My.Resources.Resources.Barcode32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(617, 201)
        Me.MsPanel2.TabIndex = 48
        Me.MsPanel2.Titolo = "Inserire il codice del bollettino"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'pnlOpzioniBollettino
        '
        Me.pnlOpzioniBollettino.Controls.Add(Me.Label4)
        Me.pnlOpzioniBollettino.Controls.Add(Me.txtCausale)
        Me.pnlOpzioniBollettino.Controls.Add(Me.dtpDataIncasso)
        Me.pnlOpzioniBollettino.Controls.Add(Me.Label3)
        Me.pnlOpzioniBollettino.Controls.Add(Me.chkDataIncasso)
        Me.pnlOpzioniBollettino.Controls.Add(Me.optAScalare)
        Me.pnlOpzioniBollettino.Controls.Add(Me.optInProporzione)
        Me.pnlOpzioniBollettino.Controls.Add(Me.chkChiediImporto)
        Me.pnlOpzioniBollettino.Location = New System.Drawing.Point(289, 40)
        Me.pnlOpzioniBollettino.Name = "pnlOpzioniBollettino"
        Me.pnlOpzioniBollettino.Size = New System.Drawing.Size(319, 89)
        Me.pnlOpzioniBollettino.TabIndex = 410
        Me.pnlOpzioniBollettino.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(6, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 416
        Me.Label4.Text = "Causale"
        '
        'txtCausale
        '
        Me.txtCausale.AccettaNumeriNegativi = False
        Me.txtCausale.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtCausale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtCausale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtCausale.Location = New System.Drawing.Point(59, 50)
        Me.txtCausale.Multiline = True
        Me.txtCausale.Name = "txtCausale"
        Me.txtCausale.Nascondi = False
        Me.txtCausale.NumeroDecimali = 0
        Me.txtCausale.SalvaStatoControllo = False
        Me.txtCausale.SelezionaTestoSuFocus = True
        Me.txtCausale.SimboloMigliaia = False
        Me.txtCausale.Size = New System.Drawing.Size(250, 36)
        Me.txtCausale.TabIndex = 5
        Me.txtCausale.Tag = ""
        Me.txtCausale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.eTxt_Stringa_Compatta
        '
        'dtpDataIncasso
        '
        Me.dtpDataIncasso.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpDataIncasso.BackColor = System.Drawing.Color.Transparent
        Me.dtpDataIncasso.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDataIncasso.Formato = "dd/MM/yyyy"
        Me.dtpDataIncasso.Location = New System.Drawing.Point(201, 24)
        Me.dtpDataIncasso.Mask = "00/00/0000"
        Me.dtpDataIncasso.Name = "dtpDataIncasso"
        Me.dtpDataIncasso.Nascondi = False
        Me.dtpDataIncasso.PromptChar = "_"
        Me.dtpDataIncasso.SalvaStatoControllo = False
        Me.dtpDataIncasso.SelezionaTestoSuFocus = True
        Me.dtpDataIncasso.Size = New System.Drawing.Size(109, 20)
        Me.dtpDataIncasso.TabIndex = 4
        Me.dtpDataIncasso.Tag = ""
        Me.dtpDataIncasso.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.eDT_Data
        Me.dtpDataIncasso.Value = ""
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(6, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 413
        Me.Label3.Text = "Modalità"
        '
        'chkDataIncasso
        '
        Me.chkDataIncasso.AutoSize = True
        Me.chkDataIncasso.Checked = True
        Me.chkDataIncasso.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDataIncasso.Location = New System.Drawing.Point(107, 27)
        Me.chkDataIncasso.Name = "chkDataIncasso"
        Me.chkDataIncasso.Nascondi = False
        Me.chkDataIncasso.SalvaStatoControllo = True
        Me.chkDataIncasso.Size = New System.Drawing.Size(88, 17)
        Me.chkDataIncasso.TabIndex = 3
        Me.chkDataIncasso.Tag = ""
        Me.chkDataIncasso.Text = "Data incasso"
        Me.chkDataIncasso.UseVisualStyleBackColor = True
        '
        'optAScalare
        '
        Me.optAScalare.AutoSize = True
        Me.optAScalare.Location = New System.Drawing.Point(59, 4)
        Me.optAScalare.Name = "optAScalare"
        Me.optAScalare.Nascondi = False
        Me.optAScalare.SalvaStatoControllo = True
        Me.optAScalare.Size = New System.Drawing.Size(113, 17)
        Me.optAScalare.TabIndex = 0
        Me.optAScalare.Tag = ""
        Me.optAScalare.Text = "A scalare sui debiti"
        Me.optAScalare.UseVisualStyleBackColor = True
        '
        'optInProporzione
        '
        Me.optInProporzione.AutoSize = True
        Me.optInProporzione.Checked = True
        Me.optInProporzione.Location = New System.Drawing.Point(178, 4)
        Me.optInProporzione.Name = "optInProporzione"
        Me.optInProporzione.Nascondi = False
        Me.optInProporzione.SalvaStatoControllo = True
        Me.optInProporzione.Size = New System.Drawing.Size(135, 17)
        Me.optInProporzione.TabIndex = 1
        Me.optInProporzione.TabStop = True
        Me.optInProporzione.Tag = ""
        Me.optInProporzione.Text = "In proporzione al debito"
        Me.optInProporzione.UseVisualStyleBackColor = True
        '
        'chkChiediImporto
        '
        Me.chkChiediImporto.AutoSize = True
        Me.chkChiediImporto.Checked = True
        Me.chkChiediImporto.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkChiediImporto.Location = New System.Drawing.Point(9, 27)
        Me.chkChiediImporto.Name = "chkChiediImporto"
        Me.chkChiediImporto.Nascondi = False
        Me.chkChiediImporto.SalvaStatoControllo = True
        Me.chkChiediImporto.Size = New System.Drawing.Size(92, 17)
        Me.chkChiediImporto.TabIndex = 2
        Me.chkChiediImporto.Tag = ""
        Me.chkChiediImporto.Text = "Chiedi importo"
        Me.chkChiediImporto.UseVisualStyleBackColor = True
        '
        'pnlCodice
        '
        Me.pnlCodice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlCodice.Controls.Add(Me.txtBarcode)
        Me.pnlCodice.Controls.Add(Me.lblDescrizione)
        Me.pnlCodice.Controls.Add(Me.picValido)
        Me.pnlCodice.Controls.Add(Me.Label10)
        Me.pnlCodice.Controls.Add(Me.cmdCreaIncasso)
        Me.pnlCodice.Controls.Add(Me.chkCreaAutomaticamente)
        Me.pnlCodice.Controls.Add(Me.cmdAnnullaTipoIncasso)
        Me.pnlCodice.Controls.Add(Me.Label1)
        Me.pnlCodice.Controls.Add(Me.cmbTipoIncasso)
        Me.pnlCodice.Enabled = False
        Me.pnlCodice.Location = New System.Drawing.Point(10, 135)
        Me.pnlCodice.Name = "pnlCodice"
        Me.pnlCodice.Size = New System.Drawing.Size(597, 57)
        Me.pnlCodice.TabIndex = 407
        '
        'txtBarcode
        '
        Me.txtBarcode.AccettaNumeriNegativi = False
        Me.txtBarcode.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtBarcode.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtBarcode.Location = New System.Drawing.Point(91, 5)
        Me.txtBarcode.Name = "txtBarcode"
        Me.txtBarcode.Nascondi = False
        Me.txtBarcode.NumeroDecimali = 0
        Me.txtBarcode.SalvaStatoControllo = False
        Me.txtBarcode.SelezionaTestoSuFocus = True
        Me.txtBarcode.SimboloMigliaia = False
        Me.txtBarcode.Size = New System.Drawing.Size(133, 20)
        Me.txtBarcode.TabIndex = 1
        Me.txtBarcode.Tag = "Barcode"
        Me.txtBarcode.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.eTxt_Stringa_Compatta
        '
        'lblDescrizione
        '
        Me.lblDescrizione.Location = New System.Drawing.Point(254, 8)
        Me.lblDescrizione.Name = "lblDescrizione"
        Me.lblDescrizione.Size = New System.Drawing.Size(309, 17)
        Me.lblDescrizione.TabIndex = 399
        Me.lblDescrizione.Text = "lblDescrizione"
        '
        'picValido
        '
        Me.picValido.Image = Global.TalleRio.My.Resources.Resources.Valido16
        Me.picValido.Location = New System.Drawing.Point(230, 6)
        Me.picValido.Name = "picValido"
        Me.picValido.Size = New System.Drawing.Size(18, 16)
        Me.picValido.TabIndex = 377
        Me.picValido.TabStop = False
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Location = New System.Drawing.Point(6, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(79, 13)
        Me.Label10.TabIndex = 58
        Me.Label10.Text = "Codice emesso"
        '
        'cmdCreaIncasso
        '
        Me.cmdCreaIncasso.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCreaIncasso.BackColor = System.Drawing.Color.Transparent
        Me.cmdCreaIncasso.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdCreaIncasso.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdCreaIncasso.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCreaIncasso.Enabled = False
        Me.cmdCreaIncasso.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCreaIncasso.FlatAppearance.BorderSize = 0
        Me.cmdCreaIncasso.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCreaIncasso.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCreaIncasso.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCreaIncasso.Image = Global.TalleRio.My.Resources.Resources.Movimento16
        Me.cmdCreaIncasso.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCreaIncasso.Location = New System.Drawing.Point(484, 31)
        Me.cmdCreaIncasso.Name = "cmdCreaIncasso"
        Me.cmdCreaIncasso.Nascondi = False
        Me.cmdCreaIncasso.Size = New System.Drawing.Size(103, 23)
        Me.cmdCreaIncasso.TabIndex = 5
        Me.cmdCreaIncasso.Tag = ""
        Me.cmdCreaIncasso.Text = "     Crea incasso"
        Me.cmdCreaIncasso.UseVisualStyleBackColor = False
        '
        'chkCreaAutomaticamente
        '
        Me.chkCreaAutomaticamente.AutoSize = True
        Me.chkCreaAutomaticamente.Checked = True
        Me.chkCreaAutomaticamente.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreaAutomaticamente.Location = New System.Drawing.Point(9, 34)
        Me.chkCreaAutomaticamente.Name = "chkCreaAutomaticamente"
        Me.chkCreaAutomaticamente.Nascondi = False
        Me.chkCreaAutomaticamente.SalvaStatoControllo = True
        Me.chkCreaAutomaticamente.Size = New System.Drawing.Size(132, 17)
        Me.chkCreaAutomaticamente.TabIndex = 2
        Me.chkCreaAutomaticamente.Tag = ""
        Me.chkCreaAutomaticamente.Text = "Crea automaticamente"
        Me.chkCreaAutomaticamente.UseVisualStyleBackColor = True
        '
        'cmdAnnullaTipoIncasso
        '
        Me.cmdAnnullaTipoIncasso.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaTipoIncasso.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaTipoIncasso.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaTipoIncasso.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAnnullaTipoIncasso.Enabled = False
        Me.cmdAnnullaTipoIncasso.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaTipoIncasso.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaTipoIncasso.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaTipoIncasso.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaTipoIncasso.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaTipoIncasso.Image = Global.TalleRio.My.Resources.Resources.Reset16
        Me.cmdAnnullaTipoIncasso.Location = New System.Drawing.Point(369, 31)
        Me.cmdAnnullaTipoIncasso.Name = "cmdAnnullaTipoIncasso"
        Me.cmdAnnullaTipoIncasso.Nascondi = False
        Me.cmdAnnullaTipoIncasso.Size = New System.Drawing.Size(23, 23)
        Me.cmdAnnullaTipoIncasso.TabIndex = 4
        Me.cmdAnnullaTipoIncasso.Tag = ""
        Me.cmdAnnullaTipoIncasso.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(166, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 403
        Me.Label1.Text = "Crea come"
        '
        'cmbTipoIncasso
        '
        Me.cmbTipoIncasso.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbTipoIncasso.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoIncasso.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbTipoIncasso.FormattingEnabled = True
        Me.cmbTipoIncasso.Location = New System.Drawing.Point(230, 32)
        Me.cmbTipoIncasso.Name = "cmbTipoIncasso"
        Me.cmbTipoIncasso.Nascondi = False
        Me.cmbTipoIncasso.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbTipoIncasso.SalvaStatoControllo = True
        Me.cmbTipoIncasso.Size = New System.Drawing.Size(133, 21)
        Me.cmbTipoIncasso.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(14, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 406
        Me.Label2.Text = "Tipo bollettino"
        '
        'cmbTipoBolletino
        '
        Me.cmbTipoBolletino.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbTipoBolletino.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoBolletino.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbTipoBolletino.FormattingEnabled = True
        Me.cmbTipoBolletino.Location = New System.Drawing.Point(101, 43)
        Me.cmbTipoBolletino.Name = "cmbTipoBolletino"
        Me.cmbTipoBolletino.Nascondi = False
        Me.cmbTipoBolletino.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbTipoBolletino.SalvaStatoControllo = True
        Me.cmbTipoBolletino.Size = New System.Drawing.Size(171, 21)
        Me.cmbTipoBolletino.TabIndex = 0
        Me.cmbTipoBolletino.Tag = "Id_Origine"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.cmdChiudi)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 513)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(632, 36)
        Me.Panel1.TabIndex = 1
        '
        'cmdChiudi
        '
        Me.cmdChiudi.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdChiudi.BackColor = System.Drawing.Color.Transparent
        Me.cmdChiudi.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdChiudi.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdChiudi.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdChiudi.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdChiudi.FlatAppearance.BorderSize = 0
        Me.cmdChiudi.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdChiudi.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdChiudi.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdChiudi.Image = Global.TalleRio.My.Resources.Resources.Annulla16
        Me.cmdChiudi.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdChiudi.Location = New System.Drawing.Point(541, 4)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.Nascondi = False
        Me.cmdChiudi.Size = New System.Drawing.Size(79, 27)
        Me.cmdChiudi.TabIndex = 0
        Me.cmdChiudi.Tag = ""
        Me.cmdChiudi.Text = " Chiudi"
        Me.cmdChiudi.UseVisualStyleBackColor = False
        Me.cmdChiudi.Visible = False
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label9.Location = New System.Drawing.Point(214, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(293, 20)
        Me.Label9.TabIndex = 570
        Me.Label9.Text = "il pulsante chiudi sembra non fare nulla, lo nascondo..."
        Me.Label9.Visible = False
        '
        'frmIncassoRateBarcode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 612)
        Me.Controls.Add(Me.MsBottomPanel1)
        Me.Controls.Add(Me.MsTopPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmIncassoRateBarcode"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmIncassoRateBarcode"
        Me.MsBottomPanel1.ResumeLayout(False)
        Me.pnlElenco.ResumeLayout(False)
        Me.pnlElenco.PerformLayout()
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.pnlOpzioniBollettino.ResumeLayout(False)
        Me.pnlOpzioniBollettino.PerformLayout()
        Me.pnlCodice.ResumeLayout(False)
        Me.pnlCodice.PerformLayout()
        CType(Me.picValido, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel1 As MSControls.MSBottomPanel
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents txtBarcode As MSControls.MSTextBox
    Friend WithEvents Label10 As Windows.Forms.Label
    Friend WithEvents Panel1 As Windows.Forms.Panel
    Friend WithEvents cmdChiudi As MSControls.MSButton
    Friend WithEvents pnlElenco As MSControls.MsPanel
    Friend WithEvents lvwElenco As MSControls.MSListView
    Friend WithEvents ColumnHeader0 As Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As Windows.Forms.ColumnHeader
    Friend WithEvents cmdCreaIncasso As MSControls.MSButton
    Friend WithEvents ColumnHeader1 As Windows.Forms.ColumnHeader
    Friend WithEvents lblDescrizione As Windows.Forms.Label
    Friend WithEvents picValido As Windows.Forms.PictureBox
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents cmbTipoIncasso As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaTipoIncasso As MSControls.MSButton
    Friend WithEvents chkCreaAutomaticamente As MSControls.MsCheckBox
    Friend WithEvents pnlCodice As Windows.Forms.Panel
    Friend WithEvents Label2 As Windows.Forms.Label
    Friend WithEvents cmbTipoBolletino As MSControls.MSComboBox
    Friend WithEvents ColumnHeader2 As Windows.Forms.ColumnHeader
    Friend WithEvents chkChiediImporto As MSControls.MsCheckBox
    Friend WithEvents chkDataIncasso As MSControls.MsCheckBox
    Friend WithEvents pnlOpzioniBollettino As Windows.Forms.Panel
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents optAScalare As MSControls.MsRadioButton
    Friend WithEvents optInProporzione As MSControls.MsRadioButton
    Friend WithEvents dtpDataIncasso As MSControls.MSDateTimePicker
    Friend WithEvents txtCausale As MSControls.MSTextBox
    Friend WithEvents Label4 As Windows.Forms.Label
    Friend WithEvents Label9 As Windows.Forms.Label
End Class
