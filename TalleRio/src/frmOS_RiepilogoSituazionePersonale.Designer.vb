<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOS_RiepilogoSituazionePersonale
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
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOS_RiepilogoSituazionePersonale))
        Me.MsTopPanel = New MSControls.MSTopPanel
        Me.MsBottomPanel = New MSControls.MSBottomPanel
        Me.MsPanel2 = New MSControls.MsPanel
        Me.Label1 = New System.Windows.Forms.Label
        Me.optRateImporto = New System.Windows.Forms.RadioButton
        Me.optRateSaldo = New System.Windows.Forms.RadioButton
        Me.chkMostraVersamenti = New MSControls.MsCheckBox
        Me.chkCC = New MSControls.MsCheckBox
        Me.chkMostraSpesePersonali = New MSControls.MsCheckBox
        Me.MsPanel1 = New MSControls.MsPanel
        Me.cmdImpostazioniGenerali = New MSControls.MSButton
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.cmdSalva = New MSControls.MSButton
        Me.cmdAnnulla = New MSControls.MSButton
        Me.cmdOK = New MSControls.MSButton
        Me.optRateImportoVersatoSaldo = New System.Windows.Forms.RadioButton
        Me.MsBottomPanel.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.MsPanel1.SuspendLayout()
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
        Me.MsTopPanel.Logo = Global.TalleRio.My.Resources.Resources.Impostazioni48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(420, 63)
        Me.MsTopPanel.SottoTitolo = "????????????"
        Me.MsTopPanel.TabIndex = 58
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "????????????"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.MsPanel2)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel1)
        Me.MsBottomPanel.Controls.Add(Me.Panel1)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5.0!
        Me.MsBottomPanel.GradientPercentPosition = 80.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(420, 295)
        Me.MsBottomPanel.TabIndex = 59
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = Global.TalleRio.My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.optRateImportoVersatoSaldo)
        Me.MsPanel2.Controls.Add(Me.Label1)
        Me.MsPanel2.Controls.Add(Me.optRateImporto)
        Me.MsPanel2.Controls.Add(Me.optRateSaldo)
        Me.MsPanel2.Controls.Add(Me.chkMostraVersamenti)
        Me.MsPanel2.Controls.Add(Me.chkCC)
        Me.MsPanel2.Controls.Add(Me.chkMostraSpesePersonali)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(12, 93)
        Me.MsPanel2.Logo = Global.TalleRio.My.Resources.Resources.Impostazioni32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(395, 157)
        Me.MsPanel2.TabIndex = 1
        Me.MsPanel2.Titolo = "Opzioni specifiche per questa stampa"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 13)
        Me.Label1.TabIndex = 386
        Me.Label1.Text = "Mostra le rate come"
        '
        'optRateImporto
        '
        Me.optRateImporto.Checked = True
        Me.optRateImporto.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optRateImporto.Location = New System.Drawing.Point(28, 71)
        Me.optRateImporto.Name = "optRateImporto"
        Me.optRateImporto.Size = New System.Drawing.Size(95, 21)
        Me.optRateImporto.TabIndex = 384
        Me.optRateImporto.TabStop = True
        Me.optRateImporto.Text = "Importo"
        Me.optRateImporto.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optRateImporto.UseVisualStyleBackColor = True
        '
        'optRateSaldo
        '
        Me.optRateSaldo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optRateSaldo.Location = New System.Drawing.Point(28, 94)
        Me.optRateSaldo.Name = "optRateSaldo"
        Me.optRateSaldo.Size = New System.Drawing.Size(95, 21)
        Me.optRateSaldo.TabIndex = 385
        Me.optRateSaldo.Text = "Saldo"
        Me.optRateSaldo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optRateSaldo.UseVisualStyleBackColor = True
        '
        'chkMostraVersamenti
        '
        Me.chkMostraVersamenti.AutoSize = True
        Me.chkMostraVersamenti.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraVersamenti.Location = New System.Drawing.Point(202, 52)
        Me.chkMostraVersamenti.Name = "chkMostraVersamenti"
        Me.chkMostraVersamenti.Nascondi = False
        Me.chkMostraVersamenti.SalvaStatoControllo = False
        Me.chkMostraVersamenti.Size = New System.Drawing.Size(112, 17)
        Me.chkMostraVersamenti.TabIndex = 376
        Me.chkMostraVersamenti.Text = "Mostra versamenti"
        Me.chkMostraVersamenti.UseVisualStyleBackColor = False
        '
        'chkCC
        '
        Me.chkCC.AutoSize = True
        Me.chkCC.BackColor = System.Drawing.Color.Transparent
        Me.chkCC.Location = New System.Drawing.Point(202, 98)
        Me.chkCC.Name = "chkCC"
        Me.chkCC.Nascondi = False
        Me.chkCC.SalvaStatoControllo = False
        Me.chkCC.Size = New System.Drawing.Size(130, 17)
        Me.chkCC.TabIndex = 2
        Me.chkCC.Text = "Mostra conto corrente"
        Me.chkCC.UseVisualStyleBackColor = False
        '
        'chkMostraSpesePersonali
        '
        Me.chkMostraSpesePersonali.AutoSize = True
        Me.chkMostraSpesePersonali.BackColor = System.Drawing.Color.Transparent
        Me.chkMostraSpesePersonali.Location = New System.Drawing.Point(202, 75)
        Me.chkMostraSpesePersonali.Name = "chkMostraSpesePersonali"
        Me.chkMostraSpesePersonali.Nascondi = False
        Me.chkMostraSpesePersonali.SalvaStatoControllo = False
        Me.chkMostraSpesePersonali.Size = New System.Drawing.Size(134, 17)
        Me.chkMostraSpesePersonali.TabIndex = 377
        Me.chkMostraSpesePersonali.Text = "Mostra spese personali"
        Me.chkMostraSpesePersonali.UseVisualStyleBackColor = False
        '
        'MsPanel1
        '
        Me.MsPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel1.BackgroundImage = CType(resources.GetObject("MsPanel1.BackgroundImage"), System.Drawing.Image)
        Me.MsPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.Controls.Add(Me.cmdImpostazioniGenerali)
        Me.MsPanel1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel1.Location = New System.Drawing.Point(9, 6)
        Me.MsPanel1.Logo = Global.TalleRio.My.Resources.Resources.Impostazioni32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(398, 81)
        Me.MsPanel1.TabIndex = 0
        Me.MsPanel1.Titolo = "Opzioni generali di stampa"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdImpostazioniGenerali
        '
        Me.cmdImpostazioniGenerali.BackColor = System.Drawing.Color.Transparent
        Me.cmdImpostazioniGenerali.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdImpostazioniGenerali.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdImpostazioniGenerali.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdImpostazioniGenerali.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdImpostazioniGenerali.FlatAppearance.BorderSize = 0
        Me.cmdImpostazioniGenerali.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdImpostazioniGenerali.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdImpostazioniGenerali.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdImpostazioniGenerali.Image = Global.TalleRio.My.Resources.Resources.Impostazioni16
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
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.cmdSalva)
        Me.Panel1.Controls.Add(Me.cmdAnnulla)
        Me.Panel1.Controls.Add(Me.cmdOK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 256)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(420, 39)
        Me.Panel1.TabIndex = 2
        '
        'cmdSalva
        '
        Me.cmdSalva.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSalva.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdSalva.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdSalva.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdSalva.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSalva.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdSalva.FlatAppearance.BorderSize = 0
        Me.cmdSalva.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdSalva.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdSalva.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSalva.Image = Global.TalleRio.My.Resources.Resources.Salva16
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
        Me.cmdAnnulla.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdAnnulla.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdAnnulla.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnnulla.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAnnulla.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnnulla.FlatAppearance.BorderSize = 0
        Me.cmdAnnulla.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnulla.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdAnnulla.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnnulla.Image = Global.TalleRio.My.Resources.Resources.Annulla16
        Me.cmdAnnulla.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAnnulla.Location = New System.Drawing.Point(332, 6)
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
        Me.cmdOK.BackgroundImageClick = Global.TalleRio.My.Resources.Resources.MSButtonClick
        Me.cmdOK.BackgroundImageHover = Global.TalleRio.My.Resources.Resources.MSButtonHover
        Me.cmdOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOK.FlatAppearance.BorderSize = 0
        Me.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Image = Global.TalleRio.My.Resources.Resources.printer16
        Me.cmdOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOK.Location = New System.Drawing.Point(247, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Nascondi = False
        Me.cmdOK.Size = New System.Drawing.Size(79, 27)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Tag = ""
        Me.cmdOK.Text = "   Stampa"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'optRateImportoVersatoSaldo
        '
        Me.optRateImportoVersatoSaldo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optRateImportoVersatoSaldo.Location = New System.Drawing.Point(28, 116)
        Me.optRateImportoVersatoSaldo.Name = "optRateImportoVersatoSaldo"
        Me.optRateImportoVersatoSaldo.Size = New System.Drawing.Size(147, 21)
        Me.optRateImportoVersatoSaldo.TabIndex = 387
        Me.optRateImportoVersatoSaldo.Text = "Importo, versato e saldo"
        Me.optRateImportoVersatoSaldo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optRateImportoVersatoSaldo.UseVisualStyleBackColor = True
        '
        'frmOS_RiepilogoSituazionePersonale
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(420, 358)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOS_RiepilogoSituazionePersonale"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmOS_RiepilogoSituazionePersonale"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.MsPanel1.ResumeLayout(False)
        Me.MsPanel1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents chkCC As MSControls.MsCheckBox
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents cmdImpostazioniGenerali As MSControls.MSButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cmdSalva As MSControls.MSButton
    Friend WithEvents cmdAnnulla As MSControls.MSButton
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents chkMostraSpesePersonali As MSControls.MsCheckBox
    Friend WithEvents chkMostraVersamenti As MSControls.MsCheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents optRateImporto As System.Windows.Forms.RadioButton
    Friend WithEvents optRateSaldo As System.Windows.Forms.RadioButton
    Friend WithEvents optRateImportoVersatoSaldo As System.Windows.Forms.RadioButton
End Class
