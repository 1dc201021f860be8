<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMultidialogo_BPP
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMultidialogo_BPP))
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdAnnulla = New MSControls.MSButton()
        Me.cmdOK = New MSControls.MSButton()
        Me.MsPanel1 = New MSControls.MsPanel()
        Me.cmdInfoAutorizzazione = New MSControls.MSButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdRefreshAutorizzazione = New MSControls.MSButton()
        Me.cmbAutorizzazioni = New MSControls.MSComboBox(Me.components)
        Me.cmdBPP = New MSControls.MSButton()
        Me.lnkBollettini = New MSControls.MSLinkLabel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.MsBottomPanel.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.MsPanel1.SuspendLayout()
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
        Me.MsTopPanel.Logo = My.Resources.Resources.InvioBollettino48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(533, 64)
        Me.MsTopPanel.SottoTitolo = "Sottotitolo"
        Me.MsTopPanel.TabIndex = 8
        Me.MsTopPanel.Titolo = "Titolo"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.Panel1)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel1)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5.0!
        Me.MsBottomPanel.GradientPercentPosition = 90.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 64)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(533, 173)
        Me.MsBottomPanel.TabIndex = 9
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.cmdAnnulla)
        Me.Panel1.Controls.Add(Me.cmdOK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 133)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(533, 40)
        Me.Panel1.TabIndex = 2
        '
        'cmdAnnulla
        '
        Me.cmdAnnulla.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAnnulla.BackColor = System.Drawing.Color.Transparent
        Me.cmdAnnulla.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAnnulla.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAnnulla.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnulla.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnulla.FlatAppearance.BorderSize = 0
        Me.cmdAnnulla.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnulla.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnnulla.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnulla.Image = My.Resources.Resources.Annulla16
        Me.cmdAnnulla.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAnnulla.Location = New System.Drawing.Point(442, 6)
        Me.cmdAnnulla.Name = "cmdAnnulla"
        Me.cmdAnnulla.Nascondi = False
        Me.cmdAnnulla.Size = New System.Drawing.Size(79, 27)
        Me.cmdAnnulla.TabIndex = 1
        Me.cmdAnnulla.Tag = "Chiudi Senza Salvare"
        Me.cmdAnnulla.Text = " Annulla"
        Me.cmdAnnulla.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.Color.Transparent
        Me.cmdOK.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOK.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOK.FlatAppearance.BorderSize = 0
        Me.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Image = My.Resources.Resources.ok
        Me.cmdOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOK.Location = New System.Drawing.Point(357, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Nascondi = False
        Me.cmdOK.Size = New System.Drawing.Size(79, 27)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Tag = "SalvaChiudi"
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'MsPanel1
        '
        Me.MsPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel1.BackgroundImage = CType(resources.GetObject("MsPanel1.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.Controls.Add(Me.cmdInfoAutorizzazione)
        Me.MsPanel1.Controls.Add(Me.Label1)
        Me.MsPanel1.Controls.Add(Me.cmdRefreshAutorizzazione)
        Me.MsPanel1.Controls.Add(Me.cmbAutorizzazioni)
        Me.MsPanel1.Controls.Add(Me.cmdBPP)
        Me.MsPanel1.Controls.Add(Me.lnkBollettini)
        Me.MsPanel1.Controls.Add(Me.Label2)
        Me.MsPanel1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel1.Location = New System.Drawing.Point(12, 17)
        Me.MsPanel1.Logo = My.Resources.Resources.InvioBollettino32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(509, 110)
        Me.MsPanel1.TabIndex = 0
        Me.MsPanel1.Titolo = "Attività"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdInfoAutorizzazione
        '
        Me.cmdInfoAutorizzazione.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInfoAutorizzazione.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdInfoAutorizzazione.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdInfoAutorizzazione.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdInfoAutorizzazione.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdInfoAutorizzazione.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdInfoAutorizzazione.FlatAppearance.BorderSize = 0
        Me.cmdInfoAutorizzazione.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdInfoAutorizzazione.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdInfoAutorizzazione.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdInfoAutorizzazione.Image = My.Resources.Resources.Info16
        Me.cmdInfoAutorizzazione.Location = New System.Drawing.Point(475, 74)
        Me.cmdInfoAutorizzazione.Name = "cmdInfoAutorizzazione"
        Me.cmdInfoAutorizzazione.Nascondi = False
        Me.cmdInfoAutorizzazione.Size = New System.Drawing.Size(20, 23)
        Me.cmdInfoAutorizzazione.TabIndex = 466
        Me.cmdInfoAutorizzazione.Tag = ""
        Me.cmdInfoAutorizzazione.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(15, 79)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(75, 13)
        Me.Label1.TabIndex = 400
        Me.Label1.Text = "Autorizzazione"
        '
        'cmdRefreshAutorizzazione
        '
        Me.cmdRefreshAutorizzazione.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRefreshAutorizzazione.BackgroundImageClick = Nothing
        Me.cmdRefreshAutorizzazione.BackgroundImageHover = Nothing
        Me.cmdRefreshAutorizzazione.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdRefreshAutorizzazione.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRefreshAutorizzazione.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRefreshAutorizzazione.FlatAppearance.BorderSize = 0
        Me.cmdRefreshAutorizzazione.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdRefreshAutorizzazione.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdRefreshAutorizzazione.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRefreshAutorizzazione.Image = My.Resources.Resources.Refresh16
        Me.cmdRefreshAutorizzazione.Location = New System.Drawing.Point(449, 74)
        Me.cmdRefreshAutorizzazione.Name = "cmdRefreshAutorizzazione"
        Me.cmdRefreshAutorizzazione.Nascondi = False
        Me.cmdRefreshAutorizzazione.Size = New System.Drawing.Size(20, 23)
        Me.cmdRefreshAutorizzazione.TabIndex = 399
        Me.cmdRefreshAutorizzazione.Tag = ""
        Me.cmdRefreshAutorizzazione.UseVisualStyleBackColor = True
        '
        'cmbAutorizzazioni
        '
        Me.cmbAutorizzazioni.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbAutorizzazioni.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbAutorizzazioni.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAutorizzazioni.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbAutorizzazioni.FormattingEnabled = True
        Me.cmbAutorizzazioni.Location = New System.Drawing.Point(96, 76)
        Me.cmbAutorizzazioni.Name = "cmbAutorizzazioni"
        Me.cmbAutorizzazioni.Nascondi = False
        Me.cmbAutorizzazioni.NomeCampoDaVisualizzare = "sys_long_desc"
        Me.cmbAutorizzazioni.SalvaStatoControllo = False
        Me.cmbAutorizzazioni.Size = New System.Drawing.Size(347, 21)
        Me.cmbAutorizzazioni.TabIndex = 398
        Me.cmbAutorizzazioni.Tag = ""
        '
        'cmdBPP
        '
        Me.cmdBPP.BackColor = System.Drawing.Color.Transparent
        Me.cmdBPP.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdBPP.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdBPP.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdBPP.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBPP.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdBPP.FlatAppearance.BorderSize = 0
        Me.cmdBPP.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdBPP.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdBPP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdBPP.Image = My.Resources.Resources.Trova1_16
        Me.cmdBPP.Location = New System.Drawing.Point(96, 41)
        Me.cmdBPP.Name = "cmdBPP"
        Me.cmdBPP.Nascondi = False
        Me.cmdBPP.Size = New System.Drawing.Size(23, 23)
        Me.cmdBPP.TabIndex = 0
        Me.cmdBPP.Tag = ""
        Me.cmdBPP.UseVisualStyleBackColor = False
        '
        'lnkBollettini
        '
        Me.lnkBollettini.AggiornaLabel = False
        Me.lnkBollettini.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkBollettini.BackColor = System.Drawing.Color.Transparent
        Me.lnkBollettini.ControlloSecondario = False
        Me.lnkBollettini.DefaultTestoAttivo = Nothing
        Me.lnkBollettini.DescrizioneAttiva = True
        Me.lnkBollettini.DisabledLinkColor = System.Drawing.Color.Blue
        Me.lnkBollettini.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkBollettini.LinkColor = System.Drawing.Color.Blue
        Me.lnkBollettini.Location = New System.Drawing.Point(125, 45)
        Me.lnkBollettini.Name = "lnkBollettini"
        Me.lnkBollettini.Nascondi = False
        Me.lnkBollettini.NomeCampo = ""
        Me.lnkBollettini.NomeCampoDescrittivo = Nothing
        Me.lnkBollettini.NomeProcedura = ""
        Me.lnkBollettini.OggettoCollegato = Nothing
        Me.lnkBollettini.SalvaStatoControllo = False
        Me.lnkBollettini.Size = New System.Drawing.Size(370, 13)
        Me.lnkBollettini.TabIndex = 363
        Me.lnkBollettini.TabStop = True
        Me.lnkBollettini.Tag = ""
        Me.lnkBollettini.Text = "lnkBollettini"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(15, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 312
        Me.Label2.Text = "Bollettini"
        '
        'frmMultidialogo_BPP
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(533, 237)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMultidialogo_BPP"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmMultidialogo_BPP"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.MsPanel1.ResumeLayout(False)
        Me.MsPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cmdAnnulla As MSControls.MSButton
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents cmdBPP As MSControls.MSButton
    Friend WithEvents lnkBollettini As MSControls.MSLinkLabel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdRefreshAutorizzazione As MSControls.MSButton
    Friend WithEvents cmbAutorizzazioni As MSControls.MSComboBox
    Friend WithEvents cmdInfoAutorizzazione As MSControls.MSButton
End Class
