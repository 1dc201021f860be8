<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOS_SchedaPersonaleRendiconto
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOS_SchedaPersonaleRendiconto))
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.chkIntestatarioCC = New MSControls.MsCheckBox()
        Me.chkDicituraSaldi = New MSControls.MsCheckBox()
        Me.chkStampaSchedeVuote = New MSControls.MsCheckBox()
        Me.lnkCC = New MSControls.MSLinkLabel()
        Me.chkPeriodoNelTesto = New MSControls.MsCheckBox()
        Me.chkMostraSaldoFinale = New MSControls.MsCheckBox()
        Me.chkMostraTotaleDaVersare = New MSControls.MsCheckBox()
        Me.chkSpeseCondominiali = New MSControls.MsCheckBox()
        Me.chkDescrizioniLunghe = New MSControls.MsCheckBox()
        Me.chkRegistrazioni = New MSControls.MsCheckBox()
        Me.chkSpesePersonali = New MSControls.MsCheckBox()
        Me.cmdAnnullaDal = New MSControls.MSButton()
        Me.dtpDal = New MSControls.MSDateTimePicker()
        Me.chkSaldoPrecedente = New MSControls.MsCheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdAnnullaAl = New MSControls.MSButton()
        Me.dtpAl = New MSControls.MSDateTimePicker()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkRaggruppaInterni = New MSControls.MsCheckBox()
        Me.chkInterni = New MSControls.MsCheckBox()
        Me.chkContiCorrenti = New MSControls.MsCheckBox()
        Me.chkSottoconti = New MSControls.MsCheckBox()
        Me.chkMostraVersamenti = New MSControls.MsCheckBox()
        Me.MsPanel1 = New MSControls.MsPanel()
        Me.chkNoteUI = New MSControls.MsCheckBox()
        Me.cmdImpostazioniGenerali = New MSControls.MSButton()
        Me.chkEscludiIVA = New MSControls.MsCheckBox()
        Me.pnlNote = New MSControls.MsPanel()
        Me.cmdNote = New MSControls.MSButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtNote = New MSControls.MSTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdSalva = New MSControls.MSButton()
        Me.cmdAnnulla = New MSControls.MSButton()
        Me.cmdOK = New MSControls.MSButton()
        Me.chkMostraSempreMillesimi = New MSControls.MsCheckBox()
        Me.MsBottomPanel.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.MsPanel1.SuspendLayout()
        Me.pnlNote.SuspendLayout()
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
        Me.MsTopPanel.Logo = My.Resources.Resources.Impostazioni48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(496, 63)
        Me.MsTopPanel.SottoTitolo = "????????????"
        Me.MsTopPanel.TabIndex = 68
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "????????????"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.MsPanel2)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel1)
        Me.MsBottomPanel.Controls.Add(Me.pnlNote)
        Me.MsBottomPanel.Controls.Add(Me.Panel1)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5.0!
        Me.MsBottomPanel.GradientPercentPosition = 80.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(496, 541)
        Me.MsBottomPanel.TabIndex = 72
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.chkMostraSempreMillesimi)
        Me.MsPanel2.Controls.Add(Me.chkIntestatarioCC)
        Me.MsPanel2.Controls.Add(Me.chkDicituraSaldi)
        Me.MsPanel2.Controls.Add(Me.chkStampaSchedeVuote)
        Me.MsPanel2.Controls.Add(Me.lnkCC)
        Me.MsPanel2.Controls.Add(Me.chkPeriodoNelTesto)
        Me.MsPanel2.Controls.Add(Me.chkMostraSaldoFinale)
        Me.MsPanel2.Controls.Add(Me.chkMostraTotaleDaVersare)
        Me.MsPanel2.Controls.Add(Me.chkSpeseCondominiali)
        Me.MsPanel2.Controls.Add(Me.chkDescrizioniLunghe)
        Me.MsPanel2.Controls.Add(Me.chkRegistrazioni)
        Me.MsPanel2.Controls.Add(Me.chkSpesePersonali)
        Me.MsPanel2.Controls.Add(Me.cmdAnnullaDal)
        Me.MsPanel2.Controls.Add(Me.dtpDal)
        Me.MsPanel2.Controls.Add(Me.chkSaldoPrecedente)
        Me.MsPanel2.Controls.Add(Me.Label3)
        Me.MsPanel2.Controls.Add(Me.cmdAnnullaAl)
        Me.MsPanel2.Controls.Add(Me.dtpAl)
        Me.MsPanel2.Controls.Add(Me.Label6)
        Me.MsPanel2.Controls.Add(Me.chkRaggruppaInterni)
        Me.MsPanel2.Controls.Add(Me.chkInterni)
        Me.MsPanel2.Controls.Add(Me.chkContiCorrenti)
        Me.MsPanel2.Controls.Add(Me.chkSottoconti)
        Me.MsPanel2.Controls.Add(Me.chkMostraVersamenti)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(13, 87)
        Me.MsPanel2.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(471, 298)
        Me.MsPanel2.TabIndex = 1
        Me.MsPanel2.Titolo = "Opzioni specifiche per questa stampa"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkIntestatarioCC
        '
        Me.chkIntestatarioCC.AutoSize = True
        Me.chkIntestatarioCC.BackColor = System.Drawing.Color.Transparent
        Me.chkIntestatarioCC.Location = New System.Drawing.Point(45, 183)
        Me.chkIntestatarioCC.Name = "chkIntestatarioCC"
        Me.chkIntestatarioCC.Nascondi = False
        Me.chkIntestatarioCC.SalvaStatoControllo = False
        Me.chkIntestatarioCC.Size = New System.Drawing.Size(119, 17)
        Me.chkIntestatarioCC.TabIndex = 469
        Me.chkIntestatarioCC.Text = "Includi ""intestato a"""
        Me.chkIntestatarioCC.UseVisualStyleBackColor = False
        '
        'chkDicituraSaldi
        '
        Me.chkDicituraSaldi.AutoSize = True
        Me.chkDicituraSaldi.BackColor = System.Drawing.Color.Transparent
        Me.chkDicituraSaldi.Checked = True
        Me.chkDicituraSaldi.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDicituraSaldi.Location = New System.Drawing.Point(29, 274)
        Me.chkDicituraSaldi.Name = "chkDicituraSaldi"
        Me.chkDicituraSaldi.Nascondi = False
        Me.chkDicituraSaldi.SalvaStatoControllo = False
        Me.chkDicituraSaldi.Size = New System.Drawing.Size(223, 17)
        Me.chkDicituraSaldi.TabIndex = 468
        Me.chkDicituraSaldi.Text = "Includi dicitura saldi (a credito/da versare)"
        Me.chkDicituraSaldi.UseVisualStyleBackColor = False
        '
        'chkStampaSchedeVuote
        '
        Me.chkStampaSchedeVuote.AutoSize = True
        Me.chkStampaSchedeVuote.BackColor = System.Drawing.Color.Transparent
        Me.chkStampaSchedeVuote.Location = New System.Drawing.Point(255, 229)
        Me.chkStampaSchedeVuote.Name = "chkStampaSchedeVuote"
        Me.chkStampaSchedeVuote.Nascondi = False
        Me.chkStampaSchedeVuote.SalvaStatoControllo = False
        Me.chkStampaSchedeVuote.Size = New System.Drawing.Size(162, 17)
        Me.chkStampaSchedeVuote.TabIndex = 467
        Me.chkStampaSchedeVuote.Text = "Stampa le schede senza dati"
        Me.chkStampaSchedeVuote.UseVisualStyleBackColor = False
        '
        'lnkCC
        '
        Me.lnkCC.AggiornaLabel = False
        Me.lnkCC.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkCC.BackColor = System.Drawing.Color.Transparent
        Me.lnkCC.ControlloSecondario = False
        Me.lnkCC.DefaultTestoAttivo = "lnkScale"
        Me.lnkCC.DescrizioneAttiva = True
        Me.lnkCC.DisabledLinkColor = System.Drawing.Color.Blue
        Me.lnkCC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkCC.LinkColor = System.Drawing.Color.Blue
        Me.lnkCC.Location = New System.Drawing.Point(160, 161)
        Me.lnkCC.Name = "lnkCC"
        Me.lnkCC.Nascondi = False
        Me.lnkCC.NomeCampo = ""
        Me.lnkCC.NomeCampoDescrittivo = Nothing
        Me.lnkCC.NomeProcedura = ""
        Me.lnkCC.OggettoCollegato = Nothing
        Me.lnkCC.SalvaStatoControllo = False
        Me.lnkCC.Size = New System.Drawing.Size(87, 13)
        Me.lnkCC.TabIndex = 464
        Me.lnkCC.TabStop = True
        Me.lnkCC.Tag = ""
        Me.lnkCC.Text = "lnkCC"
        '
        'chkPeriodoNelTesto
        '
        Me.chkPeriodoNelTesto.AutoSize = True
        Me.chkPeriodoNelTesto.BackColor = System.Drawing.Color.Transparent
        Me.chkPeriodoNelTesto.Checked = True
        Me.chkPeriodoNelTesto.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPeriodoNelTesto.Location = New System.Drawing.Point(45, 137)
        Me.chkPeriodoNelTesto.Name = "chkPeriodoNelTesto"
        Me.chkPeriodoNelTesto.Nascondi = False
        Me.chkPeriodoNelTesto.SalvaStatoControllo = False
        Me.chkPeriodoNelTesto.Size = New System.Drawing.Size(207, 17)
        Me.chkPeriodoNelTesto.TabIndex = 463
        Me.chkPeriodoNelTesto.Text = "Includi anche il periodo di competenza"
        Me.chkPeriodoNelTesto.UseVisualStyleBackColor = False
        '
        'chkMostraSaldoFinale
        '
        Me.chkMostraSaldoFinale.AutoSize = True
        Me.chkMostraSaldoFinale.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraSaldoFinale.Checked = True
        Me.chkMostraSaldoFinale.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMostraSaldoFinale.Location = New System.Drawing.Point(255, 206)
        Me.chkMostraSaldoFinale.Name = "chkMostraSaldoFinale"
        Me.chkMostraSaldoFinale.Nascondi = False
        Me.chkMostraSaldoFinale.SalvaStatoControllo = False
        Me.chkMostraSaldoFinale.Size = New System.Drawing.Size(121, 17)
        Me.chkMostraSaldoFinale.TabIndex = 462
        Me.chkMostraSaldoFinale.Text = "Mostra il saldo finale"
        Me.chkMostraSaldoFinale.UseVisualStyleBackColor = False
        '
        'chkMostraTotaleDaVersare
        '
        Me.chkMostraTotaleDaVersare.AutoSize = True
        Me.chkMostraTotaleDaVersare.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraTotaleDaVersare.Checked = True
        Me.chkMostraTotaleDaVersare.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMostraTotaleDaVersare.Location = New System.Drawing.Point(255, 183)
        Me.chkMostraTotaleDaVersare.Name = "chkMostraTotaleDaVersare"
        Me.chkMostraTotaleDaVersare.Nascondi = False
        Me.chkMostraTotaleDaVersare.SalvaStatoControllo = False
        Me.chkMostraTotaleDaVersare.Size = New System.Drawing.Size(147, 17)
        Me.chkMostraTotaleDaVersare.TabIndex = 461
        Me.chkMostraTotaleDaVersare.Text = "Mostra il totale da versare"
        Me.chkMostraTotaleDaVersare.UseVisualStyleBackColor = False
        '
        'chkSpeseCondominiali
        '
        Me.chkSpeseCondominiali.AutoSize = True
        Me.chkSpeseCondominiali.BackColor = System.Drawing.Color.Transparent
        Me.chkSpeseCondominiali.Checked = True
        Me.chkSpeseCondominiali.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSpeseCondominiali.Location = New System.Drawing.Point(255, 91)
        Me.chkSpeseCondominiali.Name = "chkSpeseCondominiali"
        Me.chkSpeseCondominiali.Nascondi = False
        Me.chkSpeseCondominiali.SalvaStatoControllo = False
        Me.chkSpeseCondominiali.Size = New System.Drawing.Size(161, 17)
        Me.chkSpeseCondominiali.TabIndex = 460
        Me.chkSpeseCondominiali.Text = "Mostra le spese condominiali"
        Me.chkSpeseCondominiali.UseVisualStyleBackColor = False
        '
        'chkDescrizioniLunghe
        '
        Me.chkDescrizioniLunghe.AutoSize = True
        Me.chkDescrizioniLunghe.BackColor = System.Drawing.Color.Transparent
        Me.chkDescrizioniLunghe.Checked = True
        Me.chkDescrizioniLunghe.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDescrizioniLunghe.Location = New System.Drawing.Point(255, 160)
        Me.chkDescrizioniLunghe.Name = "chkDescrizioniLunghe"
        Me.chkDescrizioniLunghe.Nascondi = False
        Me.chkDescrizioniLunghe.SalvaStatoControllo = False
        Me.chkDescrizioniLunghe.Size = New System.Drawing.Size(162, 17)
        Me.chkDescrizioniLunghe.TabIndex = 11
        Me.chkDescrizioniLunghe.Text = "Espandi le descrizioni lunghe"
        Me.chkDescrizioniLunghe.UseVisualStyleBackColor = False
        '
        'chkRegistrazioni
        '
        Me.chkRegistrazioni.AutoSize = True
        Me.chkRegistrazioni.BackColor = System.Drawing.Color.Transparent
        Me.chkRegistrazioni.Location = New System.Drawing.Point(288, 137)
        Me.chkRegistrazioni.Name = "chkRegistrazioni"
        Me.chkRegistrazioni.Nascondi = False
        Me.chkRegistrazioni.SalvaStatoControllo = False
        Me.chkRegistrazioni.Size = New System.Drawing.Size(169, 17)
        Me.chkRegistrazioni.TabIndex = 10
        Me.chkRegistrazioni.Text = "Mostra le registrazioni contabili"
        Me.chkRegistrazioni.UseVisualStyleBackColor = False
        '
        'chkSpesePersonali
        '
        Me.chkSpesePersonali.AutoSize = True
        Me.chkSpesePersonali.BackColor = System.Drawing.Color.Transparent
        Me.chkSpesePersonali.Checked = True
        Me.chkSpesePersonali.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSpesePersonali.Location = New System.Drawing.Point(29, 252)
        Me.chkSpesePersonali.Name = "chkSpesePersonali"
        Me.chkSpesePersonali.Nascondi = False
        Me.chkSpesePersonali.SalvaStatoControllo = False
        Me.chkSpesePersonali.Size = New System.Drawing.Size(145, 17)
        Me.chkSpesePersonali.TabIndex = 459
        Me.chkSpesePersonali.Text = "Mostra le spese personali"
        Me.chkSpesePersonali.UseVisualStyleBackColor = False
        '
        'cmdAnnullaDal
        '
        Me.cmdAnnullaDal.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaDal.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaDal.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaDal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaDal.Enabled = False
        Me.cmdAnnullaDal.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaDal.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaDal.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaDal.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaDal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaDal.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaDal.Location = New System.Drawing.Point(209, 52)
        Me.cmdAnnullaDal.Name = "cmdAnnullaDal"
        Me.cmdAnnullaDal.Nascondi = False
        Me.cmdAnnullaDal.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaDal.TabIndex = 1
        Me.cmdAnnullaDal.Tag = ""
        Me.cmdAnnullaDal.UseVisualStyleBackColor = True
        '
        'dtpDal
        '
        Me.dtpDal.BackColor = System.Drawing.Color.Transparent
        Me.dtpDal.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDal.Formato = "dd/MM/yyyy"
        Me.dtpDal.Location = New System.Drawing.Point(104, 55)
        Me.dtpDal.Mask = "00/00/0000"
        Me.dtpDal.Name = "dtpDal"
        Me.dtpDal.Nascondi = False
        Me.dtpDal.PromptChar = Global.Microsoft.VisualBasic.ChrW(95)
        Me.dtpDal.SalvaStatoControllo = False
        Me.dtpDal.SelezionaTestoSuFocus = True
        Me.dtpDal.Size = New System.Drawing.Size(99, 20)
        Me.dtpDal.TabIndex = 0
        Me.dtpDal.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.Data
        Me.dtpDal.Value = ""
        '
        'chkSaldoPrecedente
        '
        Me.chkSaldoPrecedente.AutoSize = True
        Me.chkSaldoPrecedente.BackColor = System.Drawing.Color.Transparent
        Me.chkSaldoPrecedente.Checked = True
        Me.chkSaldoPrecedente.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSaldoPrecedente.Location = New System.Drawing.Point(29, 206)
        Me.chkSaldoPrecedente.Name = "chkSaldoPrecedente"
        Me.chkSaldoPrecedente.Nascondi = False
        Me.chkSaldoPrecedente.SalvaStatoControllo = False
        Me.chkSaldoPrecedente.Size = New System.Drawing.Size(150, 17)
        Me.chkSaldoPrecedente.TabIndex = 7
        Me.chkSaldoPrecedente.Text = "Mostra il saldo precedente"
        Me.chkSaldoPrecedente.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(237, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(15, 13)
        Me.Label3.TabIndex = 456
        Me.Label3.Text = "al"
        '
        'cmdAnnullaAl
        '
        Me.cmdAnnullaAl.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnnullaAl.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnnullaAl.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnullaAl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAnnullaAl.Enabled = False
        Me.cmdAnnullaAl.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnullaAl.FlatAppearance.BorderSize = 0
        Me.cmdAnnullaAl.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnullaAl.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnullaAl.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnullaAl.Image = My.Resources.Resources.Reset16
        Me.cmdAnnullaAl.Location = New System.Drawing.Point(358, 52)
        Me.cmdAnnullaAl.Name = "cmdAnnullaAl"
        Me.cmdAnnullaAl.Nascondi = False
        Me.cmdAnnullaAl.Size = New System.Drawing.Size(20, 23)
        Me.cmdAnnullaAl.TabIndex = 3
        Me.cmdAnnullaAl.Tag = ""
        Me.cmdAnnullaAl.UseVisualStyleBackColor = True
        '
        'dtpAl
        '
        Me.dtpAl.BackColor = System.Drawing.Color.Transparent
        Me.dtpAl.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpAl.Formato = "dd/MM/yyyy"
        Me.dtpAl.Location = New System.Drawing.Point(255, 55)
        Me.dtpAl.Mask = "00/00/0000"
        Me.dtpAl.Name = "dtpAl"
        Me.dtpAl.Nascondi = False
        Me.dtpAl.PromptChar = Global.Microsoft.VisualBasic.ChrW(95)
        Me.dtpAl.SalvaStatoControllo = False
        Me.dtpAl.SelezionaTestoSuFocus = True
        Me.dtpAl.Size = New System.Drawing.Size(99, 20)
        Me.dtpAl.TabIndex = 2
        Me.dtpAl.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.Data
        Me.dtpAl.Value = ""
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(26, 57)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(74, 13)
        Me.Label6.TabIndex = 455
        Me.Label6.Text = "Operazioni dal"
        '
        'chkRaggruppaInterni
        '
        Me.chkRaggruppaInterni.AutoSize = True
        Me.chkRaggruppaInterni.BackColor = System.Drawing.Color.Transparent
        Me.chkRaggruppaInterni.Checked = True
        Me.chkRaggruppaInterni.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRaggruppaInterni.Location = New System.Drawing.Point(29, 91)
        Me.chkRaggruppaInterni.Name = "chkRaggruppaInterni"
        Me.chkRaggruppaInterni.Nascondi = False
        Me.chkRaggruppaInterni.SalvaStatoControllo = False
        Me.chkRaggruppaInterni.Size = New System.Drawing.Size(191, 17)
        Me.chkRaggruppaInterni.TabIndex = 4
        Me.chkRaggruppaInterni.Text = "Raggruppa le unità di ogni persona"
        Me.chkRaggruppaInterni.UseVisualStyleBackColor = False
        '
        'chkInterni
        '
        Me.chkInterni.AutoSize = True
        Me.chkInterni.BackColor = System.Drawing.Color.Transparent
        Me.chkInterni.Checked = True
        Me.chkInterni.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkInterni.Location = New System.Drawing.Point(29, 114)
        Me.chkInterni.Name = "chkInterni"
        Me.chkInterni.Nascondi = False
        Me.chkInterni.SalvaStatoControllo = False
        Me.chkInterni.Size = New System.Drawing.Size(143, 17)
        Me.chkInterni.TabIndex = 5
        Me.chkInterni.Text = "Mostra i numeri di interno"
        Me.chkInterni.UseVisualStyleBackColor = False
        '
        'chkContiCorrenti
        '
        Me.chkContiCorrenti.AutoSize = True
        Me.chkContiCorrenti.BackColor = System.Drawing.Color.Transparent
        Me.chkContiCorrenti.Checked = True
        Me.chkContiCorrenti.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkContiCorrenti.Location = New System.Drawing.Point(29, 160)
        Me.chkContiCorrenti.Name = "chkContiCorrenti"
        Me.chkContiCorrenti.Nascondi = False
        Me.chkContiCorrenti.SalvaStatoControllo = False
        Me.chkContiCorrenti.Size = New System.Drawing.Size(127, 17)
        Me.chkContiCorrenti.TabIndex = 6
        Me.chkContiCorrenti.Text = "Mostra i conti correnti"
        Me.chkContiCorrenti.UseVisualStyleBackColor = False
        '
        'chkSottoconti
        '
        Me.chkSottoconti.AutoSize = True
        Me.chkSottoconti.BackColor = System.Drawing.Color.Transparent
        Me.chkSottoconti.Checked = True
        Me.chkSottoconti.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSottoconti.Location = New System.Drawing.Point(272, 114)
        Me.chkSottoconti.Name = "chkSottoconti"
        Me.chkSottoconti.Nascondi = False
        Me.chkSottoconti.SalvaStatoControllo = False
        Me.chkSottoconti.Size = New System.Drawing.Size(112, 17)
        Me.chkSottoconti.TabIndex = 9
        Me.chkSottoconti.Text = "Mostra i sottoconti"
        Me.chkSottoconti.UseVisualStyleBackColor = False
        '
        'chkMostraVersamenti
        '
        Me.chkMostraVersamenti.AutoSize = True
        Me.chkMostraVersamenti.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraVersamenti.Checked = True
        Me.chkMostraVersamenti.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMostraVersamenti.Location = New System.Drawing.Point(28, 229)
        Me.chkMostraVersamenti.Name = "chkMostraVersamenti"
        Me.chkMostraVersamenti.Nascondi = False
        Me.chkMostraVersamenti.SalvaStatoControllo = False
        Me.chkMostraVersamenti.Size = New System.Drawing.Size(117, 17)
        Me.chkMostraVersamenti.TabIndex = 8
        Me.chkMostraVersamenti.Text = "Mostra i versamenti"
        Me.chkMostraVersamenti.UseVisualStyleBackColor = False
        '
        'MsPanel1
        '
        Me.MsPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel1.BackgroundImage = CType(resources.GetObject("MsPanel1.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.Controls.Add(Me.chkNoteUI)
        Me.MsPanel1.Controls.Add(Me.cmdImpostazioniGenerali)
        Me.MsPanel1.Controls.Add(Me.chkEscludiIVA)
        Me.MsPanel1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel1.Location = New System.Drawing.Point(9, 6)
        Me.MsPanel1.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(477, 75)
        Me.MsPanel1.TabIndex = 0
        Me.MsPanel1.Titolo = "Opzioni generali di stampa"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkNoteUI
        '
        Me.chkNoteUI.AutoSize = True
        Me.chkNoteUI.BackColor = System.Drawing.Color.Transparent
        Me.chkNoteUI.Location = New System.Drawing.Point(259, 56)
        Me.chkNoteUI.Name = "chkNoteUI"
        Me.chkNoteUI.Nascondi = False
        Me.chkNoteUI.SalvaStatoControllo = False
        Me.chkNoteUI.Size = New System.Drawing.Size(191, 17)
        Me.chkNoteUI.TabIndex = 464
        Me.chkNoteUI.Text = "Mostra le note dell'unità immobiliare"
        Me.chkNoteUI.UseVisualStyleBackColor = False
        '
        'cmdImpostazioniGenerali
        '
        Me.cmdImpostazioniGenerali.BackColor = System.Drawing.Color.Transparent
        Me.cmdImpostazioniGenerali.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdImpostazioniGenerali.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdImpostazioniGenerali.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdImpostazioniGenerali.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdImpostazioniGenerali.FlatAppearance.BorderSize = 0
        Me.cmdImpostazioniGenerali.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdImpostazioniGenerali.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdImpostazioniGenerali.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdImpostazioniGenerali.Image = My.Resources.Resources.Impostazioni16
        Me.cmdImpostazioniGenerali.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdImpostazioniGenerali.Location = New System.Drawing.Point(22, 38)
        Me.cmdImpostazioniGenerali.Name = "cmdImpostazioniGenerali"
        Me.cmdImpostazioniGenerali.Nascondi = False
        Me.cmdImpostazioniGenerali.Size = New System.Drawing.Size(127, 27)
        Me.cmdImpostazioniGenerali.TabIndex = 0
        Me.cmdImpostazioniGenerali.Tag = ""
        Me.cmdImpostazioniGenerali.Text = "Personalizza"
        Me.cmdImpostazioniGenerali.UseVisualStyleBackColor = False
        '
        'chkEscludiIVA
        '
        Me.chkEscludiIVA.AutoSize = True
        Me.chkEscludiIVA.BackColor = System.Drawing.Color.Transparent
        Me.chkEscludiIVA.Location = New System.Drawing.Point(259, 40)
        Me.chkEscludiIVA.Name = "chkEscludiIVA"
        Me.chkEscludiIVA.Nascondi = False
        Me.chkEscludiIVA.SalvaStatoControllo = False
        Me.chkEscludiIVA.Size = New System.Drawing.Size(180, 17)
        Me.chkEscludiIVA.TabIndex = 463
        Me.chkEscludiIVA.Text = "Mostra gli importi al netto dell'IVA"
        Me.chkEscludiIVA.UseVisualStyleBackColor = False
        '
        'pnlNote
        '
        Me.pnlNote.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlNote.BackColor = System.Drawing.Color.Transparent
        Me.pnlNote.BackgroundImage = CType(resources.GetObject("pnlNote.BackgroundImage"), System.Drawing.Image)
        Me.pnlNote.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlNote.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlNote.Controls.Add(Me.cmdNote)
        Me.pnlNote.Controls.Add(Me.Label1)
        Me.pnlNote.Controls.Add(Me.txtNote)
        Me.pnlNote.Controls.Add(Me.Label2)
        Me.pnlNote.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlNote.Location = New System.Drawing.Point(13, 391)
        Me.pnlNote.Logo = My.Resources.Resources.Note32
        Me.pnlNote.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlNote.MostraLogo = True
        Me.pnlNote.Name = "pnlNote"
        Me.pnlNote.SalvaStatoControllo = False
        Me.pnlNote.Size = New System.Drawing.Size(471, 105)
        Me.pnlNote.TabIndex = 297
        Me.pnlNote.Titolo = "Note"
        Me.pnlNote.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlNote.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdNote
        '
        Me.cmdNote.BackColor = System.Drawing.Color.Transparent
        Me.cmdNote.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdNote.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdNote.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNote.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdNote.FlatAppearance.BorderSize = 0
        Me.cmdNote.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdNote.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdNote.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdNote.Image = My.Resources.Resources.Trova1_16
        Me.cmdNote.Location = New System.Drawing.Point(50, 42)
        Me.cmdNote.Name = "cmdNote"
        Me.cmdNote.Nascondi = False
        Me.cmdNote.Size = New System.Drawing.Size(23, 23)
        Me.cmdNote.TabIndex = 412
        Me.cmdNote.Tag = ""
        Me.cmdNote.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(14, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(454, 42)
        Me.Label1.TabIndex = 463
        Me.Label1.Text = resources.GetString("Label1.Text")
        Me.Label1.Visible = False
        '
        'txtNote
        '
        Me.txtNote.AccettaNumeriNegativi = True
        Me.txtNote.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNote.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtNote.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtNote.Location = New System.Drawing.Point(79, 44)
        Me.txtNote.Multiline = True
        Me.txtNote.Name = "txtNote"
        Me.txtNote.Nascondi = False
        Me.txtNote.NumeroDecimali = 0
        Me.txtNote.SalvaStatoControllo = False
        Me.txtNote.SelezionaTestoSuFocus = True
        Me.txtNote.SimboloMigliaia = True
        Me.txtNote.Size = New System.Drawing.Size(370, 47)
        Me.txtNote.TabIndex = 387
        Me.txtNote.Tag = "Nome"
        Me.txtNote.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.MSTB_Stringa
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(17, 47)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(30, 13)
        Me.Label2.TabIndex = 388
        Me.Label2.Text = "Note"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.cmdSalva)
        Me.Panel1.Controls.Add(Me.cmdAnnulla)
        Me.Panel1.Controls.Add(Me.cmdOK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 502)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(496, 39)
        Me.Panel1.TabIndex = 2
        '
        'cmdSalva
        '
        Me.cmdSalva.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSalva.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdSalva.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdSalva.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdSalva.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSalva.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdSalva.FlatAppearance.BorderSize = 0
        Me.cmdSalva.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdSalva.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdSalva.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSalva.Image = My.Resources.Resources.Salva16
        Me.cmdSalva.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSalva.Location = New System.Drawing.Point(12, 6)
        Me.cmdSalva.Name = "cmdSalva"
        Me.cmdSalva.Nascondi = False
        Me.cmdSalva.Size = New System.Drawing.Size(79, 27)
        Me.cmdSalva.TabIndex = 0
        Me.cmdSalva.Tag = ""
        Me.cmdSalva.Text = " Salva"
        Me.cmdSalva.UseVisualStyleBackColor = True
        '
        'cmdAnnulla
        '
        Me.cmdAnnulla.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAnnulla.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAnnulla.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAnnulla.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnulla.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAnnulla.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnulla.FlatAppearance.BorderSize = 0
        Me.cmdAnnulla.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnulla.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnulla.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnulla.Image = My.Resources.Resources.Annulla16
        Me.cmdAnnulla.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAnnulla.Location = New System.Drawing.Point(408, 6)
        Me.cmdAnnulla.Name = "cmdAnnulla"
        Me.cmdAnnulla.Nascondi = False
        Me.cmdAnnulla.Size = New System.Drawing.Size(79, 27)
        Me.cmdAnnulla.TabIndex = 2
        Me.cmdAnnulla.Tag = ""
        Me.cmdAnnulla.Text = " Annulla"
        Me.cmdAnnulla.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOK.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOK.FlatAppearance.BorderSize = 0
        Me.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Image = My.Resources.Resources.printer16
        Me.cmdOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOK.Location = New System.Drawing.Point(323, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Nascondi = False
        Me.cmdOK.Size = New System.Drawing.Size(79, 27)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Tag = ""
        Me.cmdOK.Text = "   Stampa"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'chkMostraSempreMillesimi
        '
        Me.chkMostraSempreMillesimi.AutoSize = True
        Me.chkMostraSempreMillesimi.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraSempreMillesimi.Location = New System.Drawing.Point(255, 252)
        Me.chkMostraSempreMillesimi.Name = "chkMostraSempreMillesimi"
        Me.chkMostraSempreMillesimi.Nascondi = False
        Me.chkMostraSempreMillesimi.SalvaStatoControllo = False
        Me.chkMostraSempreMillesimi.Size = New System.Drawing.Size(140, 17)
        Me.chkMostraSempreMillesimi.TabIndex = 470
        Me.chkMostraSempreMillesimi.Text = "Mostra sempre i millesimi"
        Me.chkMostraSempreMillesimi.UseVisualStyleBackColor = False
        '
        'frmOS_SchedaPersonaleRendiconto
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(496, 604)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOS_SchedaPersonaleRendiconto"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmOS_SchedaPersonaleRendiconto"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.MsPanel1.ResumeLayout(False)
        Me.MsPanel1.PerformLayout()
        Me.pnlNote.ResumeLayout(False)
        Me.pnlNote.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents chkSaldoPrecedente As MSControls.MsCheckBox
    Friend WithEvents cmdAnnullaDal As MSControls.MSButton
    Friend WithEvents dtpDal As MSControls.MSDateTimePicker
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaAl As MSControls.MSButton
    Friend WithEvents dtpAl As MSControls.MSDateTimePicker
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkContiCorrenti As MSControls.MsCheckBox
    Friend WithEvents chkMostraVersamenti As MSControls.MsCheckBox
    Friend WithEvents chkRaggruppaInterni As MSControls.MsCheckBox
    Friend WithEvents chkInterni As MSControls.MsCheckBox
    Friend WithEvents chkSottoconti As MSControls.MsCheckBox
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents cmdImpostazioniGenerali As MSControls.MSButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cmdSalva As MSControls.MSButton
    Friend WithEvents cmdAnnulla As MSControls.MSButton
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents chkRegistrazioni As MSControls.MsCheckBox
    Friend WithEvents chkDescrizioniLunghe As MSControls.MsCheckBox
    Friend WithEvents chkMostraSaldoFinale As MSControls.MsCheckBox
    Friend WithEvents chkMostraTotaleDaVersare As MSControls.MsCheckBox
    Friend WithEvents chkSpeseCondominiali As MSControls.MsCheckBox
    Friend WithEvents chkSpesePersonali As MSControls.MsCheckBox
    Friend WithEvents pnlNote As MSControls.MsPanel
    Friend WithEvents cmdNote As MSControls.MSButton
    Friend WithEvents txtNote As MSControls.MSTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkEscludiIVA As MSControls.MsCheckBox
    Friend WithEvents chkNoteUI As MSControls.MsCheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkPeriodoNelTesto As MSControls.MsCheckBox
    Friend WithEvents lnkCC As MSControls.MSLinkLabel
    Friend WithEvents chkStampaSchedeVuote As MSControls.MsCheckBox
    Friend WithEvents chkDicituraSaldi As MSControls.MsCheckBox
    Friend WithEvents chkIntestatarioCC As MSControls.MsCheckBox
    Friend WithEvents chkMostraSempreMillesimi As MSControls.MsCheckBox
End Class
