<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUnitàImmobiliari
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUnitàImmobiliari))
        Dim ListViewGroup3 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup4 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Me.MsLeftPanel1 = New MSControls.MSLeftPanel()
        Me.MsPanel4 = New MSControls.MsPanel()
        Me.cmdAssociaPertinenze = New MSControls.MSButton()
        Me.cmdDuplica = New MSControls.MSButton()
        Me.cmdOrdina = New MSControls.MSButton()
        Me.MsPanel6 = New MSControls.MsPanel()
        Me.cmdStampa2 = New MSControls.MSButton()
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.cmdNuovaUnità = New MSControls.MSButton()
        Me.cmdEliminaUI = New MSControls.MSButton()
        Me.MsPanel1 = New MSControls.MsPanel()
        Me.chkStoricoNominativi = New MSControls.MsCheckBox()
        Me.chkUnitàAttive = New MSControls.MsCheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdAnnullaNominativo = New MSControls.MSButton()
        Me.lnkNominativo = New MSControls.MSLinkLabel()
        Me.cmdNominativo = New MSControls.MSButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbScale = New MSControls.MSComboBox(Me.components)
        Me.cmdAnnullaScala = New MSControls.MSButton()
        Me.cmdCondominio = New MSControls.MSButton()
        Me.txtCodCond = New MSControls.MSTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdAnnullaCodCond = New MSControls.MSButton()
        Me.MsTopPanel1 = New MSControls.MSTopPanel()
        Me.MsBottomPanel1 = New MSControls.MSBottomPanel()
        Me.pnlElenco = New MSControls.MsPanel()
        Me.chkMostraColonneNominativi = New MSControls.MsCheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.optGruppoPerUnitàPertinenze = New MSControls.MsRadioButton()
        Me.optGruppoScala = New MSControls.MsRadioButton()
        Me.lvwElenco = New MSControls.MSListView()
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colNome = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.mnuLvw = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPonteQuoteUI = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllegati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSchedeLavoro = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPertinenze = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModificaAbitativa = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModificaTipoUI = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAzzeraPercentualiBilancio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnnullaIncludiInComunicazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCambiaEdificioScala = New System.Windows.Forms.ToolStripMenuItem()
        Me.MsLeftPanel1.SuspendLayout()
        Me.MsPanel4.SuspendLayout()
        Me.MsPanel6.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.MsPanel1.SuspendLayout()
        Me.MsBottomPanel1.SuspendLayout()
        Me.pnlElenco.SuspendLayout()
        Me.mnuLvw.SuspendLayout()
        Me.SuspendLayout()
        '
        'MsLeftPanel1
        '
        Me.MsLeftPanel1.BackColorGradient1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsLeftPanel1.BackColorGradient2 = System.Drawing.SystemColors.Window
        Me.MsLeftPanel1.Controls.Add(Me.MsPanel4)
        Me.MsLeftPanel1.Controls.Add(Me.MsPanel6)
        Me.MsLeftPanel1.Controls.Add(Me.MsPanel2)
        Me.MsLeftPanel1.Controls.Add(Me.MsPanel1)
        Me.MsLeftPanel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.MsLeftPanel1.GradientIntensity = 80.0!
        Me.MsLeftPanel1.GradientPercentPosition = 5.0!
        Me.MsLeftPanel1.GradientType = System.Drawing.Drawing2D.LinearGradientMode.Horizontal
        Me.MsLeftPanel1.Location = New System.Drawing.Point(0, 0)
        Me.MsLeftPanel1.Name = "MsLeftPanel1"
        Me.MsLeftPanel1.SalvaStatoControllo = False
        Me.MsLeftPanel1.Size = New System.Drawing.Size(216, 624)
        Me.MsLeftPanel1.TabIndex = 47
        '
        'MsPanel4
        '
        Me.MsPanel4.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel4.BackgroundImage = CType(resources.GetObject("MsPanel4.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel4.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel4.Controls.Add(Me.cmdAssociaPertinenze)
        Me.MsPanel4.Controls.Add(Me.cmdDuplica)
        Me.MsPanel4.Controls.Add(Me.cmdOrdina)
        Me.MsPanel4.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel4.Location = New System.Drawing.Point(6, 336)
        Me.MsPanel4.Logo = My.Resources.Resources.Strumenti32
        Me.MsPanel4.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel4.MostraLogo = True
        Me.MsPanel4.Name = "MsPanel4"
        Me.MsPanel4.SalvaStatoControllo = False
        Me.MsPanel4.Size = New System.Drawing.Size(200, 131)
        Me.MsPanel4.TabIndex = 292
        Me.MsPanel4.Titolo = "Strumenti"
        Me.MsPanel4.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel4.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdAssociaPertinenze
        '
        Me.cmdAssociaPertinenze.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAssociaPertinenze.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAssociaPertinenze.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAssociaPertinenze.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAssociaPertinenze.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAssociaPertinenze.FlatAppearance.BorderSize = 0
        Me.cmdAssociaPertinenze.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAssociaPertinenze.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdAssociaPertinenze.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAssociaPertinenze.Image = My.Resources.Resources.UnitaImmobiliare16
        Me.cmdAssociaPertinenze.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssociaPertinenze.Location = New System.Drawing.Point(42, 97)
        Me.cmdAssociaPertinenze.Name = "cmdAssociaPertinenze"
        Me.cmdAssociaPertinenze.Nascondi = False
        Me.cmdAssociaPertinenze.Size = New System.Drawing.Size(135, 23)
        Me.cmdAssociaPertinenze.TabIndex = 380
        Me.cmdAssociaPertinenze.Tag = ""
        Me.cmdAssociaPertinenze.Text = "  Associa pertinenze"
        Me.cmdAssociaPertinenze.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAssociaPertinenze.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAssociaPertinenze.UseVisualStyleBackColor = True
        '
        'cmdDuplica
        '
        Me.cmdDuplica.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdDuplica.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdDuplica.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdDuplica.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDuplica.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdDuplica.FlatAppearance.BorderSize = 0
        Me.cmdDuplica.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdDuplica.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdDuplica.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdDuplica.Image = My.Resources.Resources.Duplica16
        Me.cmdDuplica.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdDuplica.Location = New System.Drawing.Point(42, 68)
        Me.cmdDuplica.Name = "cmdDuplica"
        Me.cmdDuplica.Nascondi = False
        Me.cmdDuplica.Size = New System.Drawing.Size(135, 23)
        Me.cmdDuplica.TabIndex = 377
        Me.cmdDuplica.Tag = ""
        Me.cmdDuplica.Text = "  Duplica unità"
        Me.cmdDuplica.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdDuplica.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdDuplica.UseVisualStyleBackColor = True
        '
        'cmdOrdina
        '
        Me.cmdOrdina.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOrdina.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOrdina.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOrdina.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOrdina.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOrdina.FlatAppearance.BorderSize = 0
        Me.cmdOrdina.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOrdina.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdOrdina.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOrdina.Image = My.Resources.Resources.OrdinaOggetti16
        Me.cmdOrdina.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOrdina.Location = New System.Drawing.Point(42, 39)
        Me.cmdOrdina.Name = "cmdOrdina"
        Me.cmdOrdina.Nascondi = False
        Me.cmdOrdina.Size = New System.Drawing.Size(135, 23)
        Me.cmdOrdina.TabIndex = 379
        Me.cmdOrdina.Tag = ""
        Me.cmdOrdina.Text = "  Ordina le unità"
        Me.cmdOrdina.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOrdina.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdOrdina.UseVisualStyleBackColor = True
        '
        'MsPanel6
        '
        Me.MsPanel6.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel6.BackgroundImage = CType(resources.GetObject("MsPanel6.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel6.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel6.Controls.Add(Me.cmdStampa2)
        Me.MsPanel6.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel6.Location = New System.Drawing.Point(3, 473)
        Me.MsPanel6.Logo = My.Resources.Resources.printer32
        Me.MsPanel6.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel6.MostraLogo = True
        Me.MsPanel6.Name = "MsPanel6"
        Me.MsPanel6.SalvaStatoControllo = False
        Me.MsPanel6.Size = New System.Drawing.Size(200, 78)
        Me.MsPanel6.TabIndex = 291
        Me.MsPanel6.Titolo = "Stampe"
        Me.MsPanel6.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel6.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdStampa2
        '
        Me.cmdStampa2.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdStampa2.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdStampa2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdStampa2.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdStampa2.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdStampa2.FlatAppearance.BorderSize = 0
        Me.cmdStampa2.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdStampa2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdStampa2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdStampa2.Image = My.Resources.Resources.printer16
        Me.cmdStampa2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStampa2.Location = New System.Drawing.Point(44, 41)
        Me.cmdStampa2.Name = "cmdStampa2"
        Me.cmdStampa2.Nascondi = False
        Me.cmdStampa2.Size = New System.Drawing.Size(130, 23)
        Me.cmdStampa2.TabIndex = 377
        Me.cmdStampa2.Tag = ""
        Me.cmdStampa2.Text = "  Elenco"
        Me.cmdStampa2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStampa2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdStampa2.UseVisualStyleBackColor = True
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = CType(resources.GetObject("MsPanel2.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.cmdNuovaUnità)
        Me.MsPanel2.Controls.Add(Me.cmdEliminaUI)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(6, 221)
        Me.MsPanel2.Logo = My.Resources.Resources.UnitaImmobiliare32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(200, 109)
        Me.MsPanel2.TabIndex = 1
        Me.MsPanel2.Tag = "CUnitàImmobiliare"
        Me.MsPanel2.Titolo = "Unità immobiliare"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdNuovaUnità
        '
        Me.cmdNuovaUnità.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdNuovaUnità.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdNuovaUnità.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdNuovaUnità.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNuovaUnità.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdNuovaUnità.FlatAppearance.BorderSize = 0
        Me.cmdNuovaUnità.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdNuovaUnità.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdNuovaUnità.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdNuovaUnità.Image = My.Resources.Resources.Nuovo16
        Me.cmdNuovaUnità.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdNuovaUnità.Location = New System.Drawing.Point(41, 42)
        Me.cmdNuovaUnità.Name = "cmdNuovaUnità"
        Me.cmdNuovaUnità.Nascondi = False
        Me.cmdNuovaUnità.Size = New System.Drawing.Size(108, 23)
        Me.cmdNuovaUnità.TabIndex = 271
        Me.cmdNuovaUnità.Tag = ""
        Me.cmdNuovaUnità.Text = " Nuova unità"
        Me.cmdNuovaUnità.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdNuovaUnità.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdNuovaUnità.UseVisualStyleBackColor = True
        '
        'cmdEliminaUI
        '
        Me.cmdEliminaUI.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdEliminaUI.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdEliminaUI.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdEliminaUI.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEliminaUI.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEliminaUI.FlatAppearance.BorderSize = 0
        Me.cmdEliminaUI.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdEliminaUI.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdEliminaUI.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEliminaUI.Image = My.Resources.Resources.Elimina16
        Me.cmdEliminaUI.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEliminaUI.Location = New System.Drawing.Point(41, 71)
        Me.cmdEliminaUI.Name = "cmdEliminaUI"
        Me.cmdEliminaUI.Nascondi = False
        Me.cmdEliminaUI.Size = New System.Drawing.Size(108, 23)
        Me.cmdEliminaUI.TabIndex = 273
        Me.cmdEliminaUI.Tag = ""
        Me.cmdEliminaUI.Text = " Elimina unità"
        Me.cmdEliminaUI.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEliminaUI.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdEliminaUI.UseVisualStyleBackColor = True
        '
        'MsPanel1
        '
        Me.MsPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel1.BackgroundImage = CType(resources.GetObject("MsPanel1.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.Controls.Add(Me.chkStoricoNominativi)
        Me.MsPanel1.Controls.Add(Me.chkUnitàAttive)
        Me.MsPanel1.Controls.Add(Me.Label3)
        Me.MsPanel1.Controls.Add(Me.cmdAnnullaNominativo)
        Me.MsPanel1.Controls.Add(Me.lnkNominativo)
        Me.MsPanel1.Controls.Add(Me.cmdNominativo)
        Me.MsPanel1.Controls.Add(Me.Label2)
        Me.MsPanel1.Controls.Add(Me.cmbScale)
        Me.MsPanel1.Controls.Add(Me.cmdAnnullaScala)
        Me.MsPanel1.Controls.Add(Me.cmdCondominio)
        Me.MsPanel1.Controls.Add(Me.txtCodCond)
        Me.MsPanel1.Controls.Add(Me.Label1)
        Me.MsPanel1.Controls.Add(Me.cmdAnnullaCodCond)
        Me.MsPanel1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel1.Location = New System.Drawing.Point(6, 12)
        Me.MsPanel1.Logo = My.Resources.Resources.Cerca2_32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(200, 203)
        Me.MsPanel1.TabIndex = 0
        Me.MsPanel1.Titolo = "Ricerca"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkStoricoNominativi
        '
        Me.chkStoricoNominativi.AutoSize = True
        Me.chkStoricoNominativi.Location = New System.Drawing.Point(41, 176)
        Me.chkStoricoNominativi.Name = "chkStoricoNominativi"
        Me.chkStoricoNominativi.Nascondi = False
        Me.chkStoricoNominativi.SalvaStatoControllo = False
        Me.chkStoricoNominativi.Size = New System.Drawing.Size(146, 17)
        Me.chkStoricoNominativi.TabIndex = 428
        Me.chkStoricoNominativi.Tag = "Nominativi_Anche_In_Storico"
        Me.chkStoricoNominativi.Text = "Cerca anche nello storico"
        Me.chkStoricoNominativi.UseVisualStyleBackColor = True
        '
        'chkUnitàAttive
        '
        Me.chkUnitàAttive.AutoSize = True
        Me.chkUnitàAttive.Checked = True
        Me.chkUnitàAttive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUnitàAttive.Location = New System.Drawing.Point(17, 113)
        Me.chkUnitàAttive.Name = "chkUnitàAttive"
        Me.chkUnitàAttive.Nascondi = False
        Me.chkUnitàAttive.SalvaStatoControllo = False
        Me.chkUnitàAttive.Size = New System.Drawing.Size(80, 17)
        Me.chkUnitàAttive.TabIndex = 427
        Me.chkUnitàAttive.Tag = "Attivi"
        Me.chkUnitàAttive.Text = "Unità attive"
        Me.chkUnitàAttive.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(14, 135)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 426
        Me.Label3.Text = "Nominativo"
        '
        'cmdAnnullaNominativo
        '
        Me.cmdAnnullaNominativo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAnnullaNominativo.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaNominativo.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaNominativo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaNominativo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaNominativo.Enabled = False
        Me.cmdAnnullaNominativo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaNominativo.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaNominativo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaNominativo.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaNominativo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaNominativo.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaNominativo.Location = New System.Drawing.Point(169, 150)
        Me.cmdAnnullaNominativo.Name = "cmdAnnullaNominativo"
        Me.cmdAnnullaNominativo.Nascondi = False
        Me.cmdAnnullaNominativo.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaNominativo.TabIndex = 424
        Me.cmdAnnullaNominativo.Tag = ""
        Me.cmdAnnullaNominativo.UseVisualStyleBackColor = True
        '
        'lnkNominativo
        '
        Me.lnkNominativo.AggiornaLabel = False
        Me.lnkNominativo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkNominativo.BackColor = System.Drawing.Color.Transparent
        Me.lnkNominativo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lnkNominativo.ControlloSecondario = False
        Me.lnkNominativo.DefaultTestoAttivo = "Nessun nominativo..."
        Me.lnkNominativo.DescrizioneAttiva = True
        Me.lnkNominativo.DisabledLinkColor = System.Drawing.Color.Blue
        Me.lnkNominativo.Enabled = False
        Me.lnkNominativo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkNominativo.LinkArea = New System.Windows.Forms.LinkArea(0, 20)
        Me.lnkNominativo.LinkColor = System.Drawing.Color.Blue
        Me.lnkNominativo.Location = New System.Drawing.Point(41, 154)
        Me.lnkNominativo.Name = "lnkNominativo"
        Me.lnkNominativo.Nascondi = False
        Me.lnkNominativo.NomeCampo = ""
        Me.lnkNominativo.NomeCampoDescrittivo = Nothing
        Me.lnkNominativo.NomeProcedura = ""
        Me.lnkNominativo.OggettoCollegato = Nothing
        Me.lnkNominativo.SalvaStatoControllo = False
        Me.lnkNominativo.Size = New System.Drawing.Size(121, 17)
        Me.lnkNominativo.TabIndex = 425
        Me.lnkNominativo.TabStop = True
        Me.lnkNominativo.Tag = ""
        Me.lnkNominativo.Text = "Nessun nominativo..."
        '
        'cmdNominativo
        '
        Me.cmdNominativo.BackColor = System.Drawing.Color.Transparent
        Me.cmdNominativo.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdNominativo.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdNominativo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdNominativo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdNominativo.FlatAppearance.BorderSize = 0
        Me.cmdNominativo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdNominativo.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdNominativo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdNominativo.Image = My.Resources.Resources.Trova1_16
        Me.cmdNominativo.Location = New System.Drawing.Point(17, 152)
        Me.cmdNominativo.Name = "cmdNominativo"
        Me.cmdNominativo.Nascondi = False
        Me.cmdNominativo.Size = New System.Drawing.Size(19, 18)
        Me.cmdNominativo.TabIndex = 423
        Me.cmdNominativo.Tag = ""
        Me.cmdNominativo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdNominativo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdNominativo.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 13)
        Me.Label2.TabIndex = 380
        Me.Label2.Text = "Edificio - scala"
        '
        'cmbScale
        '
        Me.cmbScale.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbScale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbScale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbScale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbScale.FormattingEnabled = True
        Me.cmbScale.Location = New System.Drawing.Point(17, 84)
        Me.cmbScale.Name = "cmbScale"
        Me.cmbScale.Nascondi = False
        Me.cmbScale.NomeCampoDaVisualizzare = "Calc_CodEdificioCodScala"
        Me.cmbScale.SalvaStatoControllo = False
        Me.cmbScale.Size = New System.Drawing.Size(146, 21)
        Me.cmbScale.TabIndex = 379
        '
        'cmdAnnullaScala
        '
        Me.cmdAnnullaScala.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAnnullaScala.BackgroundImageClick = Nothing
        Me.cmdAnnullaScala.BackgroundImageHover = Nothing
        Me.cmdAnnullaScala.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaScala.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAnnullaScala.Enabled = False
        Me.cmdAnnullaScala.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaScala.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaScala.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaScala.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaScala.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaScala.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaScala.Location = New System.Drawing.Point(169, 82)
        Me.cmdAnnullaScala.Name = "cmdAnnullaScala"
        Me.cmdAnnullaScala.Nascondi = False
        Me.cmdAnnullaScala.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaScala.TabIndex = 378
        Me.cmdAnnullaScala.Tag = ""
        Me.cmdAnnullaScala.UseVisualStyleBackColor = True
        '
        'cmdCondominio
        '
        Me.cmdCondominio.BackColor = System.Drawing.Color.Transparent
        Me.cmdCondominio.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdCondominio.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdCondominio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCondominio.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCondominio.FlatAppearance.BorderSize = 0
        Me.cmdCondominio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCondominio.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCondominio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCondominio.Image = My.Resources.Resources.Trova1_16
        Me.cmdCondominio.Location = New System.Drawing.Point(82, 43)
        Me.cmdCondominio.Name = "cmdCondominio"
        Me.cmdCondominio.Nascondi = False
        Me.cmdCondominio.Size = New System.Drawing.Size(19, 18)
        Me.cmdCondominio.TabIndex = 376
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
        Me.txtCodCond.Location = New System.Drawing.Point(107, 43)
        Me.txtCodCond.Name = "txtCodCond"
        Me.txtCodCond.Nascondi = False
        Me.txtCodCond.NumeroDecimali = 0
        Me.txtCodCond.SalvaStatoControllo = False
        Me.txtCodCond.SelezionaTestoSuFocus = True
        Me.txtCodCond.SimboloMigliaia = True
        Me.txtCodCond.Size = New System.Drawing.Size(56, 20)
        Me.txtCodCond.TabIndex = 0
        Me.txtCodCond.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.NumeroIntero
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 285
        Me.Label1.Text = "Condominio"
        '
        'cmdAnnullaCodCond
        '
        Me.cmdAnnullaCodCond.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAnnullaCodCond.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaCodCond.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaCodCond.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaCodCond.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaCodCond.Enabled = False
        Me.cmdAnnullaCodCond.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaCodCond.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaCodCond.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaCodCond.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaCodCond.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaCodCond.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaCodCond.Location = New System.Drawing.Point(169, 40)
        Me.cmdAnnullaCodCond.Name = "cmdAnnullaCodCond"
        Me.cmdAnnullaCodCond.Nascondi = False
        Me.cmdAnnullaCodCond.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaCodCond.TabIndex = 377
        Me.cmdAnnullaCodCond.Tag = ""
        Me.cmdAnnullaCodCond.UseVisualStyleBackColor = True
        '
        'MsTopPanel1
        '
        Me.MsTopPanel1.BackColor = System.Drawing.SystemColors.Control
        Me.MsTopPanel1.BackColorGradient1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsTopPanel1.BackColorGradient2 = System.Drawing.SystemColors.Window
        Me.MsTopPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsTopPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.MsTopPanel1.GradientIntensity = 95.0!
        Me.MsTopPanel1.GradientPercentPosition = 40.0!
        Me.MsTopPanel1.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsTopPanel1.Location = New System.Drawing.Point(216, 0)
        Me.MsTopPanel1.Logo = My.Resources.Resources.UnitaImmobiliare48
        Me.MsTopPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel1.Name = "MsTopPanel1"
        Me.MsTopPanel1.SalvaStatoControllo = False
        Me.MsTopPanel1.Size = New System.Drawing.Size(896, 81)
        Me.MsTopPanel1.SottoTitolo = ""
        Me.MsTopPanel1.TabIndex = 48
        Me.MsTopPanel1.Titolo = "Elenco unità immobiliari"
        '
        'MsBottomPanel1
        '
        Me.MsBottomPanel1.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel1.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel1.Controls.Add(Me.pnlElenco)
        Me.MsBottomPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel1.GradientIntensity = 10.0!
        Me.MsBottomPanel1.GradientPercentPosition = 90.0!
        Me.MsBottomPanel1.GradientType = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.MsBottomPanel1.Location = New System.Drawing.Point(216, 81)
        Me.MsBottomPanel1.Name = "MsBottomPanel1"
        Me.MsBottomPanel1.SalvaStatoControllo = False
        Me.MsBottomPanel1.Size = New System.Drawing.Size(896, 543)
        Me.MsBottomPanel1.TabIndex = 292
        '
        'pnlElenco
        '
        Me.pnlElenco.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlElenco.BackColor = System.Drawing.Color.Transparent
        Me.pnlElenco.BackgroundImage = CType(resources.GetObject("pnlElenco.BackgroundImage"), System.Drawing.Image)
        Me.pnlElenco.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlElenco.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElenco.Controls.Add(Me.chkMostraColonneNominativi)
        Me.pnlElenco.Controls.Add(Me.Label4)
        Me.pnlElenco.Controls.Add(Me.optGruppoPerUnitàPertinenze)
        Me.pnlElenco.Controls.Add(Me.optGruppoScala)
        Me.pnlElenco.Controls.Add(Me.lvwElenco)
        Me.pnlElenco.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlElenco.Location = New System.Drawing.Point(6, 6)
        Me.pnlElenco.Logo = My.Resources.Resources.UnitaImmobiliare32
        Me.pnlElenco.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlElenco.MostraLogo = True
        Me.pnlElenco.Name = "pnlElenco"
        Me.pnlElenco.SalvaStatoControllo = False
        Me.pnlElenco.Size = New System.Drawing.Size(887, 534)
        Me.pnlElenco.TabIndex = 291
        Me.pnlElenco.Titolo = "Lista unità immobiliari"
        Me.pnlElenco.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElenco.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkMostraColonneNominativi
        '
        Me.chkMostraColonneNominativi.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkMostraColonneNominativi.AutoSize = True
        Me.chkMostraColonneNominativi.Location = New System.Drawing.Point(730, 44)
        Me.chkMostraColonneNominativi.Name = "chkMostraColonneNominativi"
        Me.chkMostraColonneNominativi.Nascondi = False
        Me.chkMostraColonneNominativi.SalvaStatoControllo = True
        Me.chkMostraColonneNominativi.Size = New System.Drawing.Size(149, 17)
        Me.chkMostraColonneNominativi.TabIndex = 428
        Me.chkMostraColonneNominativi.Tag = ""
        Me.chkMostraColonneNominativi.Text = "Mostra colonne nominativi"
        Me.chkMostraColonneNominativi.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 44)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 13)
        Me.Label4.TabIndex = 379
        Me.Label4.Text = "Raggruppa per"
        '
        'optGruppoPerUnitàPertinenze
        '
        Me.optGruppoPerUnitàPertinenze.AutoSize = True
        Me.optGruppoPerUnitàPertinenze.Location = New System.Drawing.Point(159, 42)
        Me.optGruppoPerUnitàPertinenze.Name = "optGruppoPerUnitàPertinenze"
        Me.optGruppoPerUnitàPertinenze.Nascondi = False
        Me.optGruppoPerUnitàPertinenze.SalvaStatoControllo = False
        Me.optGruppoPerUnitàPertinenze.Size = New System.Drawing.Size(158, 17)
        Me.optGruppoPerUnitàPertinenze.TabIndex = 377
        Me.optGruppoPerUnitàPertinenze.Text = "Unità principale / pertinenze"
        Me.optGruppoPerUnitàPertinenze.UseVisualStyleBackColor = True
        '
        'optGruppoScala
        '
        Me.optGruppoScala.AutoSize = True
        Me.optGruppoScala.Checked = True
        Me.optGruppoScala.Location = New System.Drawing.Point(102, 42)
        Me.optGruppoScala.Name = "optGruppoScala"
        Me.optGruppoScala.Nascondi = False
        Me.optGruppoScala.SalvaStatoControllo = False
        Me.optGruppoScala.Size = New System.Drawing.Size(52, 17)
        Me.optGruppoScala.TabIndex = 378
        Me.optGruppoScala.TabStop = True
        Me.optGruppoScala.Text = "Scala"
        Me.optGruppoScala.UseVisualStyleBackColor = True
        '
        'lvwElenco
        '
        Me.lvwElenco.AbilitaGestioneColonne = True
        Me.lvwElenco.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwElenco.AttivaModificaVeloce = False
        Me.lvwElenco.AutoRefreshAltriControlli = False
        Me.lvwElenco.ChiaveSpostamento = False
        Me.lvwElenco.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.colNome, Me.ColumnHeader7, Me.ColumnHeader2, Me.ColumnHeader5, Me.ColumnHeader1, Me.ColumnHeader6, Me.ColumnHeader3, Me.ColumnHeader9, Me.ColumnHeader8})
        Me.lvwElenco.ContextMenuStrip = Me.mnuLvw
        Me.lvwElenco.FullRowSelect = True
        Me.lvwElenco.GridLines = True
        ListViewGroup3.Header = "ListViewGroup"
        ListViewGroup3.Name = "ListViewGroup1"
        ListViewGroup4.Header = "ListViewGroup"
        ListViewGroup4.Name = "ListViewGroup2"
        Me.lvwElenco.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup3, ListViewGroup4})
        Me.lvwElenco.GruppoSelezionato = Nothing
        Me.lvwElenco.HideSelection = False
        Me.lvwElenco.IndiciColonneFisse = ""
        Me.lvwElenco.IndiciColonneMobili = "1"
        Me.lvwElenco.LabelEdit = True
        Me.lvwElenco.ListaModelliGruppi = CType(resources.GetObject("lvwElenco.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwElenco.Location = New System.Drawing.Point(16, 65)
        Me.lvwElenco.MultiSelect = False
        Me.lvwElenco.Name = "lvwElenco"
        Me.lvwElenco.Nascondi = False
        Me.lvwElenco.NomeDettagliDaMostrare = Nothing
        Me.lvwElenco.NumeroCaratteriIndentazione = 3
        Me.lvwElenco.NumeroColonnaNomeProcedura = 1
        Me.lvwElenco.NumeroColonneFisse = 1
        Me.lvwElenco.OrdinamentoSuColumnClick = True
        Me.lvwElenco.ProteggiDati = False
        Me.lvwElenco.PuòAggiungere = False
        Me.lvwElenco.PuòEliminare = False
        Me.lvwElenco.PuòModificare = False
        Me.lvwElenco.SalvaStatoControllo = True
        Me.lvwElenco.Size = New System.Drawing.Size(862, 460)
        Me.lvwElenco.TabIndex = 262
        Me.lvwElenco.Tag = "Dettagli"
        Me.lvwElenco.UseCompatibleStateImageBehavior = False
        Me.lvwElenco.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = ""
        Me.ColumnHeader4.Width = 19
        '
        'colNome
        '
        Me.colNome.Tag = "Nome"
        Me.colNome.Text = "Unità immobiliare"
        Me.colNome.Width = 360
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Tag = "Calc_EsistonoAllegati"
        Me.ColumnHeader7.Text = "ALL"
        Me.ColumnHeader7.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader7.Width = 40
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Tag = "Codice"
        Me.ColumnHeader2.Text = "Codice"
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Tag = "Piano"
        Me.ColumnHeader5.Text = "Piano"
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = "Interno"
        Me.ColumnHeader1.Text = "Interno"
        Me.ColumnHeader1.Width = 70
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Tag = "Subalterno"
        Me.ColumnHeader6.Text = "Subalterno"
        Me.ColumnHeader6.Width = 70
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Tag = "Tipo_UI"
        Me.ColumnHeader3.Text = "Tipo"
        Me.ColumnHeader3.Width = 80
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Tag = "Calc_SiglaLvwAbitativa"
        Me.ColumnHeader9.Text = "Abit."
        Me.ColumnHeader9.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader9.Width = 40
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Tag = "Calc_IsPertinenza"
        Me.ColumnHeader8.Text = "P."
        Me.ColumnHeader8.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader8.Width = 30
        '
        'mnuLvw
        '
        Me.mnuLvw.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPonteQuoteUI, Me.mnuAllegati, Me.mnuSchedeLavoro, Me.mnuPertinenze, Me.mnuModificaAbitativa, Me.mnuModificaTipoUI, Me.ToolStripMenuItem1, Me.mnuAzzeraPercentualiBilancio, Me.mnuAnnullaIncludiInComunicazioni, Me.ToolStripMenuItem2, Me.mnuCambiaEdificioScala})
        Me.mnuLvw.Name = "mnuPromemoria"
        Me.mnuLvw.Size = New System.Drawing.Size(259, 236)
        '
        'mnuPonteQuoteUI
        '
        Me.mnuPonteQuoteUI.Image = My.Resources.Resources.Anagrafiche16
        Me.mnuPonteQuoteUI.Name = "mnuPonteQuoteUI"
        Me.mnuPonteQuoteUI.Size = New System.Drawing.Size(258, 22)
        Me.mnuPonteQuoteUI.Text = "Nominativi attuali"
        '
        'mnuAllegati
        '
        Me.mnuAllegati.Image = My.Resources.Resources.Attach3_16
        Me.mnuAllegati.Name = "mnuAllegati"
        Me.mnuAllegati.Size = New System.Drawing.Size(258, 22)
        Me.mnuAllegati.Text = "Allegati"
        '
        'mnuSchedeLavoro
        '
        Me.mnuSchedeLavoro.Image = My.Resources.Resources.Lavori16
        Me.mnuSchedeLavoro.Name = "mnuSchedeLavoro"
        Me.mnuSchedeLavoro.Size = New System.Drawing.Size(258, 22)
        Me.mnuSchedeLavoro.Text = "Schede lavoro"
        '
        'mnuPertinenze
        '
        Me.mnuPertinenze.Image = My.Resources.Resources.UnitaImmobiliare16
        Me.mnuPertinenze.Name = "mnuPertinenze"
        Me.mnuPertinenze.Size = New System.Drawing.Size(258, 22)
        Me.mnuPertinenze.Text = "Pertinenze"
        '
        'mnuModificaAbitativa
        '
        Me.mnuModificaAbitativa.Name = "mnuModificaAbitativa"
        Me.mnuModificaAbitativa.Size = New System.Drawing.Size(258, 22)
        Me.mnuModificaAbitativa.Text = "Modifica ""Abitativa"""
        '
        'mnuModificaTipoUI
        '
        Me.mnuModificaTipoUI.Name = "mnuModificaTipoUI"
        Me.mnuModificaTipoUI.Size = New System.Drawing.Size(258, 22)
        Me.mnuModificaTipoUI.Text = "Modifica tipo"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(255, 6)
        '
        'mnuAzzeraPercentualiBilancio
        '
        Me.mnuAzzeraPercentualiBilancio.Name = "mnuAzzeraPercentualiBilancio"
        Me.mnuAzzeraPercentualiBilancio.Size = New System.Drawing.Size(258, 22)
        Me.mnuAzzeraPercentualiBilancio.Text = "Azzera percentuali bilancio"
        '
        'mnuAnnullaIncludiInComunicazioni
        '
        Me.mnuAnnullaIncludiInComunicazioni.Name = "mnuAnnullaIncludiInComunicazioni"
        Me.mnuAnnullaIncludiInComunicazioni.Size = New System.Drawing.Size(258, 22)
        Me.mnuAnnullaIncludiInComunicazioni.Text = "Annulla ""includi in comunicazioni"""
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(255, 6)
        '
        'mnuCambiaEdificioScala
        '
        Me.mnuCambiaEdificioScala.Image = My.Resources.Resources.Scala16
        Me.mnuCambiaEdificioScala.Name = "mnuCambiaEdificioScala"
        Me.mnuCambiaEdificioScala.Size = New System.Drawing.Size(258, 22)
        Me.mnuCambiaEdificioScala.Text = "Cambia edificio/scala"
        '
        'frmUnitàImmobiliari
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1112, 624)
        Me.Controls.Add(Me.MsBottomPanel1)
        Me.Controls.Add(Me.MsTopPanel1)
        Me.Controls.Add(Me.MsLeftPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmUnitàImmobiliari"
        Me.Text = "frmUnitàImmobiliari"
        Me.MsLeftPanel1.ResumeLayout(False)
        Me.MsPanel4.ResumeLayout(False)
        Me.MsPanel4.PerformLayout()
        Me.MsPanel6.ResumeLayout(False)
        Me.MsPanel6.PerformLayout()
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.MsPanel1.ResumeLayout(False)
        Me.MsPanel1.PerformLayout()
        Me.MsBottomPanel1.ResumeLayout(False)
        Me.pnlElenco.ResumeLayout(False)
        Me.pnlElenco.PerformLayout()
        Me.mnuLvw.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsLeftPanel1 As MSControls.MSLeftPanel
    Friend WithEvents MsPanel4 As MSControls.MsPanel
    Friend WithEvents cmdAssociaPertinenze As MSControls.MSButton
    Friend WithEvents cmdDuplica As MSControls.MSButton
    Friend WithEvents cmdOrdina As MSControls.MSButton
    Friend WithEvents MsPanel6 As MSControls.MsPanel
    Friend WithEvents cmdStampa2 As MSControls.MSButton
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents cmdNuovaUnità As MSControls.MSButton
    Friend WithEvents cmdEliminaUI As MSControls.MSButton
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents chkStoricoNominativi As MSControls.MsCheckBox
    Friend WithEvents chkUnitàAttive As MSControls.MsCheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaNominativo As MSControls.MSButton
    Friend WithEvents lnkNominativo As MSControls.MSLinkLabel
    Friend WithEvents cmdNominativo As MSControls.MSButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbScale As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaScala As MSControls.MSButton
    Friend WithEvents cmdCondominio As MSControls.MSButton
    Friend WithEvents txtCodCond As MSControls.MSTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaCodCond As MSControls.MSButton
    Friend WithEvents MsTopPanel1 As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel1 As MSControls.MSBottomPanel
    Friend WithEvents pnlElenco As MSControls.MsPanel
    Friend WithEvents chkMostraColonneNominativi As MSControls.MsCheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents optGruppoPerUnitàPertinenze As MSControls.MsRadioButton
    Friend WithEvents optGruppoScala As MSControls.MsRadioButton
    Friend WithEvents lvwElenco As MSControls.MSListView
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents colNome As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents mnuLvw As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAllegati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSchedeLavoro As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPertinenze As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuModificaAbitativa As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuModificaTipoUI As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAzzeraPercentualiBilancio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnnullaIncludiInComunicazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPonteQuoteUI As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCambiaEdificioScala As System.Windows.Forms.ToolStripMenuItem
End Class
