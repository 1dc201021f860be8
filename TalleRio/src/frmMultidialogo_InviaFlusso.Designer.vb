<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMultidialogo_InviaFlusso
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMultidialogo_InviaFlusso))
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.pnlParametriEmail = New MSControls.MsPanel()
        Me.chkPEC = New MSControls.MsCheckBox()
        Me.pnlParametriSMS = New MSControls.MsPanel()
        Me.cmdLoginSMS = New MSControls.MSButton()
        Me.pnlAliasSMS = New System.Windows.Forms.Panel()
        Me.cmbAliasSMS = New MSControls.MSComboBox(Me.components)
        Me.lblAliasSMS = New System.Windows.Forms.Label()
        Me.cmdAliasSMS = New MSControls.MSButton()
        Me.cmdAnnullaAlias = New MSControls.MSButton()
        Me.pnlNumeroSMS = New System.Windows.Forms.Panel()
        Me.cmbNumeroSMS = New MSControls.MSComboBox(Me.components)
        Me.cmdAnnullaNumeroSMS = New MSControls.MSButton()
        Me.lblNumeroSMS = New System.Windows.Forms.Label()
        Me.cmdInfoNumeroSMS = New MSControls.MSButton()
        Me.cmbTipoSMS = New MSControls.MSComboBox(Me.components)
        Me.Label7 = New System.Windows.Forms.Label()
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.lblNotaDataInvio = New System.Windows.Forms.Label()
        Me.cmdInfoConfermaInvio = New MSControls.MSButton()
        Me.chkRequestPreview = New MSControls.MsCheckBox()
        Me.txtTimeoutInvio = New MSControls.MSTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtMemo = New MSControls.MSTextBox()
        Me.lblDataInvio = New System.Windows.Forms.Label()
        Me.dtpDeliveryTime = New MSControls.MSDateTimePicker()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.pnlCreditoResiduo = New MSControls.MsPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdSitoMultidialogo1 = New MSControls.MSButton()
        Me.lblCreditoResiduo = New System.Windows.Forms.Label()
        Me.cmdRicarica = New MSControls.MSButton()
        Me.cmdAttivaCondominio = New MSControls.MSButton()
        Me.pnlParametriPosta = New MSControls.MsPanel()
        Me.cmdAnnullaLogoBusta = New MSControls.MSButton()
        Me.cmbLogoBusta = New MSControls.MSComboBox(Me.components)
        Me.lblLogoBusta = New System.Windows.Forms.Label()
        Me.chkFastDelivery = New MSControls.MsCheckBox()
        Me.cmbVector = New MSControls.MSComboBox(Me.components)
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmdInfoParametriStampa = New MSControls.MSButton()
        Me.MsCheckBox2 = New MSControls.MsCheckBox()
        Me.cmbDeliveryType = New MSControls.MSComboBox(Me.components)
        Me.cmbPage_Mode = New MSControls.MSComboBox(Me.components)
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbPrintColor = New MSControls.MSComboBox(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdRefreshDatiUtenteMD = New MSControls.MSButton()
        Me.cmdSitoMultidialogo2 = New MSControls.MSButton()
        Me.chkIgnoraDataAllegati = New MSControls.MsCheckBox()
        Me.cmdOK = New MSControls.MSButton()
        Me.pnlAddebito = New MSControls.MsPanel()
        Me.pnlFatturazione = New System.Windows.Forms.Panel()
        Me.cmdInfoFatturazione = New MSControls.MSButton()
        Me.lblFatturazione = New System.Windows.Forms.Label()
        Me.cmbFatturazione = New MSControls.MSComboBox(Me.components)
        Me.lblUtente = New System.Windows.Forms.Label()
        Me.lblNomeEsercizio = New System.Windows.Forms.Label()
        Me.lblEsercizio = New System.Windows.Forms.Label()
        Me.optAddebitaStudio = New System.Windows.Forms.RadioButton()
        Me.optAddebitaCondominio = New System.Windows.Forms.RadioButton()
        Me.MsBottomPanel.SuspendLayout()
        Me.pnlParametriEmail.SuspendLayout()
        Me.pnlParametriSMS.SuspendLayout()
        Me.pnlAliasSMS.SuspendLayout()
        Me.pnlNumeroSMS.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.pnlCreditoResiduo.SuspendLayout()
        Me.pnlParametriPosta.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.pnlAddebito.SuspendLayout()
        Me.pnlFatturazione.SuspendLayout()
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
        Me.MsTopPanel.Logo = My.Resources.Resources.Postalizzazione48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(967, 64)
        Me.MsTopPanel.SottoTitolo = "Sottotitolo"
        Me.MsTopPanel.TabIndex = 61
        Me.MsTopPanel.Titolo = "Titolo"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientInactiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlParametriEmail)
        Me.MsBottomPanel.Controls.Add(Me.pnlParametriSMS)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel2)
        Me.MsBottomPanel.Controls.Add(Me.pnlCreditoResiduo)
        Me.MsBottomPanel.Controls.Add(Me.pnlParametriPosta)
        Me.MsBottomPanel.Controls.Add(Me.Panel1)
        Me.MsBottomPanel.Controls.Add(Me.pnlAddebito)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5.0!
        Me.MsBottomPanel.GradientPercentPosition = 80.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 64)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(967, 550)
        Me.MsBottomPanel.TabIndex = 62
        '
        'pnlParametriEmail
        '
        Me.pnlParametriEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlParametriEmail.BackColor = System.Drawing.Color.Transparent
        Me.pnlParametriEmail.BackgroundImage = CType(resources.GetObject("pnlParametriEmail.BackgroundImage"), System.Drawing.Image)
        Me.pnlParametriEmail.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlParametriEmail.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlParametriEmail.Controls.Add(Me.chkPEC)
        Me.pnlParametriEmail.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlParametriEmail.Location = New System.Drawing.Point(332, 163)
        Me.pnlParametriEmail.Logo = My.Resources.Resources.Email2_32
        Me.pnlParametriEmail.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlParametriEmail.MostraLogo = True
        Me.pnlParametriEmail.Name = "pnlParametriEmail"
        Me.pnlParametriEmail.SalvaStatoControllo = False
        Me.pnlParametriEmail.Size = New System.Drawing.Size(311, 238)
        Me.pnlParametriEmail.TabIndex = 3
        Me.pnlParametriEmail.Titolo = "Opzioni di invio EMAIL"
        Me.pnlParametriEmail.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlParametriEmail.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkPEC
        '
        Me.chkPEC.AutoSize = True
        Me.chkPEC.Checked = True
        Me.chkPEC.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPEC.Location = New System.Drawing.Point(43, 46)
        Me.chkPEC.Name = "chkPEC"
        Me.chkPEC.Nascondi = False
        Me.chkPEC.SalvaStatoControllo = False
        Me.chkPEC.Size = New System.Drawing.Size(107, 17)
        Me.chkPEC.TabIndex = 0
        Me.chkPEC.Tag = "Usa_PEC"
        Me.chkPEC.Text = "Invia tramite PEC"
        Me.chkPEC.UseVisualStyleBackColor = True
        '
        'pnlParametriSMS
        '
        Me.pnlParametriSMS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlParametriSMS.BackColor = System.Drawing.Color.Transparent
        Me.pnlParametriSMS.BackgroundImage = CType(resources.GetObject("pnlParametriSMS.BackgroundImage"), System.Drawing.Image)
        Me.pnlParametriSMS.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlParametriSMS.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlParametriSMS.Controls.Add(Me.cmdLoginSMS)
        Me.pnlParametriSMS.Controls.Add(Me.pnlAliasSMS)
        Me.pnlParametriSMS.Controls.Add(Me.pnlNumeroSMS)
        Me.pnlParametriSMS.Controls.Add(Me.cmbTipoSMS)
        Me.pnlParametriSMS.Controls.Add(Me.Label7)
        Me.pnlParametriSMS.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlParametriSMS.Location = New System.Drawing.Point(649, 163)
        Me.pnlParametriSMS.Logo = My.Resources.Resources.Sms32
        Me.pnlParametriSMS.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlParametriSMS.MostraLogo = True
        Me.pnlParametriSMS.Name = "pnlParametriSMS"
        Me.pnlParametriSMS.SalvaStatoControllo = False
        Me.pnlParametriSMS.Size = New System.Drawing.Size(306, 238)
        Me.pnlParametriSMS.TabIndex = 4
        Me.pnlParametriSMS.Titolo = "Opzioni di invio SMS"
        Me.pnlParametriSMS.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlParametriSMS.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdLoginSMS
        '
        Me.cmdLoginSMS.BackColor = System.Drawing.Color.Transparent
        Me.cmdLoginSMS.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdLoginSMS.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdLoginSMS.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdLoginSMS.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdLoginSMS.FlatAppearance.BorderSize = 0
        Me.cmdLoginSMS.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdLoginSMS.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdLoginSMS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdLoginSMS.Image = My.Resources.Resources.Multidialogo16
        Me.cmdLoginSMS.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdLoginSMS.Location = New System.Drawing.Point(26, 144)
        Me.cmdLoginSMS.Name = "cmdLoginSMS"
        Me.cmdLoginSMS.Nascondi = False
        Me.cmdLoginSMS.Size = New System.Drawing.Size(251, 27)
        Me.cmdLoginSMS.TabIndex = 469
        Me.cmdLoginSMS.Tag = ""
        Me.cmdLoginSMS.Text = "  Accedi al sito per impostare alias e numero"
        Me.cmdLoginSMS.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdLoginSMS.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdLoginSMS.UseVisualStyleBackColor = False
        '
        'pnlAliasSMS
        '
        Me.pnlAliasSMS.Controls.Add(Me.cmbAliasSMS)
        Me.pnlAliasSMS.Controls.Add(Me.lblAliasSMS)
        Me.pnlAliasSMS.Controls.Add(Me.cmdAliasSMS)
        Me.pnlAliasSMS.Controls.Add(Me.cmdAnnullaAlias)
        Me.pnlAliasSMS.Location = New System.Drawing.Point(18, 69)
        Me.pnlAliasSMS.Name = "pnlAliasSMS"
        Me.pnlAliasSMS.Size = New System.Drawing.Size(268, 33)
        Me.pnlAliasSMS.TabIndex = 468
        '
        'cmbAliasSMS
        '
        Me.cmbAliasSMS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbAliasSMS.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbAliasSMS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAliasSMS.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbAliasSMS.FormattingEnabled = True
        Me.cmbAliasSMS.Location = New System.Drawing.Point(98, 7)
        Me.cmbAliasSMS.Name = "cmbAliasSMS"
        Me.cmbAliasSMS.Nascondi = False
        Me.cmbAliasSMS.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbAliasSMS.SalvaStatoControllo = False
        Me.cmbAliasSMS.Size = New System.Drawing.Size(109, 21)
        Me.cmbAliasSMS.TabIndex = 459
        Me.cmbAliasSMS.Tag = ""
        '
        'lblAliasSMS
        '
        Me.lblAliasSMS.AutoSize = True
        Me.lblAliasSMS.Location = New System.Drawing.Point(5, 10)
        Me.lblAliasSMS.Name = "lblAliasSMS"
        Me.lblAliasSMS.Size = New System.Drawing.Size(75, 13)
        Me.lblAliasSMS.TabIndex = 460
        Me.lblAliasSMS.Text = "Mittente (alias)"
        '
        'cmdAliasSMS
        '
        Me.cmdAliasSMS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAliasSMS.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAliasSMS.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAliasSMS.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAliasSMS.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAliasSMS.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAliasSMS.FlatAppearance.BorderSize = 0
        Me.cmdAliasSMS.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAliasSMS.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAliasSMS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAliasSMS.Image = My.Resources.Resources.Info16
        Me.cmdAliasSMS.Location = New System.Drawing.Point(239, 5)
        Me.cmdAliasSMS.Name = "cmdAliasSMS"
        Me.cmdAliasSMS.Nascondi = False
        Me.cmdAliasSMS.Size = New System.Drawing.Size(20, 23)
        Me.cmdAliasSMS.TabIndex = 461
        Me.cmdAliasSMS.Tag = ""
        Me.cmdAliasSMS.UseVisualStyleBackColor = True
        '
        'cmdAnnullaAlias
        '
        Me.cmdAnnullaAlias.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaAlias.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaAlias.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaAlias.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaAlias.Enabled = False
        Me.cmdAnnullaAlias.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaAlias.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaAlias.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaAlias.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaAlias.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaAlias.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaAlias.Location = New System.Drawing.Point(213, 5)
        Me.cmdAnnullaAlias.Name = "cmdAnnullaAlias"
        Me.cmdAnnullaAlias.Nascondi = False
        Me.cmdAnnullaAlias.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaAlias.TabIndex = 462
        Me.cmdAnnullaAlias.Tag = ""
        Me.cmdAnnullaAlias.UseVisualStyleBackColor = True
        '
        'pnlNumeroSMS
        '
        Me.pnlNumeroSMS.Controls.Add(Me.cmbNumeroSMS)
        Me.pnlNumeroSMS.Controls.Add(Me.cmdAnnullaNumeroSMS)
        Me.pnlNumeroSMS.Controls.Add(Me.lblNumeroSMS)
        Me.pnlNumeroSMS.Controls.Add(Me.cmdInfoNumeroSMS)
        Me.pnlNumeroSMS.Location = New System.Drawing.Point(18, 105)
        Me.pnlNumeroSMS.Name = "pnlNumeroSMS"
        Me.pnlNumeroSMS.Size = New System.Drawing.Size(268, 33)
        Me.pnlNumeroSMS.TabIndex = 467
        '
        'cmbNumeroSMS
        '
        Me.cmbNumeroSMS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbNumeroSMS.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbNumeroSMS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNumeroSMS.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbNumeroSMS.FormattingEnabled = True
        Me.cmbNumeroSMS.Location = New System.Drawing.Point(98, 6)
        Me.cmbNumeroSMS.Name = "cmbNumeroSMS"
        Me.cmbNumeroSMS.Nascondi = False
        Me.cmbNumeroSMS.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbNumeroSMS.SalvaStatoControllo = False
        Me.cmbNumeroSMS.Size = New System.Drawing.Size(109, 21)
        Me.cmbNumeroSMS.TabIndex = 463
        Me.cmbNumeroSMS.Tag = ""
        '
        'cmdAnnullaNumeroSMS
        '
        Me.cmdAnnullaNumeroSMS.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaNumeroSMS.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaNumeroSMS.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaNumeroSMS.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaNumeroSMS.Enabled = False
        Me.cmdAnnullaNumeroSMS.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaNumeroSMS.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaNumeroSMS.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaNumeroSMS.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaNumeroSMS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaNumeroSMS.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaNumeroSMS.Location = New System.Drawing.Point(213, 4)
        Me.cmdAnnullaNumeroSMS.Name = "cmdAnnullaNumeroSMS"
        Me.cmdAnnullaNumeroSMS.Nascondi = False
        Me.cmdAnnullaNumeroSMS.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaNumeroSMS.TabIndex = 466
        Me.cmdAnnullaNumeroSMS.Tag = ""
        Me.cmdAnnullaNumeroSMS.UseVisualStyleBackColor = True
        '
        'lblNumeroSMS
        '
        Me.lblNumeroSMS.AutoSize = True
        Me.lblNumeroSMS.Location = New System.Drawing.Point(5, 9)
        Me.lblNumeroSMS.Name = "lblNumeroSMS"
        Me.lblNumeroSMS.Size = New System.Drawing.Size(89, 13)
        Me.lblNumeroSMS.TabIndex = 464
        Me.lblNumeroSMS.Text = "Mittente (numero)"
        '
        'cmdInfoNumeroSMS
        '
        Me.cmdInfoNumeroSMS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInfoNumeroSMS.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdInfoNumeroSMS.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdInfoNumeroSMS.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdInfoNumeroSMS.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdInfoNumeroSMS.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdInfoNumeroSMS.FlatAppearance.BorderSize = 0
        Me.cmdInfoNumeroSMS.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdInfoNumeroSMS.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdInfoNumeroSMS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdInfoNumeroSMS.Image = My.Resources.Resources.Info16
        Me.cmdInfoNumeroSMS.Location = New System.Drawing.Point(239, 4)
        Me.cmdInfoNumeroSMS.Name = "cmdInfoNumeroSMS"
        Me.cmdInfoNumeroSMS.Nascondi = False
        Me.cmdInfoNumeroSMS.Size = New System.Drawing.Size(20, 23)
        Me.cmdInfoNumeroSMS.TabIndex = 465
        Me.cmdInfoNumeroSMS.Tag = ""
        Me.cmdInfoNumeroSMS.UseVisualStyleBackColor = True
        '
        'cmbTipoSMS
        '
        Me.cmbTipoSMS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTipoSMS.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbTipoSMS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoSMS.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbTipoSMS.FormattingEnabled = True
        Me.cmbTipoSMS.Location = New System.Drawing.Point(116, 44)
        Me.cmbTipoSMS.Name = "cmbTipoSMS"
        Me.cmbTipoSMS.Nascondi = False
        Me.cmbTipoSMS.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbTipoSMS.SalvaStatoControllo = False
        Me.cmbTipoSMS.Size = New System.Drawing.Size(122, 21)
        Me.cmbTipoSMS.TabIndex = 0
        Me.cmbTipoSMS.Tag = "Delivery_Type_SMS"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(23, 47)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(81, 13)
        Me.Label7.TabIndex = 458
        Me.Label7.Text = "Tipo spedizione"
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = CType(resources.GetObject("MsPanel2.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.lblNotaDataInvio)
        Me.MsPanel2.Controls.Add(Me.cmdInfoConfermaInvio)
        Me.MsPanel2.Controls.Add(Me.chkRequestPreview)
        Me.MsPanel2.Controls.Add(Me.txtTimeoutInvio)
        Me.MsPanel2.Controls.Add(Me.Label2)
        Me.MsPanel2.Controls.Add(Me.txtMemo)
        Me.MsPanel2.Controls.Add(Me.lblDataInvio)
        Me.MsPanel2.Controls.Add(Me.dtpDeliveryTime)
        Me.MsPanel2.Controls.Add(Me.Label6)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(7, 407)
        Me.MsPanel2.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(948, 99)
        Me.MsPanel2.TabIndex = 5
        Me.MsPanel2.Titolo = "Opzioni comuni di invio"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'lblNotaDataInvio
        '
        Me.lblNotaDataInvio.AutoSize = True
        Me.lblNotaDataInvio.BackColor = System.Drawing.Color.Transparent
        Me.lblNotaDataInvio.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNotaDataInvio.Location = New System.Drawing.Point(336, 73)
        Me.lblNotaDataInvio.Name = "lblNotaDataInvio"
        Me.lblNotaDataInvio.Size = New System.Drawing.Size(86, 13)
        Me.lblNotaDataInvio.TabIndex = 484
        Me.lblNotaDataInvio.Text = "lblNotaDataInvio"
        '
        'cmdInfoConfermaInvio
        '
        Me.cmdInfoConfermaInvio.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdInfoConfermaInvio.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdInfoConfermaInvio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdInfoConfermaInvio.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdInfoConfermaInvio.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdInfoConfermaInvio.FlatAppearance.BorderSize = 0
        Me.cmdInfoConfermaInvio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdInfoConfermaInvio.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdInfoConfermaInvio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdInfoConfermaInvio.Image = My.Resources.Resources.Info16
        Me.cmdInfoConfermaInvio.Location = New System.Drawing.Point(479, 33)
        Me.cmdInfoConfermaInvio.Name = "cmdInfoConfermaInvio"
        Me.cmdInfoConfermaInvio.Nascondi = False
        Me.cmdInfoConfermaInvio.Size = New System.Drawing.Size(20, 23)
        Me.cmdInfoConfermaInvio.TabIndex = 483
        Me.cmdInfoConfermaInvio.Tag = ""
        Me.cmdInfoConfermaInvio.UseVisualStyleBackColor = True
        Me.cmdInfoConfermaInvio.Visible = False
        '
        'chkRequestPreview
        '
        Me.chkRequestPreview.AutoSize = True
        Me.chkRequestPreview.Location = New System.Drawing.Point(514, 33)
        Me.chkRequestPreview.Name = "chkRequestPreview"
        Me.chkRequestPreview.Nascondi = False
        Me.chkRequestPreview.SalvaStatoControllo = False
        Me.chkRequestPreview.Size = New System.Drawing.Size(251, 17)
        Me.chkRequestPreview.TabIndex = 482
        Me.chkRequestPreview.Tag = ""
        Me.chkRequestPreview.Text = "Richiedi conferma prima di procedere con l'invio"
        Me.chkRequestPreview.UseVisualStyleBackColor = True
        Me.chkRequestPreview.Visible = False
        '
        'txtTimeoutInvio
        '
        Me.txtTimeoutInvio.AccettaNumeriNegativi = False
        Me.txtTimeoutInvio.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtTimeoutInvio.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtTimeoutInvio.Location = New System.Drawing.Point(642, 50)
        Me.txtTimeoutInvio.Name = "txtTimeoutInvio"
        Me.txtTimeoutInvio.Nascondi = False
        Me.txtTimeoutInvio.NumeroDecimali = 0
        Me.txtTimeoutInvio.SalvaStatoControllo = False
        Me.txtTimeoutInvio.SelezionaTestoSuFocus = True
        Me.txtTimeoutInvio.SimboloMigliaia = True
        Me.txtTimeoutInvio.Size = New System.Drawing.Size(70, 20)
        Me.txtTimeoutInvio.TabIndex = 2
        Me.txtTimeoutInvio.Tag = "API_Timeout_Invio"
        Me.txtTimeoutInvio.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.MSDBL
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(549, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(92, 13)
        Me.Label2.TabIndex = 481
        Me.Label2.Text = "Timeout invio (ms)"
        '
        'txtMemo
        '
        Me.txtMemo.AccettaNumeriNegativi = False
        Me.txtMemo.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtMemo.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtMemo.Location = New System.Drawing.Point(111, 50)
        Me.txtMemo.Name = "txtMemo"
        Me.txtMemo.Nascondi = False
        Me.txtMemo.NumeroDecimali = 2
        Me.txtMemo.SalvaStatoControllo = False
        Me.txtMemo.SelezionaTestoSuFocus = True
        Me.txtMemo.SimboloMigliaia = True
        Me.txtMemo.Size = New System.Drawing.Size(208, 20)
        Me.txtMemo.TabIndex = 0
        Me.txtMemo.Tag = "Memo"
        Me.txtMemo.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.MSSTR
        '
        'lblDataInvio
        '
        Me.lblDataInvio.AutoSize = True
        Me.lblDataInvio.BackColor = System.Drawing.Color.Transparent
        Me.lblDataInvio.Location = New System.Drawing.Point(336, 53)
        Me.lblDataInvio.Name = "lblDataInvio"
        Me.lblDataInvio.Size = New System.Drawing.Size(73, 13)
        Me.lblDataInvio.TabIndex = 480
        Me.lblDataInvio.Text = "Invia il giorno*"
        '
        'dtpDeliveryTime
        '
        Me.dtpDeliveryTime.BackColor = System.Drawing.Color.Transparent
        Me.dtpDeliveryTime.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDeliveryTime.Formato = "dd/MM/yyyy"
        Me.dtpDeliveryTime.Location = New System.Drawing.Point(429, 50)
        Me.dtpDeliveryTime.Mask = "00/00/0000"
        Me.dtpDeliveryTime.Name = "dtpDeliveryTime"
        Me.dtpDeliveryTime.Nascondi = False
        Me.dtpDeliveryTime.PromptChar = Global.Microsoft.VisualBasic.ChrW(95)
        Me.dtpDeliveryTime.SalvaStatoControllo = False
        Me.dtpDeliveryTime.SelezionaTestoSuFocus = True
        Me.dtpDeliveryTime.Size = New System.Drawing.Size(101, 20)
        Me.dtpDeliveryTime.TabIndex = 1
        Me.dtpDeliveryTime.Tag = "Delivery_Time"
        Me.dtpDeliveryTime.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.MSData
        Me.dtpDeliveryTime.Value = ""
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(18, 53)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(87, 13)
        Me.Label6.TabIndex = 474
        Me.Label6.Tag = ""
        Me.Label6.Text = "Descrizione invio"
        '
        'pnlCreditoResiduo
        '
        Me.pnlCreditoResiduo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlCreditoResiduo.BackColor = System.Drawing.Color.Transparent
        Me.pnlCreditoResiduo.BackgroundImage = CType(resources.GetObject("pnlCreditoResiduo.BackgroundImage"), System.Drawing.Image)
        Me.pnlCreditoResiduo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlCreditoResiduo.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlCreditoResiduo.Controls.Add(Me.Label1)
        Me.pnlCreditoResiduo.Controls.Add(Me.cmdSitoMultidialogo1)
        Me.pnlCreditoResiduo.Controls.Add(Me.lblCreditoResiduo)
        Me.pnlCreditoResiduo.Controls.Add(Me.cmdRicarica)
        Me.pnlCreditoResiduo.Controls.Add(Me.cmdAttivaCondominio)
        Me.pnlCreditoResiduo.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlCreditoResiduo.Location = New System.Drawing.Point(500, 6)
        Me.pnlCreditoResiduo.Logo = My.Resources.Resources.Euro32
        Me.pnlCreditoResiduo.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlCreditoResiduo.MostraLogo = True
        Me.pnlCreditoResiduo.Name = "pnlCreditoResiduo"
        Me.pnlCreditoResiduo.SalvaStatoControllo = False
        Me.pnlCreditoResiduo.Size = New System.Drawing.Size(455, 151)
        Me.pnlCreditoResiduo.TabIndex = 1
        Me.pnlCreditoResiduo.Titolo = "Credito residuo"
        Me.pnlCreditoResiduo.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlCreditoResiduo.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(26, 117)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(380, 13)
        Me.Label1.TabIndex = 465
        Me.Label1.Text = "non stringere il box perchè altrimenti non si legge la stringa con il credito residuo"
        Me.Label1.Visible = False
        '
        'cmdSitoMultidialogo1
        '
        Me.cmdSitoMultidialogo1.BackColor = System.Drawing.Color.Transparent
        Me.cmdSitoMultidialogo1.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdSitoMultidialogo1.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdSitoMultidialogo1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdSitoMultidialogo1.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdSitoMultidialogo1.FlatAppearance.BorderSize = 0
        Me.cmdSitoMultidialogo1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdSitoMultidialogo1.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdSitoMultidialogo1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSitoMultidialogo1.Image = My.Resources.Resources.Multidialogo16
        Me.cmdSitoMultidialogo1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSitoMultidialogo1.Location = New System.Drawing.Point(276, 74)
        Me.cmdSitoMultidialogo1.Name = "cmdSitoMultidialogo1"
        Me.cmdSitoMultidialogo1.Nascondi = False
        Me.cmdSitoMultidialogo1.Size = New System.Drawing.Size(122, 27)
        Me.cmdSitoMultidialogo1.TabIndex = 2
        Me.cmdSitoMultidialogo1.Tag = ""
        Me.cmdSitoMultidialogo1.Text = "  Accedi al sito"
        Me.cmdSitoMultidialogo1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSitoMultidialogo1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdSitoMultidialogo1.UseVisualStyleBackColor = False
        '
        'lblCreditoResiduo
        '
        Me.lblCreditoResiduo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCreditoResiduo.Location = New System.Drawing.Point(26, 42)
        Me.lblCreditoResiduo.Name = "lblCreditoResiduo"
        Me.lblCreditoResiduo.Size = New System.Drawing.Size(416, 29)
        Me.lblCreditoResiduo.TabIndex = 464
        Me.lblCreditoResiduo.Text = "lblCreditoResiduo"
        '
        'cmdRicarica
        '
        Me.cmdRicarica.BackColor = System.Drawing.Color.Transparent
        Me.cmdRicarica.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdRicarica.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdRicarica.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdRicarica.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRicarica.FlatAppearance.BorderSize = 0
        Me.cmdRicarica.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdRicarica.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdRicarica.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRicarica.Image = My.Resources.Resources.Euro16
        Me.cmdRicarica.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRicarica.Location = New System.Drawing.Point(21, 75)
        Me.cmdRicarica.Name = "cmdRicarica"
        Me.cmdRicarica.Nascondi = False
        Me.cmdRicarica.Size = New System.Drawing.Size(122, 27)
        Me.cmdRicarica.TabIndex = 0
        Me.cmdRicarica.Tag = ""
        Me.cmdRicarica.Text = " Effettua ricarica"
        Me.cmdRicarica.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRicarica.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdRicarica.UseVisualStyleBackColor = False
        '
        'cmdAttivaCondominio
        '
        Me.cmdAttivaCondominio.BackColor = System.Drawing.Color.Transparent
        Me.cmdAttivaCondominio.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAttivaCondominio.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAttivaCondominio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAttivaCondominio.Enabled = False
        Me.cmdAttivaCondominio.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAttivaCondominio.FlatAppearance.BorderSize = 0
        Me.cmdAttivaCondominio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAttivaCondominio.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAttivaCondominio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAttivaCondominio.Image = My.Resources.Resources.Condominio16
        Me.cmdAttivaCondominio.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAttivaCondominio.Location = New System.Drawing.Point(149, 74)
        Me.cmdAttivaCondominio.Name = "cmdAttivaCondominio"
        Me.cmdAttivaCondominio.Nascondi = False
        Me.cmdAttivaCondominio.Size = New System.Drawing.Size(122, 27)
        Me.cmdAttivaCondominio.TabIndex = 1
        Me.cmdAttivaCondominio.Tag = ""
        Me.cmdAttivaCondominio.Text = "  Attiva condominio"
        Me.cmdAttivaCondominio.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAttivaCondominio.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAttivaCondominio.UseVisualStyleBackColor = False
        '
        'pnlParametriPosta
        '
        Me.pnlParametriPosta.BackColor = System.Drawing.Color.Transparent
        Me.pnlParametriPosta.BackgroundImage = CType(resources.GetObject("pnlParametriPosta.BackgroundImage"), System.Drawing.Image)
        Me.pnlParametriPosta.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlParametriPosta.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlParametriPosta.Controls.Add(Me.cmdAnnullaLogoBusta)
        Me.pnlParametriPosta.Controls.Add(Me.cmbLogoBusta)
        Me.pnlParametriPosta.Controls.Add(Me.lblLogoBusta)
        Me.pnlParametriPosta.Controls.Add(Me.chkFastDelivery)
        Me.pnlParametriPosta.Controls.Add(Me.cmbVector)
        Me.pnlParametriPosta.Controls.Add(Me.Label9)
        Me.pnlParametriPosta.Controls.Add(Me.cmdInfoParametriStampa)
        Me.pnlParametriPosta.Controls.Add(Me.MsCheckBox2)
        Me.pnlParametriPosta.Controls.Add(Me.cmbDeliveryType)
        Me.pnlParametriPosta.Controls.Add(Me.cmbPage_Mode)
        Me.pnlParametriPosta.Controls.Add(Me.Label5)
        Me.pnlParametriPosta.Controls.Add(Me.Label4)
        Me.pnlParametriPosta.Controls.Add(Me.Label3)
        Me.pnlParametriPosta.Controls.Add(Me.cmbPrintColor)
        Me.pnlParametriPosta.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlParametriPosta.Location = New System.Drawing.Point(7, 163)
        Me.pnlParametriPosta.Logo = My.Resources.Resources.PostaTradizionale32
        Me.pnlParametriPosta.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlParametriPosta.MostraLogo = True
        Me.pnlParametriPosta.Name = "pnlParametriPosta"
        Me.pnlParametriPosta.SalvaStatoControllo = False
        Me.pnlParametriPosta.Size = New System.Drawing.Size(319, 238)
        Me.pnlParametriPosta.TabIndex = 2
        Me.pnlParametriPosta.Titolo = "Opzioni di invio POSTA"
        Me.pnlParametriPosta.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlParametriPosta.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdAnnullaLogoBusta
        '
        Me.cmdAnnullaLogoBusta.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaLogoBusta.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaLogoBusta.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaLogoBusta.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaLogoBusta.Enabled = False
        Me.cmdAnnullaLogoBusta.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaLogoBusta.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaLogoBusta.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaLogoBusta.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaLogoBusta.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaLogoBusta.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaLogoBusta.Location = New System.Drawing.Point(288, 205)
        Me.cmdAnnullaLogoBusta.Name = "cmdAnnullaLogoBusta"
        Me.cmdAnnullaLogoBusta.Nascondi = False
        Me.cmdAnnullaLogoBusta.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaLogoBusta.TabIndex = 465
        Me.cmdAnnullaLogoBusta.Tag = ""
        Me.cmdAnnullaLogoBusta.UseVisualStyleBackColor = True
        '
        'cmbLogoBusta
        '
        Me.cmbLogoBusta.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbLogoBusta.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLogoBusta.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbLogoBusta.FormattingEnabled = True
        Me.cmbLogoBusta.Location = New System.Drawing.Point(111, 207)
        Me.cmbLogoBusta.Name = "cmbLogoBusta"
        Me.cmbLogoBusta.Nascondi = False
        Me.cmbLogoBusta.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbLogoBusta.SalvaStatoControllo = False
        Me.cmbLogoBusta.Size = New System.Drawing.Size(173, 21)
        Me.cmbLogoBusta.TabIndex = 463
        Me.cmbLogoBusta.Tag = ""
        '
        'lblLogoBusta
        '
        Me.lblLogoBusta.AutoSize = True
        Me.lblLogoBusta.Location = New System.Drawing.Point(18, 210)
        Me.lblLogoBusta.Name = "lblLogoBusta"
        Me.lblLogoBusta.Size = New System.Drawing.Size(60, 13)
        Me.lblLogoBusta.TabIndex = 464
        Me.lblLogoBusta.Text = "Logo busta"
        '
        'chkFastDelivery
        '
        Me.chkFastDelivery.AutoSize = True
        Me.chkFastDelivery.Checked = True
        Me.chkFastDelivery.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFastDelivery.Location = New System.Drawing.Point(21, 157)
        Me.chkFastDelivery.Name = "chkFastDelivery"
        Me.chkFastDelivery.Nascondi = False
        Me.chkFastDelivery.SalvaStatoControllo = False
        Me.chkFastDelivery.Size = New System.Drawing.Size(156, 17)
        Me.chkFastDelivery.TabIndex = 376
        Me.chkFastDelivery.Tag = "Fast_Delivery"
        Me.chkFastDelivery.Text = "Richiedi spedizione urgente"
        Me.chkFastDelivery.UseVisualStyleBackColor = True
        '
        'cmbVector
        '
        Me.cmbVector.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbVector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVector.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbVector.FormattingEnabled = True
        Me.cmbVector.Location = New System.Drawing.Point(111, 71)
        Me.cmbVector.Name = "cmbVector"
        Me.cmbVector.Nascondi = False
        Me.cmbVector.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbVector.SalvaStatoControllo = False
        Me.cmbVector.Size = New System.Drawing.Size(173, 21)
        Me.cmbVector.TabIndex = 1
        Me.cmbVector.Tag = "Vector"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(18, 74)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(78, 13)
        Me.Label9.TabIndex = 462
        Me.Label9.Text = "Vettore postale"
        '
        'cmdInfoParametriStampa
        '
        Me.cmdInfoParametriStampa.BackColor = System.Drawing.Color.Transparent
        Me.cmdInfoParametriStampa.BackgroundImageClick = CType(resources.GetObject("cmdInfoParametriStampa.BackgroundImageClick"), System.Drawing.Image)
        Me.cmdInfoParametriStampa.BackgroundImageHover = CType(resources.GetObject("cmdInfoParametriStampa.BackgroundImageHover"), System.Drawing.Image)
        Me.cmdInfoParametriStampa.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdInfoParametriStampa.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdInfoParametriStampa.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdInfoParametriStampa.FlatAppearance.BorderSize = 0
        Me.cmdInfoParametriStampa.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdInfoParametriStampa.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdInfoParametriStampa.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdInfoParametriStampa.Image = My.Resources.Resources.Info16
        Me.cmdInfoParametriStampa.Location = New System.Drawing.Point(183, 174)
        Me.cmdInfoParametriStampa.Name = "cmdInfoParametriStampa"
        Me.cmdInfoParametriStampa.Nascondi = False
        Me.cmdInfoParametriStampa.Size = New System.Drawing.Size(119, 27)
        Me.cmdInfoParametriStampa.TabIndex = 5
        Me.cmdInfoParametriStampa.Tag = ""
        Me.cmdInfoParametriStampa.Text = "  (*) Informazioni"
        Me.cmdInfoParametriStampa.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdInfoParametriStampa.UseVisualStyleBackColor = False
        '
        'MsCheckBox2
        '
        Me.MsCheckBox2.AutoSize = True
        Me.MsCheckBox2.Checked = True
        Me.MsCheckBox2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MsCheckBox2.Location = New System.Drawing.Point(21, 180)
        Me.MsCheckBox2.Name = "MsCheckBox2"
        Me.MsCheckBox2.Nascondi = False
        Me.MsCheckBox2.SalvaStatoControllo = False
        Me.MsCheckBox2.Size = New System.Drawing.Size(105, 17)
        Me.MsCheckBox2.TabIndex = 4
        Me.MsCheckBox2.Tag = "Pinzatura_Posta"
        Me.MsCheckBox2.Text = "Pinzatura fogli (*)"
        Me.MsCheckBox2.UseVisualStyleBackColor = True
        '
        'cmbDeliveryType
        '
        Me.cmbDeliveryType.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbDeliveryType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDeliveryType.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbDeliveryType.FormattingEnabled = True
        Me.cmbDeliveryType.Location = New System.Drawing.Point(111, 44)
        Me.cmbDeliveryType.Name = "cmbDeliveryType"
        Me.cmbDeliveryType.Nascondi = False
        Me.cmbDeliveryType.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbDeliveryType.SalvaStatoControllo = False
        Me.cmbDeliveryType.Size = New System.Drawing.Size(173, 21)
        Me.cmbDeliveryType.TabIndex = 0
        Me.cmbDeliveryType.Tag = "Delivery_Type_Posta"
        '
        'cmbPage_Mode
        '
        Me.cmbPage_Mode.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbPage_Mode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPage_Mode.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbPage_Mode.FormattingEnabled = True
        Me.cmbPage_Mode.Location = New System.Drawing.Point(111, 125)
        Me.cmbPage_Mode.Name = "cmbPage_Mode"
        Me.cmbPage_Mode.Nascondi = False
        Me.cmbPage_Mode.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbPage_Mode.SalvaStatoControllo = False
        Me.cmbPage_Mode.Size = New System.Drawing.Size(173, 21)
        Me.cmbPage_Mode.TabIndex = 3
        Me.cmbPage_Mode.Tag = "Page_Mode_Posta"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(18, 128)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(78, 13)
        Me.Label5.TabIndex = 460
        Me.Label5.Text = "Tipo stampa (*)"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 101)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(63, 13)
        Me.Label4.TabIndex = 459
        Me.Label4.Text = "Colore / BN"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 47)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(81, 13)
        Me.Label3.TabIndex = 458
        Me.Label3.Text = "Tipo spedizione"
        '
        'cmbPrintColor
        '
        Me.cmbPrintColor.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbPrintColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPrintColor.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbPrintColor.FormattingEnabled = True
        Me.cmbPrintColor.Location = New System.Drawing.Point(111, 98)
        Me.cmbPrintColor.Name = "cmbPrintColor"
        Me.cmbPrintColor.Nascondi = False
        Me.cmbPrintColor.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbPrintColor.SalvaStatoControllo = False
        Me.cmbPrintColor.Size = New System.Drawing.Size(173, 21)
        Me.cmbPrintColor.TabIndex = 2
        Me.cmbPrintColor.Tag = "Print_Color_Posta"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.cmdRefreshDatiUtenteMD)
        Me.Panel1.Controls.Add(Me.cmdSitoMultidialogo2)
        Me.Panel1.Controls.Add(Me.chkIgnoraDataAllegati)
        Me.Panel1.Controls.Add(Me.cmdOK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 511)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(967, 39)
        Me.Panel1.TabIndex = 6
        '
        'cmdRefreshDatiUtenteMD
        '
        Me.cmdRefreshDatiUtenteMD.BackColor = System.Drawing.Color.Transparent
        Me.cmdRefreshDatiUtenteMD.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdRefreshDatiUtenteMD.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdRefreshDatiUtenteMD.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdRefreshDatiUtenteMD.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRefreshDatiUtenteMD.FlatAppearance.BorderSize = 0
        Me.cmdRefreshDatiUtenteMD.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdRefreshDatiUtenteMD.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdRefreshDatiUtenteMD.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRefreshDatiUtenteMD.Image = My.Resources.Resources.Refresh16
        Me.cmdRefreshDatiUtenteMD.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRefreshDatiUtenteMD.Location = New System.Drawing.Point(156, 6)
        Me.cmdRefreshDatiUtenteMD.Name = "cmdRefreshDatiUtenteMD"
        Me.cmdRefreshDatiUtenteMD.Nascondi = False
        Me.cmdRefreshDatiUtenteMD.Size = New System.Drawing.Size(170, 27)
        Me.cmdRefreshDatiUtenteMD.TabIndex = 487
        Me.cmdRefreshDatiUtenteMD.Tag = ""
        Me.cmdRefreshDatiUtenteMD.Text = "  Riscarica loghi, alias, ecc."
        Me.cmdRefreshDatiUtenteMD.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRefreshDatiUtenteMD.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdRefreshDatiUtenteMD.UseVisualStyleBackColor = False
        '
        'cmdSitoMultidialogo2
        '
        Me.cmdSitoMultidialogo2.BackColor = System.Drawing.Color.Transparent
        Me.cmdSitoMultidialogo2.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdSitoMultidialogo2.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdSitoMultidialogo2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdSitoMultidialogo2.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdSitoMultidialogo2.FlatAppearance.BorderSize = 0
        Me.cmdSitoMultidialogo2.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdSitoMultidialogo2.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdSitoMultidialogo2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSitoMultidialogo2.Image = My.Resources.Resources.Multidialogo16
        Me.cmdSitoMultidialogo2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSitoMultidialogo2.Location = New System.Drawing.Point(28, 6)
        Me.cmdSitoMultidialogo2.Name = "cmdSitoMultidialogo2"
        Me.cmdSitoMultidialogo2.Nascondi = False
        Me.cmdSitoMultidialogo2.Size = New System.Drawing.Size(122, 27)
        Me.cmdSitoMultidialogo2.TabIndex = 486
        Me.cmdSitoMultidialogo2.Tag = ""
        Me.cmdSitoMultidialogo2.Text = "  Accedi al sito"
        Me.cmdSitoMultidialogo2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSitoMultidialogo2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdSitoMultidialogo2.UseVisualStyleBackColor = False
        '
        'chkIgnoraDataAllegati
        '
        Me.chkIgnoraDataAllegati.AutoSize = True
        Me.chkIgnoraDataAllegati.Location = New System.Drawing.Point(453, 12)
        Me.chkIgnoraDataAllegati.Name = "chkIgnoraDataAllegati"
        Me.chkIgnoraDataAllegati.Nascondi = False
        Me.chkIgnoraDataAllegati.SalvaStatoControllo = False
        Me.chkIgnoraDataAllegati.Size = New System.Drawing.Size(184, 17)
        Me.chkIgnoraDataAllegati.TabIndex = 485
        Me.chkIgnoraDataAllegati.Tag = "Ignora_Data_Allegati"
        Me.chkIgnoraDataAllegati.Text = "Ignora campo DATA negli allegati"
        Me.chkIgnoraDataAllegati.UseVisualStyleBackColor = True
        Me.chkIgnoraDataAllegati.Visible = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.Color.Transparent
        Me.cmdOK.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOK.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOK.FlatAppearance.BorderSize = 0
        Me.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Image = My.Resources.Resources.ok
        Me.cmdOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOK.Location = New System.Drawing.Point(876, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Nascondi = False
        Me.cmdOK.Size = New System.Drawing.Size(79, 27)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Tag = "SalvaChiudi"
        Me.cmdOK.Text = "Invia"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'pnlAddebito
        '
        Me.pnlAddebito.BackColor = System.Drawing.Color.Transparent
        Me.pnlAddebito.BackgroundImage = CType(resources.GetObject("pnlAddebito.BackgroundImage"), System.Drawing.Image)
        Me.pnlAddebito.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlAddebito.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlAddebito.Controls.Add(Me.pnlFatturazione)
        Me.pnlAddebito.Controls.Add(Me.lblUtente)
        Me.pnlAddebito.Controls.Add(Me.lblNomeEsercizio)
        Me.pnlAddebito.Controls.Add(Me.lblEsercizio)
        Me.pnlAddebito.Controls.Add(Me.optAddebitaStudio)
        Me.pnlAddebito.Controls.Add(Me.optAddebitaCondominio)
        Me.pnlAddebito.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlAddebito.Location = New System.Drawing.Point(7, 6)
        Me.pnlAddebito.Logo = My.Resources.Resources.Postalizzazione32
        Me.pnlAddebito.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlAddebito.MostraLogo = True
        Me.pnlAddebito.Name = "pnlAddebito"
        Me.pnlAddebito.SalvaStatoControllo = False
        Me.pnlAddebito.Size = New System.Drawing.Size(487, 151)
        Me.pnlAddebito.TabIndex = 0
        Me.pnlAddebito.Titolo = "Modalità di addebito del costo di invio"
        Me.pnlAddebito.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlAddebito.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'pnlFatturazione
        '
        Me.pnlFatturazione.Controls.Add(Me.cmdInfoFatturazione)
        Me.pnlFatturazione.Controls.Add(Me.lblFatturazione)
        Me.pnlFatturazione.Controls.Add(Me.cmbFatturazione)
        Me.pnlFatturazione.Location = New System.Drawing.Point(328, 91)
        Me.pnlFatturazione.Name = "pnlFatturazione"
        Me.pnlFatturazione.Size = New System.Drawing.Size(145, 47)
        Me.pnlFatturazione.TabIndex = 487
        Me.pnlFatturazione.Visible = False
        '
        'cmdInfoFatturazione
        '
        Me.cmdInfoFatturazione.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdInfoFatturazione.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdInfoFatturazione.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdInfoFatturazione.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdInfoFatturazione.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdInfoFatturazione.FlatAppearance.BorderSize = 0
        Me.cmdInfoFatturazione.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdInfoFatturazione.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdInfoFatturazione.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdInfoFatturazione.Image = My.Resources.Resources.Info16
        Me.cmdInfoFatturazione.Location = New System.Drawing.Point(7, 20)
        Me.cmdInfoFatturazione.Name = "cmdInfoFatturazione"
        Me.cmdInfoFatturazione.Nascondi = False
        Me.cmdInfoFatturazione.Size = New System.Drawing.Size(20, 23)
        Me.cmdInfoFatturazione.TabIndex = 486
        Me.cmdInfoFatturazione.Tag = ""
        Me.cmdInfoFatturazione.UseVisualStyleBackColor = True
        '
        'lblFatturazione
        '
        Me.lblFatturazione.Location = New System.Drawing.Point(6, 2)
        Me.lblFatturazione.Name = "lblFatturazione"
        Me.lblFatturazione.Size = New System.Drawing.Size(120, 13)
        Me.lblFatturazione.TabIndex = 472
        Me.lblFatturazione.Text = "Modalità di fatturazione"
        '
        'cmbFatturazione
        '
        Me.cmbFatturazione.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbFatturazione.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFatturazione.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbFatturazione.FormattingEnabled = True
        Me.cmbFatturazione.Location = New System.Drawing.Point(38, 21)
        Me.cmbFatturazione.Name = "cmbFatturazione"
        Me.cmbFatturazione.Nascondi = False
        Me.cmbFatturazione.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbFatturazione.SalvaStatoControllo = False
        Me.cmbFatturazione.Size = New System.Drawing.Size(99, 21)
        Me.cmbFatturazione.TabIndex = 485
        Me.cmbFatturazione.Tag = "Fatturazione"
        '
        'lblUtente
        '
        Me.lblUtente.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUtente.BackColor = System.Drawing.SystemColors.Info
        Me.lblUtente.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblUtente.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUtente.Location = New System.Drawing.Point(21, 42)
        Me.lblUtente.Name = "lblUtente"
        Me.lblUtente.Size = New System.Drawing.Size(446, 21)
        Me.lblUtente.TabIndex = 470
        Me.lblUtente.Text = "Utente"
        Me.lblUtente.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblNomeEsercizio
        '
        Me.lblNomeEsercizio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNomeEsercizio.Location = New System.Drawing.Point(102, 117)
        Me.lblNomeEsercizio.Name = "lblNomeEsercizio"
        Me.lblNomeEsercizio.Size = New System.Drawing.Size(229, 13)
        Me.lblNomeEsercizio.TabIndex = 469
        Me.lblNomeEsercizio.Text = "Esercizio"
        '
        'lblEsercizio
        '
        Me.lblEsercizio.Location = New System.Drawing.Point(41, 117)
        Me.lblEsercizio.Name = "lblEsercizio"
        Me.lblEsercizio.Size = New System.Drawing.Size(61, 13)
        Me.lblEsercizio.TabIndex = 468
        Me.lblEsercizio.Text = "Esercizio"
        '
        'optAddebitaStudio
        '
        Me.optAddebitaStudio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.optAddebitaStudio.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optAddebitaStudio.Location = New System.Drawing.Point(24, 67)
        Me.optAddebitaStudio.Name = "optAddebitaStudio"
        Me.optAddebitaStudio.Size = New System.Drawing.Size(449, 21)
        Me.optAddebitaStudio.TabIndex = 0
        Me.optAddebitaStudio.Text = "Fattura all'utente"
        Me.optAddebitaStudio.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optAddebitaStudio.UseVisualStyleBackColor = True
        '
        'optAddebitaCondominio
        '
        Me.optAddebitaCondominio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.optAddebitaCondominio.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optAddebitaCondominio.Location = New System.Drawing.Point(24, 90)
        Me.optAddebitaCondominio.Name = "optAddebitaCondominio"
        Me.optAddebitaCondominio.Size = New System.Drawing.Size(278, 21)
        Me.optAddebitaCondominio.TabIndex = 1
        Me.optAddebitaCondominio.Text = "Fattura al condominio"
        Me.optAddebitaCondominio.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optAddebitaCondominio.UseVisualStyleBackColor = True
        '
        'frmMultidialogo_InviaFlusso
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(967, 614)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMultidialogo_InviaFlusso"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmMultidialogo_InviaFlusso"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.pnlParametriEmail.ResumeLayout(False)
        Me.pnlParametriEmail.PerformLayout()
        Me.pnlParametriSMS.ResumeLayout(False)
        Me.pnlParametriSMS.PerformLayout()
        Me.pnlAliasSMS.ResumeLayout(False)
        Me.pnlAliasSMS.PerformLayout()
        Me.pnlNumeroSMS.ResumeLayout(False)
        Me.pnlNumeroSMS.PerformLayout()
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.pnlCreditoResiduo.ResumeLayout(False)
        Me.pnlCreditoResiduo.PerformLayout()
        Me.pnlParametriPosta.ResumeLayout(False)
        Me.pnlParametriPosta.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.pnlAddebito.ResumeLayout(False)
        Me.pnlAddebito.PerformLayout()
        Me.pnlFatturazione.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents pnlCreditoResiduo As MSControls.MsPanel
    Friend WithEvents cmdSitoMultidialogo1 As MSControls.MSButton
    Friend WithEvents lblCreditoResiduo As System.Windows.Forms.Label
    Friend WithEvents cmdRicarica As MSControls.MSButton
    Friend WithEvents cmdAttivaCondominio As MSControls.MSButton
    Friend WithEvents pnlParametriPosta As MSControls.MsPanel
    Friend WithEvents MsCheckBox2 As MSControls.MsCheckBox
    Friend WithEvents txtTimeoutInvio As MSControls.MSTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents dtpDeliveryTime As MSControls.MSDateTimePicker
    Friend WithEvents Label6 As Label
    Friend WithEvents txtMemo As MSControls.MSTextBox
    Friend WithEvents lblDataInvio As System.Windows.Forms.Label
    Friend WithEvents cmbDeliveryType As MSControls.MSComboBox
    Friend WithEvents cmbPage_Mode As MSControls.MSComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbPrintColor As MSControls.MSComboBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents cmdInfoParametriStampa As MSControls.MSButton
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents pnlAddebito As MSControls.MsPanel
    Friend WithEvents lblUtente As System.Windows.Forms.Label
    Friend WithEvents lblNomeEsercizio As System.Windows.Forms.Label
    Friend WithEvents lblEsercizio As System.Windows.Forms.Label
    Friend WithEvents optAddebitaStudio As System.Windows.Forms.RadioButton
    Friend WithEvents optAddebitaCondominio As System.Windows.Forms.RadioButton
    Friend WithEvents pnlParametriEmail As MSControls.MsPanel
    Friend WithEvents pnlParametriSMS As MSControls.MsPanel
    Friend WithEvents cmbTipoSMS As MSControls.MSComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkPEC As MSControls.MsCheckBox
    Friend WithEvents chkIgnoraDataAllegati As MSControls.MsCheckBox
    Friend WithEvents chkRequestPreview As MSControls.MsCheckBox
    Friend WithEvents cmdInfoConfermaInvio As MSControls.MSButton
    Friend WithEvents Label1 As Label
    Friend WithEvents cmbVector As MSControls.MSComboBox
    Friend WithEvents Label9 As Label
    Friend WithEvents chkFastDelivery As MSControls.MsCheckBox
    Friend WithEvents lblNotaDataInvio As System.Windows.Forms.Label
    Friend WithEvents lblFatturazione As System.Windows.Forms.Label
    Friend WithEvents cmbFatturazione As MSControls.MSComboBox
    Friend WithEvents cmdInfoFatturazione As MSControls.MSButton
    Friend WithEvents pnlFatturazione As System.Windows.Forms.Panel
    Friend WithEvents cmdAliasSMS As MSControls.MSButton
    Friend WithEvents cmbAliasSMS As MSControls.MSComboBox
    Friend WithEvents lblAliasSMS As System.Windows.Forms.Label
    Friend WithEvents cmbLogoBusta As MSControls.MSComboBox
    Friend WithEvents lblLogoBusta As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaAlias As MSControls.MSButton
    Friend WithEvents cmdAnnullaLogoBusta As MSControls.MSButton
    Friend WithEvents cmdAnnullaNumeroSMS As MSControls.MSButton
    Friend WithEvents cmdInfoNumeroSMS As MSControls.MSButton
    Friend WithEvents cmbNumeroSMS As MSControls.MSComboBox
    Friend WithEvents lblNumeroSMS As Label
    Friend WithEvents pnlAliasSMS As Panel
    Friend WithEvents pnlNumeroSMS As Panel
    Friend WithEvents cmdSitoMultidialogo2 As MSControls.MSButton
    Friend WithEvents cmdLoginSMS As MSControls.MSButton
    Friend WithEvents cmdRefreshDatiUtenteMD As MSControls.MSButton
End Class
