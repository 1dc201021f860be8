<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMAV_Teste
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMAV_Teste))
        Dim ListViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ListViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("ListViewGroup", System.Windows.Forms.HorizontalAlignment.Left)
        Me.MsLeftPanel = New MSControls.MSLeftPanel()
        Me.MsPanel8 = New MSControls.MsPanel()
        Me.cmdImportaFlusso = New MSControls.MSButton()
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.MsButton2 = New MSControls.MSButton()
        Me.MsButton1 = New MSControls.MSButton()
        Me.MsPanel1 = New MSControls.MsPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmdAnnullaDal = New MSControls.MSButton()
        Me.dtpAl = New MSControls.MSDateTimePicker()
        Me.dtpDal = New MSControls.MSDateTimePicker()
        Me.cmdAnnullaAl = New MSControls.MSButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdCondominio = New MSControls.MSButton()
        Me.txtCodCond = New MSControls.MSTextBox()
        Me.cmdAnnullaCodCond = New MSControls.MSButton()
        Me.optDataCreazione = New MSControls.MsRadioButton()
        Me.optTipo = New MSControls.MsRadioButton()
        Me.pnlElenco = New MSControls.MsPanel()
        Me.optDataModifica = New MSControls.MsRadioButton()
        Me.lvwElenco = New MSControls.MSListView()
        Me.ColumnHeader0 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader()
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.cmdVerificaMavDoppi = New MSControls.MSButton()
        Me.MsLeftPanel.SuspendLayout()
        Me.MsPanel8.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.MsPanel1.SuspendLayout()
        Me.pnlElenco.SuspendLayout()
        Me.MsBottomPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'MsLeftPanel
        '
        Me.MsLeftPanel.BackColorGradient1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsLeftPanel.BackColorGradient2 = System.Drawing.SystemColors.Window
        Me.MsLeftPanel.Controls.Add(Me.MsPanel8)
        Me.MsLeftPanel.Controls.Add(Me.MsPanel2)
        Me.MsLeftPanel.Controls.Add(Me.MsPanel1)
        Me.MsLeftPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.MsLeftPanel.GradientIntensity = 80.0!
        Me.MsLeftPanel.GradientPercentPosition = 5.0!
        Me.MsLeftPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.Horizontal
        Me.MsLeftPanel.Location = New System.Drawing.Point(0, 0)
        Me.MsLeftPanel.Name = "MsLeftPanel"
        Me.MsLeftPanel.SalvaStatoControllo = False
        Me.MsLeftPanel.Size = New System.Drawing.Size(222, 552)
        Me.MsLeftPanel.TabIndex = 66
        '
        'MsPanel8
        '
        Me.MsPanel8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel8.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel8.BackgroundImage = CType(resources.GetObject("MsPanel8.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel8.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel8.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel8.Controls.Add(Me.cmdVerificaMavDoppi)
        Me.MsPanel8.Controls.Add(Me.cmdImportaFlusso)
        Me.MsPanel8.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel8.Location = New System.Drawing.Point(7, 292)
        Me.MsPanel8.Logo = Global.TalleRio.My.Resources.Resources.Strumenti32
        Me.MsPanel8.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel8.MostraLogo = True
        Me.MsPanel8.Name = "MsPanel8"
        Me.MsPanel8.SalvaStatoControllo = False
        Me.MsPanel8.Size = New System.Drawing.Size(209, 115)
        Me.MsPanel8.TabIndex = 5
        Me.MsPanel8.Titolo = "Strumenti"
        Me.MsPanel8.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel8.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdImportaFlusso
        '
        Me.cmdImportaFlusso.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdImportaFlusso.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdImportaFlusso.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdImportaFlusso.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdImportaFlusso.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdImportaFlusso.FlatAppearance.BorderSize = 0
        Me.cmdImportaFlusso.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdImportaFlusso.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdImportaFlusso.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdImportaFlusso.Image = Global.TalleRio.My.Resources.Resources.Movimento16
        Me.cmdImportaFlusso.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdImportaFlusso.Location = New System.Drawing.Point(30, 44)
        Me.cmdImportaFlusso.Name = "cmdImportaFlusso"
        Me.cmdImportaFlusso.Nascondi = False
        Me.cmdImportaFlusso.Size = New System.Drawing.Size(146, 23)
        Me.cmdImportaFlusso.TabIndex = 376
        Me.cmdImportaFlusso.Tag = ""
        Me.cmdImportaFlusso.Text = "  Importa flusso"
        Me.cmdImportaFlusso.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdImportaFlusso.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdImportaFlusso.UseVisualStyleBackColor = True
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = CType(resources.GetObject("MsPanel2.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.MsButton2)
        Me.MsPanel2.Controls.Add(Me.MsButton1)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(7, 165)
        Me.MsPanel2.Logo = Global.TalleRio.My.Resources.Resources.InvioBollettino32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(209, 121)
        Me.MsPanel2.TabIndex = 1
        Me.MsPanel2.Tag = "Main"
        Me.MsPanel2.Titolo = "Flusso MAV"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'MsButton2
        '
        Me.MsButton2.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.MsButton2.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.MsButton2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsButton2.Cursor = System.Windows.Forms.Cursors.Default
        Me.MsButton2.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.MsButton2.FlatAppearance.BorderSize = 0
        Me.MsButton2.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.MsButton2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.MsButton2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MsButton2.Image = Global.TalleRio.My.Resources.Resources.Dettagli16_1
        Me.MsButton2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MsButton2.Location = New System.Drawing.Point(35, 48)
        Me.MsButton2.Name = "MsButton2"
        Me.MsButton2.Nascondi = False
        Me.MsButton2.Size = New System.Drawing.Size(98, 23)
        Me.MsButton2.TabIndex = 1
        Me.MsButton2.Tag = "Modifica"
        Me.MsButton2.Text = "  Modifica"
        Me.MsButton2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MsButton2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.MsButton2.UseVisualStyleBackColor = True
        '
        'MsButton1
        '
        Me.MsButton1.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.MsButton1.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.MsButton1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsButton1.Cursor = System.Windows.Forms.Cursors.Default
        Me.MsButton1.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.MsButton1.FlatAppearance.BorderSize = 0
        Me.MsButton1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.MsButton1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.MsButton1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MsButton1.Image = Global.TalleRio.My.Resources.Resources.Elimina16
        Me.MsButton1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MsButton1.Location = New System.Drawing.Point(35, 77)
        Me.MsButton1.Name = "MsButton1"
        Me.MsButton1.Nascondi = False
        Me.MsButton1.Size = New System.Drawing.Size(98, 23)
        Me.MsButton1.TabIndex = 2
        Me.MsButton1.Tag = "Elimina"
        Me.MsButton1.Text = "  Elimina"
        Me.MsButton1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MsButton1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.MsButton1.UseVisualStyleBackColor = True
        '
        'MsPanel1
        '
        Me.MsPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel1.BackgroundImage = CType(resources.GetObject("MsPanel1.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.Controls.Add(Me.Label1)
        Me.MsPanel1.Controls.Add(Me.Label4)
        Me.MsPanel1.Controls.Add(Me.Label5)
        Me.MsPanel1.Controls.Add(Me.cmdAnnullaDal)
        Me.MsPanel1.Controls.Add(Me.dtpAl)
        Me.MsPanel1.Controls.Add(Me.dtpDal)
        Me.MsPanel1.Controls.Add(Me.cmdAnnullaAl)
        Me.MsPanel1.Controls.Add(Me.Label2)
        Me.MsPanel1.Controls.Add(Me.cmdCondominio)
        Me.MsPanel1.Controls.Add(Me.txtCodCond)
        Me.MsPanel1.Controls.Add(Me.cmdAnnullaCodCond)
        Me.MsPanel1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel1.Location = New System.Drawing.Point(7, 9)
        Me.MsPanel1.Logo = Global.TalleRio.My.Resources.Resources.Cerca2_32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(209, 150)
        Me.MsPanel1.TabIndex = 0
        Me.MsPanel1.Titolo = "Ricerca"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 121)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(15, 13)
        Me.Label1.TabIndex = 427
        Me.Label1.Text = "al"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 74)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 426
        Me.Label4.Text = "Periodo MAV "
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 95)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(21, 13)
        Me.Label5.TabIndex = 425
        Me.Label5.Text = "dal"
        '
        'cmdAnnullaDal
        '
        Me.cmdAnnullaDal.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaDal.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaDal.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaDal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaDal.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaDal.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaDal.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaDal.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaDal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaDal.Image = Global.TalleRio.My.Resources.Resources.Reset16
        Me.cmdAnnullaDal.Location = New System.Drawing.Point(139, 90)
        Me.cmdAnnullaDal.Name = "cmdAnnullaDal"
        Me.cmdAnnullaDal.Nascondi = False
        Me.cmdAnnullaDal.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaDal.TabIndex = 421
        Me.cmdAnnullaDal.Tag = ""
        Me.cmdAnnullaDal.UseVisualStyleBackColor = True
        '
        'dtpAl
        '
        Me.dtpAl.BackColor = System.Drawing.Color.Transparent
        Me.dtpAl.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpAl.Formato = "dd/MM/yyyy"
        Me.dtpAl.Location = New System.Drawing.Point(37, 119)
        Me.dtpAl.Mask = "00/00/0000"
        Me.dtpAl.Name = "dtpAl"
        Me.dtpAl.Nascondi = False
        Me.dtpAl.PromptChar = "_"
        Me.dtpAl.SalvaStatoControllo = False
        Me.dtpAl.SelezionaTestoSuFocus = True
        Me.dtpAl.Size = New System.Drawing.Size(97, 20)
        Me.dtpAl.TabIndex = 424
        Me.dtpAl.Tag = "Data_Fine"
        Me.dtpAl.TipoDato = CType(0, MSControls.MSDateTimePicker.eMSDT_Tipo)
        Me.dtpAl.Value = ""
        '
        'dtpDal
        '
        Me.dtpDal.BackColor = System.Drawing.Color.Transparent
        Me.dtpDal.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDal.Formato = "dd/MM/yyyy"
        Me.dtpDal.Location = New System.Drawing.Point(37, 93)
        Me.dtpDal.Mask = "00/00/0000"
        Me.dtpDal.Name = "dtpDal"
        Me.dtpDal.Nascondi = False
        Me.dtpDal.PromptChar = "_"
        Me.dtpDal.SalvaStatoControllo = False
        Me.dtpDal.SelezionaTestoSuFocus = True
        Me.dtpDal.Size = New System.Drawing.Size(96, 20)
        Me.dtpDal.TabIndex = 423
        Me.dtpDal.Tag = "Data_Inizio"
        Me.dtpDal.TipoDato = CType(0, MSControls.MSDateTimePicker.eMSDT_Tipo)
        Me.dtpDal.Value = ""
        '
        'cmdAnnullaAl
        '
        Me.cmdAnnullaAl.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaAl.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaAl.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaAl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaAl.Enabled = False
        Me.cmdAnnullaAl.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaAl.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaAl.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaAl.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaAl.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaAl.Image = Global.TalleRio.My.Resources.Resources.Reset16
        Me.cmdAnnullaAl.Location = New System.Drawing.Point(139, 116)
        Me.cmdAnnullaAl.Name = "cmdAnnullaAl"
        Me.cmdAnnullaAl.Nascondi = False
        Me.cmdAnnullaAl.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaAl.TabIndex = 422
        Me.cmdAnnullaAl.Tag = ""
        Me.cmdAnnullaAl.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 13)
        Me.Label2.TabIndex = 289
        Me.Label2.Text = "Condominio"
        '
        'cmdCondominio
        '
        Me.cmdCondominio.BackColor = System.Drawing.Color.Transparent
        Me.cmdCondominio.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick_16
        Me.cmdCondominio.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover_16
        Me.cmdCondominio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCondominio.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCondominio.FlatAppearance.BorderSize = 0
        Me.cmdCondominio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdCondominio.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCondominio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCondominio.Image = Global.TalleRio.My.Resources.Resources.Trova1_16
        Me.cmdCondominio.Location = New System.Drawing.Point(84, 42)
        Me.cmdCondominio.Name = "cmdCondominio"
        Me.cmdCondominio.Nascondi = False
        Me.cmdCondominio.Size = New System.Drawing.Size(19, 18)
        Me.cmdCondominio.TabIndex = 0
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
        Me.txtCodCond.Location = New System.Drawing.Point(109, 42)
        Me.txtCodCond.Name = "txtCodCond"
        Me.txtCodCond.Nascondi = False
        Me.txtCodCond.NumeroDecimali = 0
        Me.txtCodCond.SalvaStatoControllo = False
        Me.txtCodCond.SelezionaTestoSuFocus = True
        Me.txtCodCond.SimboloMigliaia = True
        Me.txtCodCond.Size = New System.Drawing.Size(56, 20)
        Me.txtCodCond.TabIndex = 1
        Me.txtCodCond.TipoDato = CType(0, MSControls.MSTextBox.eMSTestBox_Tipo)
        '
        'cmdAnnullaCodCond
        '
        Me.cmdAnnullaCodCond.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaCodCond.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaCodCond.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaCodCond.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAnnullaCodCond.Enabled = False
        Me.cmdAnnullaCodCond.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaCodCond.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaCodCond.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaCodCond.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaCodCond.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaCodCond.Image = Global.TalleRio.My.Resources.Resources.Reset16
        Me.cmdAnnullaCodCond.Location = New System.Drawing.Point(171, 40)
        Me.cmdAnnullaCodCond.Name = "cmdAnnullaCodCond"
        Me.cmdAnnullaCodCond.Nascondi = False
        Me.cmdAnnullaCodCond.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaCodCond.TabIndex = 2
        Me.cmdAnnullaCodCond.Tag = ""
        Me.cmdAnnullaCodCond.UseVisualStyleBackColor = True
        '
        'optDataCreazione
        '
        Me.optDataCreazione.AutoSize = True
        Me.optDataCreazione.Location = New System.Drawing.Point(195, 43)
        Me.optDataCreazione.Name = "optDataCreazione"
        Me.optDataCreazione.Nascondi = False
        Me.optDataCreazione.SalvaStatoControllo = False
        Me.optDataCreazione.Size = New System.Drawing.Size(151, 17)
        Me.optDataCreazione.TabIndex = 377
        Me.optDataCreazione.Text = "Raggruppa data creazione"
        Me.optDataCreazione.UseVisualStyleBackColor = True
        '
        'optTipo
        '
        Me.optTipo.AutoSize = True
        Me.optTipo.Location = New System.Drawing.Point(352, 43)
        Me.optTipo.Name = "optTipo"
        Me.optTipo.Nascondi = False
        Me.optTipo.SalvaStatoControllo = False
        Me.optTipo.Size = New System.Drawing.Size(116, 17)
        Me.optTipo.TabIndex = 376
        Me.optTipo.Text = "Raggruppa per tipo"
        Me.optTipo.UseVisualStyleBackColor = True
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
        Me.pnlElenco.Controls.Add(Me.optDataModifica)
        Me.pnlElenco.Controls.Add(Me.optDataCreazione)
        Me.pnlElenco.Controls.Add(Me.optTipo)
        Me.pnlElenco.Controls.Add(Me.lvwElenco)
        Me.pnlElenco.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlElenco.Location = New System.Drawing.Point(6, 6)
        Me.pnlElenco.Logo = Global.TalleRio.My.Resources.Resources.InvioBollettino32
        Me.pnlElenco.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlElenco.MostraLogo = True
        Me.pnlElenco.Name = "pnlElenco"
        Me.pnlElenco.SalvaStatoControllo = False
        Me.pnlElenco.Size = New System.Drawing.Size(629, 472)
        Me.pnlElenco.TabIndex = 263
        Me.pnlElenco.Titolo = "Elenco flussi MAV"
        Me.pnlElenco.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlElenco.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'optDataModifica
        '
        Me.optDataModifica.AutoSize = True
        Me.optDataModifica.Checked = True
        Me.optDataModifica.Location = New System.Drawing.Point(12, 43)
        Me.optDataModifica.Name = "optDataModifica"
        Me.optDataModifica.Nascondi = False
        Me.optDataModifica.SalvaStatoControllo = False
        Me.optDataModifica.Size = New System.Drawing.Size(173, 17)
        Me.optDataModifica.TabIndex = 378
        Me.optDataModifica.TabStop = True
        Me.optDataModifica.Text = "Raggruppa per data di modifica"
        Me.optDataModifica.UseVisualStyleBackColor = True
        '
        'lvwElenco
        '
        Me.lvwElenco.AbilitaGestioneColonne = True
        Me.lvwElenco.AllowColumnReorder = True
        Me.lvwElenco.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwElenco.AttivaModificaVeloce = False
        Me.lvwElenco.AutoRefreshAltriControlli = False
        Me.lvwElenco.ChiaveSpostamento = False
        Me.lvwElenco.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader0, Me.ColumnHeader4, Me.ColumnHeader3, Me.ColumnHeader2, Me.ColumnHeader1, Me.ColumnHeader8})
        Me.lvwElenco.FullRowSelect = True
        Me.lvwElenco.GridLines = True
        ListViewGroup1.Header = "ListViewGroup"
        ListViewGroup1.Name = "ListViewGroup1"
        ListViewGroup2.Header = "ListViewGroup"
        ListViewGroup2.Name = "ListViewGroup2"
        Me.lvwElenco.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup1, ListViewGroup2})
        Me.lvwElenco.GruppoSelezionato = Nothing
        Me.lvwElenco.HideSelection = False
        Me.lvwElenco.IndiciColonneFisse = ""
        Me.lvwElenco.IndiciColonneMobili = "3,5"
        Me.lvwElenco.ListaModelliGruppi = CType(resources.GetObject("lvwElenco.ListaModelliGruppi"), MSControls.MSGroupModelCollection)
        Me.lvwElenco.Location = New System.Drawing.Point(3, 66)
        Me.lvwElenco.MultiSelect = False
        Me.lvwElenco.Name = "lvwElenco"
        Me.lvwElenco.Nascondi = False
        Me.lvwElenco.NomeDettagliDaMostrare = Nothing
        Me.lvwElenco.NumeroCaratteriIndentazione = 3
        Me.lvwElenco.NumeroColonnaNomeProcedura = 1
        Me.lvwElenco.NumeroColonneFisse = 1
        Me.lvwElenco.OrdinamentoSuColumnClick = True
        Me.lvwElenco.ProteggiDati = False
        Me.lvwElenco.PuòAggiungere = True
        Me.lvwElenco.PuòEliminare = True
        Me.lvwElenco.PuòModificare = True
        Me.lvwElenco.SalvaStatoControllo = True
        Me.lvwElenco.Size = New System.Drawing.Size(606, 391)
        Me.lvwElenco.TabIndex = 0
        Me.lvwElenco.Tag = "Main"
        Me.lvwElenco.UseCompatibleStateImageBehavior = False
        Me.lvwElenco.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader0
        '
        Me.ColumnHeader0.Text = ""
        Me.ColumnHeader0.Width = 20
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Tag = "Data_Agg"
        Me.ColumnHeader4.Text = "Modificato il"
        Me.ColumnHeader4.Width = 70
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Tag = "Data_Creazione"
        Me.ColumnHeader3.Text = "Creato il"
        Me.ColumnHeader3.Width = 70
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Tag = "Calc_CodiceNomeCondominio"
        Me.ColumnHeader2.Text = "Condominio"
        Me.ColumnHeader2.Width = 194
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = "Id_Tipo|Descrizione"
        Me.ColumnHeader1.Text = "Tipo"
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Tag = "Sys_Short_Desc"
        Me.ColumnHeader8.Text = "Descrizione"
        Me.ColumnHeader8.Width = 153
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
        Me.MsTopPanel.Location = New System.Drawing.Point(222, 0)
        Me.MsTopPanel.Logo = Global.TalleRio.My.Resources.Resources.InvioBollettino48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(647, 69)
        Me.MsTopPanel.SottoTitolo = "????????????????????"
        Me.MsTopPanel.TabIndex = 268
        Me.MsTopPanel.Titolo = "?????????"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColor = System.Drawing.Color.Transparent
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlElenco)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 10.0!
        Me.MsBottomPanel.GradientPercentPosition = 90.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(222, 69)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(647, 483)
        Me.MsBottomPanel.TabIndex = 269
        '
        'cmdVerificaMavDoppi
        '
        Me.cmdVerificaMavDoppi.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdVerificaMavDoppi.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdVerificaMavDoppi.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdVerificaMavDoppi.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdVerificaMavDoppi.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdVerificaMavDoppi.FlatAppearance.BorderSize = 0
        Me.cmdVerificaMavDoppi.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdVerificaMavDoppi.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdVerificaMavDoppi.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdVerificaMavDoppi.Image = Global.TalleRio.My.Resources.Resources.Verifica16
        Me.cmdVerificaMavDoppi.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVerificaMavDoppi.Location = New System.Drawing.Point(30, 73)
        Me.cmdVerificaMavDoppi.Name = "cmdVerificaMavDoppi"
        Me.cmdVerificaMavDoppi.Nascondi = False
        Me.cmdVerificaMavDoppi.Size = New System.Drawing.Size(146, 23)
        Me.cmdVerificaMavDoppi.TabIndex = 377
        Me.cmdVerificaMavDoppi.Tag = ""
        Me.cmdVerificaMavDoppi.Text = "  Verifica MAV incassati"
        Me.cmdVerificaMavDoppi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVerificaMavDoppi.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdVerificaMavDoppi.UseVisualStyleBackColor = True
        Me.cmdVerificaMavDoppi.Visible = False
        '
        'frmMAV_Teste
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(869, 552)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.Controls.Add(Me.MsLeftPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmMAV_Teste"
        Me.Text = "frmMAV_Teste"
        Me.MsLeftPanel.ResumeLayout(False)
        Me.MsPanel8.ResumeLayout(False)
        Me.MsPanel8.PerformLayout()
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.MsPanel1.ResumeLayout(False)
        Me.MsPanel1.PerformLayout()
        Me.pnlElenco.ResumeLayout(False)
        Me.pnlElenco.PerformLayout()
        Me.MsBottomPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsLeftPanel As MSControls.MSLeftPanel
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents MsButton1 As MSControls.MSButton
    Friend WithEvents MsButton2 As MSControls.MSButton
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdCondominio As MSControls.MSButton
    Friend WithEvents txtCodCond As MSControls.MSTextBox
    Friend WithEvents cmdAnnullaCodCond As MSControls.MSButton
    Friend WithEvents pnlElenco As MSControls.MsPanel
    Friend WithEvents lvwElenco As MSControls.MSListView
    Friend WithEvents ColumnHeader0 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents MsPanel8 As MSControls.MsPanel
    Friend WithEvents cmdImportaFlusso As MSControls.MSButton
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents optDataCreazione As MSControls.MsRadioButton
    Friend WithEvents optTipo As MSControls.MsRadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaDal As MSControls.MSButton
    Friend WithEvents dtpAl As MSControls.MSDateTimePicker
    Friend WithEvents dtpDal As MSControls.MSDateTimePicker
    Friend WithEvents cmdAnnullaAl As MSControls.MSButton
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents optDataModifica As MSControls.MsRadioButton
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdVerificaMavDoppi As MSControls.MSButton
End Class
