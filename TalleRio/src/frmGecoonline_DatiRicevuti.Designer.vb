<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGecoonline_DatiRicevuti
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim ListViewGroup21 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup22 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGecoonline_DatiRicevuti))
        Dim ListViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.pnlDatiRicevutiDaApprovare = New MSControls.MsPanel()
        Me.cmdIgnoraDatoRicevuto = New MSControls.MSButton()
        Me.cmdApprovaDatoRicevuto = New MSControls.MSButton()
        Me.cmdNessunDatoRicevutoDaApprovare = New MSControls.MSButton()
        Me.cmdTuttiDatiRicevutiDaApprovare = New MSControls.MSButton()
        Me.lvwDatiDaApprovare = New MSControls.MSListView()
        Me.ColumnHeader12 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader13 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.mnuLvwDaApprovare = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMostraPadre = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelezionaInterventiConclusivi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllegato_Separatore = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllegato_Mostra = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllegato_Scarica = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlDatiRicevutiGiàApprovati = New MSControls.MsPanel()
        Me.lvwDatiGiàApprovati = New MSControls.MSListView()
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.cmdDaApprovare = New System.Windows.Forms.ToolStripButton()
        Me.cmdGiàApprovati = New System.Windows.Forms.ToolStripButton()
        Me.MsBottomPanel.SuspendLayout()
        Me.pnlDatiRicevutiDaApprovare.SuspendLayout()
        Me.mnuLvwDaApprovare.SuspendLayout()
        Me.pnlDatiRicevutiGiàApprovati.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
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
        Me.MsTopPanel.Logo = My.Resources.Resources.GeCoOnline_Download48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(952, 63)
        Me.MsTopPanel.SottoTitolo = "??????????????"
        Me.MsTopPanel.TabIndex = 268
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "?????"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlDatiRicevutiDaApprovare)
        Me.MsBottomPanel.Controls.Add(Me.pnlDatiRicevutiGiàApprovati)
        Me.MsBottomPanel.Controls.Add(Me.ToolStrip1)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 10.0!
        Me.MsBottomPanel.GradientPercentPosition = 90.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(952, 532)
        Me.MsBottomPanel.TabIndex = 269
        '
        'pnlDatiRicevutiDaApprovare
        '
        Me.pnlDatiRicevutiDaApprovare.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlDatiRicevutiDaApprovare.BackColor = System.Drawing.Color.Transparent
        Me.pnlDatiRicevutiDaApprovare.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlDatiRicevutiDaApprovare.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlDatiRicevutiDaApprovare.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDatiRicevutiDaApprovare.Controls.Add(Me.cmdIgnoraDatoRicevuto)
        Me.pnlDatiRicevutiDaApprovare.Controls.Add(Me.cmdApprovaDatoRicevuto)
        Me.pnlDatiRicevutiDaApprovare.Controls.Add(Me.cmdNessunDatoRicevutoDaApprovare)
        Me.pnlDatiRicevutiDaApprovare.Controls.Add(Me.cmdTuttiDatiRicevutiDaApprovare)
        Me.pnlDatiRicevutiDaApprovare.Controls.Add(Me.lvwDatiDaApprovare)
        Me.pnlDatiRicevutiDaApprovare.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlDatiRicevutiDaApprovare.Location = New System.Drawing.Point(9, 58)
        Me.pnlDatiRicevutiDaApprovare.Logo = My.Resources.Resources.GeCoOnline_Download32
        Me.pnlDatiRicevutiDaApprovare.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlDatiRicevutiDaApprovare.MostraLogo = True
        Me.pnlDatiRicevutiDaApprovare.Name = "pnlDatiRicevutiDaApprovare"
        Me.pnlDatiRicevutiDaApprovare.SalvaStatoControllo = False
        Me.pnlDatiRicevutiDaApprovare.Size = New System.Drawing.Size(931, 451)
        Me.pnlDatiRicevutiDaApprovare.TabIndex = 394
        Me.pnlDatiRicevutiDaApprovare.Titolo = "Dati ricevuti dal sito: da approvare"
        Me.pnlDatiRicevutiDaApprovare.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDatiRicevutiDaApprovare.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdIgnoraDatoRicevuto
        '
        Me.cmdIgnoraDatoRicevuto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdIgnoraDatoRicevuto.BackColor = System.Drawing.Color.Transparent
        Me.cmdIgnoraDatoRicevuto.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdIgnoraDatoRicevuto.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdIgnoraDatoRicevuto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdIgnoraDatoRicevuto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdIgnoraDatoRicevuto.FlatAppearance.BorderSize = 0
        Me.cmdIgnoraDatoRicevuto.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdIgnoraDatoRicevuto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdIgnoraDatoRicevuto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdIgnoraDatoRicevuto.Image = My.Resources.Resources.Annulla16
        Me.cmdIgnoraDatoRicevuto.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdIgnoraDatoRicevuto.Location = New System.Drawing.Point(297, 414)
        Me.cmdIgnoraDatoRicevuto.Name = "cmdIgnoraDatoRicevuto"
        Me.cmdIgnoraDatoRicevuto.Nascondi = False
        Me.cmdIgnoraDatoRicevuto.Size = New System.Drawing.Size(87, 27)
        Me.cmdIgnoraDatoRicevuto.TabIndex = 419
        Me.cmdIgnoraDatoRicevuto.Tag = ""
        Me.cmdIgnoraDatoRicevuto.Text = "  Ignora"
        Me.cmdIgnoraDatoRicevuto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdIgnoraDatoRicevuto.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdIgnoraDatoRicevuto.UseVisualStyleBackColor = False
        '
        'cmdApprovaDatoRicevuto
        '
        Me.cmdApprovaDatoRicevuto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdApprovaDatoRicevuto.BackColor = System.Drawing.Color.Transparent
        Me.cmdApprovaDatoRicevuto.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdApprovaDatoRicevuto.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdApprovaDatoRicevuto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdApprovaDatoRicevuto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdApprovaDatoRicevuto.FlatAppearance.BorderSize = 0
        Me.cmdApprovaDatoRicevuto.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdApprovaDatoRicevuto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdApprovaDatoRicevuto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdApprovaDatoRicevuto.Image = My.Resources.Resources.Ok16
        Me.cmdApprovaDatoRicevuto.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdApprovaDatoRicevuto.Location = New System.Drawing.Point(204, 414)
        Me.cmdApprovaDatoRicevuto.Name = "cmdApprovaDatoRicevuto"
        Me.cmdApprovaDatoRicevuto.Nascondi = False
        Me.cmdApprovaDatoRicevuto.Size = New System.Drawing.Size(87, 27)
        Me.cmdApprovaDatoRicevuto.TabIndex = 416
        Me.cmdApprovaDatoRicevuto.Tag = ""
        Me.cmdApprovaDatoRicevuto.Text = "  Approva"
        Me.cmdApprovaDatoRicevuto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdApprovaDatoRicevuto.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdApprovaDatoRicevuto.UseVisualStyleBackColor = False
        '
        'cmdNessunDatoRicevutoDaApprovare
        '
        Me.cmdNessunDatoRicevutoDaApprovare.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdNessunDatoRicevutoDaApprovare.BackColor = System.Drawing.Color.Transparent
        Me.cmdNessunDatoRicevutoDaApprovare.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdNessunDatoRicevutoDaApprovare.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdNessunDatoRicevutoDaApprovare.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdNessunDatoRicevutoDaApprovare.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdNessunDatoRicevutoDaApprovare.FlatAppearance.BorderSize = 0
        Me.cmdNessunDatoRicevutoDaApprovare.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdNessunDatoRicevutoDaApprovare.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdNessunDatoRicevutoDaApprovare.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdNessunDatoRicevutoDaApprovare.Image = My.Resources.Resources.SelezionaNessuno16
        Me.cmdNessunDatoRicevutoDaApprovare.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdNessunDatoRicevutoDaApprovare.Location = New System.Drawing.Point(111, 414)
        Me.cmdNessunDatoRicevutoDaApprovare.Name = "cmdNessunDatoRicevutoDaApprovare"
        Me.cmdNessunDatoRicevutoDaApprovare.Nascondi = False
        Me.cmdNessunDatoRicevutoDaApprovare.Size = New System.Drawing.Size(87, 27)
        Me.cmdNessunDatoRicevutoDaApprovare.TabIndex = 418
        Me.cmdNessunDatoRicevutoDaApprovare.Tag = ""
        Me.cmdNessunDatoRicevutoDaApprovare.Text = " Nessuno"
        Me.cmdNessunDatoRicevutoDaApprovare.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdNessunDatoRicevutoDaApprovare.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdNessunDatoRicevutoDaApprovare.UseVisualStyleBackColor = False
        '
        'cmdTuttiDatiRicevutiDaApprovare
        '
        Me.cmdTuttiDatiRicevutiDaApprovare.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdTuttiDatiRicevutiDaApprovare.BackColor = System.Drawing.Color.Transparent
        Me.cmdTuttiDatiRicevutiDaApprovare.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdTuttiDatiRicevutiDaApprovare.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdTuttiDatiRicevutiDaApprovare.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdTuttiDatiRicevutiDaApprovare.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdTuttiDatiRicevutiDaApprovare.FlatAppearance.BorderSize = 0
        Me.cmdTuttiDatiRicevutiDaApprovare.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdTuttiDatiRicevutiDaApprovare.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdTuttiDatiRicevutiDaApprovare.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdTuttiDatiRicevutiDaApprovare.Image = My.Resources.Resources.SelezionaTutto16
        Me.cmdTuttiDatiRicevutiDaApprovare.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdTuttiDatiRicevutiDaApprovare.Location = New System.Drawing.Point(18, 414)
        Me.cmdTuttiDatiRicevutiDaApprovare.Name = "cmdTuttiDatiRicevutiDaApprovare"
        Me.cmdTuttiDatiRicevutiDaApprovare.Nascondi = False
        Me.cmdTuttiDatiRicevutiDaApprovare.Size = New System.Drawing.Size(87, 27)
        Me.cmdTuttiDatiRicevutiDaApprovare.TabIndex = 417
        Me.cmdTuttiDatiRicevutiDaApprovare.Tag = ""
        Me.cmdTuttiDatiRicevutiDaApprovare.Text = " Tutti"
        Me.cmdTuttiDatiRicevutiDaApprovare.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdTuttiDatiRicevutiDaApprovare.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdTuttiDatiRicevutiDaApprovare.UseVisualStyleBackColor = False
        '
        'lvwDatiDaApprovare
        '
        Me.lvwDatiDaApprovare.AbilitaGestioneColonne = True
        Me.lvwDatiDaApprovare.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwDatiDaApprovare.AttivaModificaVeloce = False
        Me.lvwDatiDaApprovare.AutoRefreshAltriControlli = False
        Me.lvwDatiDaApprovare.CheckBoxes = True
        Me.lvwDatiDaApprovare.ChiaveSpostamento = False
        Me.lvwDatiDaApprovare.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader12, Me.ColumnHeader13, Me.ColumnHeader4, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader1})
        Me.lvwDatiDaApprovare.ContextMenuStrip = Me.mnuLvwDaApprovare
        Me.lvwDatiDaApprovare.FullRowSelect = True
        Me.lvwDatiDaApprovare.GridLines = True
        ListViewGroup21.Header = "ListViewGroup"
        ListViewGroup21.Name = "ListViewGroup1"
        ListViewGroup22.Header = "ListViewGroup"
        ListViewGroup22.Name = "ListViewGroup2"
        Me.lvwDatiDaApprovare.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup21, ListViewGroup22})
        Me.lvwDatiDaApprovare.GruppoSelezionato = Nothing
        Me.lvwDatiDaApprovare.HideSelection = False
        Me.lvwDatiDaApprovare.IndiciColonneFisse = ""
        Me.lvwDatiDaApprovare.IndiciColonneMobili = "1"
        Me.lvwDatiDaApprovare.ListaModelliGruppi = CType(resources.GetObject("lvwDatiDaApprovare.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwDatiDaApprovare.Location = New System.Drawing.Point(19, 42)
        Me.lvwDatiDaApprovare.MultiSelect = False
        Me.lvwDatiDaApprovare.Name = "lvwDatiDaApprovare"
        Me.lvwDatiDaApprovare.Nascondi = False
        Me.lvwDatiDaApprovare.NomeDettagliDaMostrare = Nothing
        Me.lvwDatiDaApprovare.NumeroCaratteriIndentazione = 3
        Me.lvwDatiDaApprovare.NumeroColonnaNomeProcedura = 1
        Me.lvwDatiDaApprovare.NumeroColonneFisse = 0
        Me.lvwDatiDaApprovare.OrdinamentoSuColumnClick = True
        Me.lvwDatiDaApprovare.ProteggiDati = True
        Me.lvwDatiDaApprovare.PuòAggiungere = False
        Me.lvwDatiDaApprovare.PuòEliminare = False
        Me.lvwDatiDaApprovare.PuòModificare = False
        Me.lvwDatiDaApprovare.SalvaStatoControllo = True
        Me.lvwDatiDaApprovare.Size = New System.Drawing.Size(892, 364)
        Me.lvwDatiDaApprovare.TabIndex = 398
        Me.lvwDatiDaApprovare.Tag = "DaApprovare"
        Me.lvwDatiDaApprovare.UseCompatibleStateImageBehavior = False
        Me.lvwDatiDaApprovare.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Text = ""
        Me.ColumnHeader12.Width = 29
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Tag = "Calc_RiferimentoPadre_LVW"
        Me.ColumnHeader13.Text = "Riferimento"
        Me.ColumnHeader13.Width = 341
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Tag = "Calc_Data"
        Me.ColumnHeader4.Text = "Data"
        Me.ColumnHeader4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader4.Width = 70
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Tag = "Calc_Ora"
        Me.ColumnHeader2.Text = "Ora"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Tag = "Calc_Operazione"
        Me.ColumnHeader3.Text = "Operazione"
        Me.ColumnHeader3.Width = 80
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = "Calc_RiferimentoOggetto"
        Me.ColumnHeader1.Text = "Descrizione"
        Me.ColumnHeader1.Width = 260
        '
        'mnuLvwDaApprovare
        '
        Me.mnuLvwDaApprovare.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMostraPadre, Me.mnuSelezionaInterventiConclusivi, Me.mnuAllegato_Separatore, Me.mnuAllegato_Mostra, Me.mnuAllegato_Scarica})
        Me.mnuLvwDaApprovare.Name = "mnuPromemoria"
        Me.mnuLvwDaApprovare.Size = New System.Drawing.Size(301, 98)
        '
        'mnuMostraPadre
        '
        Me.mnuMostraPadre.Name = "mnuMostraPadre"
        Me.mnuMostraPadre.Size = New System.Drawing.Size(300, 22)
        Me.mnuMostraPadre.Text = "Dato attualmente in archivio"
        '
        'mnuSelezionaInterventiConclusivi
        '
        Me.mnuSelezionaInterventiConclusivi.Name = "mnuSelezionaInterventiConclusivi"
        Me.mnuSelezionaInterventiConclusivi.Size = New System.Drawing.Size(300, 22)
        Me.mnuSelezionaInterventiConclusivi.Text = "Seleziona gli interventi ""conclusivi"" abilitati"
        '
        'mnuAllegato_Separatore
        '
        Me.mnuAllegato_Separatore.Name = "mnuAllegato_Separatore"
        Me.mnuAllegato_Separatore.Size = New System.Drawing.Size(297, 6)
        '
        'mnuAllegato_Mostra
        '
        Me.mnuAllegato_Mostra.Image = My.Resources.Resources.Dettagli16_1
        Me.mnuAllegato_Mostra.Name = "mnuAllegato_Mostra"
        Me.mnuAllegato_Mostra.Size = New System.Drawing.Size(300, 22)
        Me.mnuAllegato_Mostra.Text = "Mostra allegato"
        '
        'mnuAllegato_Scarica
        '
        Me.mnuAllegato_Scarica.Image = My.Resources.Resources.Download1_16
        Me.mnuAllegato_Scarica.Name = "mnuAllegato_Scarica"
        Me.mnuAllegato_Scarica.Size = New System.Drawing.Size(300, 22)
        Me.mnuAllegato_Scarica.Text = "Scarica allegato"
        '
        'pnlDatiRicevutiGiàApprovati
        '
        Me.pnlDatiRicevutiGiàApprovati.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlDatiRicevutiGiàApprovati.BackColor = System.Drawing.Color.Transparent
        Me.pnlDatiRicevutiGiàApprovati.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlDatiRicevutiGiàApprovati.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlDatiRicevutiGiàApprovati.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDatiRicevutiGiàApprovati.Controls.Add(Me.lvwDatiGiàApprovati)
        Me.pnlDatiRicevutiGiàApprovati.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlDatiRicevutiGiàApprovati.Location = New System.Drawing.Point(55, 39)
        Me.pnlDatiRicevutiGiàApprovati.Logo = My.Resources.Resources.GeCoOnline_Download32
        Me.pnlDatiRicevutiGiàApprovati.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlDatiRicevutiGiàApprovati.MostraLogo = True
        Me.pnlDatiRicevutiGiàApprovati.Name = "pnlDatiRicevutiGiàApprovati"
        Me.pnlDatiRicevutiGiàApprovati.SalvaStatoControllo = False
        Me.pnlDatiRicevutiGiàApprovati.Size = New System.Drawing.Size(931, 351)
        Me.pnlDatiRicevutiGiàApprovati.TabIndex = 395
        Me.pnlDatiRicevutiGiàApprovati.Titolo = "Dati ricevuti dal sito: già approvati"
        Me.pnlDatiRicevutiGiàApprovati.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDatiRicevutiGiàApprovati.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'lvwDatiGiàApprovati
        '
        Me.lvwDatiGiàApprovati.AbilitaGestioneColonne = True
        Me.lvwDatiGiàApprovati.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwDatiGiàApprovati.AttivaModificaVeloce = False
        Me.lvwDatiGiàApprovati.AutoRefreshAltriControlli = False
        Me.lvwDatiGiàApprovati.ChiaveSpostamento = False
        Me.lvwDatiGiàApprovati.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10})
        Me.lvwDatiGiàApprovati.ContextMenuStrip = Me.mnuLvwDaApprovare
        Me.lvwDatiGiàApprovati.FullRowSelect = True
        Me.lvwDatiGiàApprovati.GridLines = True
        ListViewGroup1.Header = "ListViewGroup"
        ListViewGroup1.Name = "ListViewGroup1"
        ListViewGroup2.Header = "ListViewGroup"
        ListViewGroup2.Name = "ListViewGroup2"
        Me.lvwDatiGiàApprovati.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup1, ListViewGroup2})
        Me.lvwDatiGiàApprovati.GruppoSelezionato = Nothing
        Me.lvwDatiGiàApprovati.HideSelection = False
        Me.lvwDatiGiàApprovati.IndiciColonneFisse = ""
        Me.lvwDatiGiàApprovati.IndiciColonneMobili = "1"
        Me.lvwDatiGiàApprovati.ListaModelliGruppi = CType(resources.GetObject("lvwDatiGiàApprovati.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwDatiGiàApprovati.Location = New System.Drawing.Point(19, 42)
        Me.lvwDatiGiàApprovati.MultiSelect = False
        Me.lvwDatiGiàApprovati.Name = "lvwDatiGiàApprovati"
        Me.lvwDatiGiàApprovati.Nascondi = False
        Me.lvwDatiGiàApprovati.NomeDettagliDaMostrare = Nothing
        Me.lvwDatiGiàApprovati.NumeroCaratteriIndentazione = 3
        Me.lvwDatiGiàApprovati.NumeroColonnaNomeProcedura = 1
        Me.lvwDatiGiàApprovati.NumeroColonneFisse = 0
        Me.lvwDatiGiàApprovati.OrdinamentoSuColumnClick = True
        Me.lvwDatiGiàApprovati.ProteggiDati = True
        Me.lvwDatiGiàApprovati.PuòAggiungere = False
        Me.lvwDatiGiàApprovati.PuòEliminare = False
        Me.lvwDatiGiàApprovati.PuòModificare = False
        Me.lvwDatiGiàApprovati.SalvaStatoControllo = True
        Me.lvwDatiGiàApprovati.Size = New System.Drawing.Size(892, 294)
        Me.lvwDatiGiàApprovati.TabIndex = 398
        Me.lvwDatiGiàApprovati.Tag = "GiàApprovati"
        Me.lvwDatiGiàApprovati.UseCompatibleStateImageBehavior = False
        Me.lvwDatiGiàApprovati.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = ""
        Me.ColumnHeader5.Width = 29
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Tag = "Calc_RiferimentoPadre_LVW"
        Me.ColumnHeader6.Text = "Riferimento"
        Me.ColumnHeader6.Width = 341
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Tag = "Calc_Data"
        Me.ColumnHeader7.Text = "Data"
        Me.ColumnHeader7.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader7.Width = 70
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Tag = "Calc_Ora"
        Me.ColumnHeader8.Text = "Ora"
        Me.ColumnHeader8.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Tag = "Calc_Operazione"
        Me.ColumnHeader9.Text = "Operazione"
        Me.ColumnHeader9.Width = 80
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Tag = "Calc_RiferimentoOggetto"
        Me.ColumnHeader10.Text = "Descrizione"
        Me.ColumnHeader10.Width = 260
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmdDaApprovare, Me.cmdGiàApprovati})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(952, 25)
        Me.ToolStrip1.TabIndex = 396
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'cmdDaApprovare
        '
        Me.cmdDaApprovare.Image = My.Resources.Resources.Lvw_Warning16
        Me.cmdDaApprovare.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdDaApprovare.Name = "cmdDaApprovare"
        Me.cmdDaApprovare.Size = New System.Drawing.Size(67, 22)
        Me.cmdDaApprovare.Text = "????????"
        '
        'cmdGiàApprovati
        '
        Me.cmdGiàApprovati.Image = My.Resources.Resources.Ok16
        Me.cmdGiàApprovati.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdGiàApprovati.Name = "cmdGiàApprovati"
        Me.cmdGiàApprovati.Size = New System.Drawing.Size(67, 22)
        Me.cmdGiàApprovati.Text = "????????"
        '
        'frmGecoonline_DatiRicevuti
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(952, 595)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmGecoonline_DatiRicevuti"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmGecoonline_DatiRicevuti"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.MsBottomPanel.PerformLayout()
        Me.pnlDatiRicevutiDaApprovare.ResumeLayout(False)
        Me.pnlDatiRicevutiDaApprovare.PerformLayout()
        Me.mnuLvwDaApprovare.ResumeLayout(False)
        Me.pnlDatiRicevutiGiàApprovati.ResumeLayout(False)
        Me.pnlDatiRicevutiGiàApprovati.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents pnlDatiRicevutiDaApprovare As MSControls.MsPanel
    Friend WithEvents lvwDatiDaApprovare As MSControls.MSListView
    Friend WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdIgnoraDatoRicevuto As MSControls.MSButton
    Friend WithEvents cmdApprovaDatoRicevuto As MSControls.MSButton
    Friend WithEvents cmdNessunDatoRicevutoDaApprovare As MSControls.MSButton
    Friend WithEvents cmdTuttiDatiRicevutiDaApprovare As MSControls.MSButton
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents mnuLvwDaApprovare As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAllegato_Mostra As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllegato_Scarica As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMostraPadre As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllegato_Separatore As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pnlDatiRicevutiGiàApprovati As MSControls.MsPanel
    Friend WithEvents lvwDatiGiàApprovati As MSControls.MSListView
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents cmdDaApprovare As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdGiàApprovati As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuSelezionaInterventiConclusivi As System.Windows.Forms.ToolStripMenuItem
End Class
