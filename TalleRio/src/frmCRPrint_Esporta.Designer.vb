<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCRPrint_Esporta
    Inherits System.Windows.Forms.Form

    'Form reimpostato dalla funzionalità di disposizione Windows Form.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCRPrint_Esporta))
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.pnlGecoonline = New MSControls.MsPanel()
        Me.cmdPubblicaNotizia = New MSControls.MSButton()
        Me.cmdPubblicaDocumento = New MSControls.MSButton()
        Me.pnlOldOnline = New MSControls.MsPanel()
        Me.chkOldIgnoraEsercizio = New MSControls.MsCheckBox()
        Me.cmdOldEsportaFileUnicoWeb = New MSControls.MSButton()
        Me.cmdOldEsportaFilePersonaliWeb = New MSControls.MSButton()
        Me.chkOldEliminaFileDopoInvio = New MSControls.MsCheckBox()
        Me.chkOldSovrascriviFileSuSito = New MSControls.MsCheckBox()
        Me.pnlAllegati = New MSControls.MsPanel()
        Me.lblRiferimentoAllegatoA = New System.Windows.Forms.Label()
        Me.chkSincronizzaSito = New MSControls.MsCheckBox()
        Me.lblInfoSito = New System.Windows.Forms.Label()
        Me.cmdAllegato = New MSControls.MSButton()
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.cmdOutlook = New MSControls.MSButton()
        Me.chkEsportaPersonaliEUnico = New MSControls.MsCheckBox()
        Me.chkEsportaFileTemporaneoLocale = New MSControls.MsCheckBox()
        Me.cmdEsportaFileUnico = New MSControls.MSButton()
        Me.cmdEsportaFilePersonali = New MSControls.MSButton()
        Me.chkApriFile = New MSControls.MsCheckBox()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.MsBottomPanel.SuspendLayout()
        Me.pnlGecoonline.SuspendLayout()
        Me.pnlOldOnline.SuspendLayout()
        Me.pnlAllegati.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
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
        Me.MsTopPanel.Size = New System.Drawing.Size(460, 63)
        Me.MsTopPanel.SottoTitolo = "????????????"
        Me.MsTopPanel.TabIndex = 69
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "????????????"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlGecoonline)
        Me.MsBottomPanel.Controls.Add(Me.pnlOldOnline)
        Me.MsBottomPanel.Controls.Add(Me.pnlAllegati)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel2)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 5.0!
        Me.MsBottomPanel.GradientPercentPosition = 80.0!
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(460, 462)
        Me.MsBottomPanel.TabIndex = 70
        '
        'pnlGecoonline
        '
        Me.pnlGecoonline.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlGecoonline.BackColor = System.Drawing.Color.Transparent
        Me.pnlGecoonline.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlGecoonline.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlGecoonline.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlGecoonline.Controls.Add(Me.cmdPubblicaNotizia)
        Me.pnlGecoonline.Controls.Add(Me.cmdPubblicaDocumento)
        Me.pnlGecoonline.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlGecoonline.Location = New System.Drawing.Point(12, 310)
        Me.pnlGecoonline.Logo = My.Resources.Resources.GeCoOnline_Upload32
        Me.pnlGecoonline.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlGecoonline.MostraLogo = True
        Me.pnlGecoonline.Name = "pnlGecoonline"
        Me.pnlGecoonline.SalvaStatoControllo = False
        Me.pnlGecoonline.Size = New System.Drawing.Size(439, 140)
        Me.pnlGecoonline.TabIndex = 295
        Me.pnlGecoonline.Titolo = "Sito condominiale"
        Me.pnlGecoonline.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlGecoonline.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdPubblicaNotizia
        '
        Me.cmdPubblicaNotizia.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdPubblicaNotizia.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdPubblicaNotizia.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdPubblicaNotizia.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdPubblicaNotizia.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdPubblicaNotizia.FlatAppearance.BorderSize = 0
        Me.cmdPubblicaNotizia.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdPubblicaNotizia.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdPubblicaNotizia.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPubblicaNotizia.Image = My.Resources.Resources.Gecoonline_Notizia16
        Me.cmdPubblicaNotizia.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPubblicaNotizia.Location = New System.Drawing.Point(33, 46)
        Me.cmdPubblicaNotizia.Name = "cmdPubblicaNotizia"
        Me.cmdPubblicaNotizia.Nascondi = False
        Me.cmdPubblicaNotizia.Size = New System.Drawing.Size(144, 27)
        Me.cmdPubblicaNotizia.TabIndex = 279
        Me.cmdPubblicaNotizia.Tag = ""
        Me.cmdPubblicaNotizia.Text = "  Pubblica una notizia"
        Me.cmdPubblicaNotizia.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPubblicaNotizia.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdPubblicaNotizia.UseVisualStyleBackColor = True
        '
        'cmdPubblicaDocumento
        '
        Me.cmdPubblicaDocumento.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdPubblicaDocumento.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdPubblicaDocumento.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdPubblicaDocumento.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdPubblicaDocumento.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdPubblicaDocumento.FlatAppearance.BorderSize = 0
        Me.cmdPubblicaDocumento.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdPubblicaDocumento.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdPubblicaDocumento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPubblicaDocumento.Image = My.Resources.Resources.GeCoOnline_Documento16
        Me.cmdPubblicaDocumento.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPubblicaDocumento.Location = New System.Drawing.Point(192, 46)
        Me.cmdPubblicaDocumento.Name = "cmdPubblicaDocumento"
        Me.cmdPubblicaDocumento.Nascondi = False
        Me.cmdPubblicaDocumento.Size = New System.Drawing.Size(214, 27)
        Me.cmdPubblicaDocumento.TabIndex = 278
        Me.cmdPubblicaDocumento.Tag = ""
        Me.cmdPubblicaDocumento.Text = "  Pubblica come documento generico"
        Me.cmdPubblicaDocumento.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPubblicaDocumento.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdPubblicaDocumento.UseVisualStyleBackColor = True
        '
        'pnlOldOnline
        '
        Me.pnlOldOnline.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlOldOnline.BackColor = System.Drawing.Color.Transparent
        Me.pnlOldOnline.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlOldOnline.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlOldOnline.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlOldOnline.Controls.Add(Me.chkOldIgnoraEsercizio)
        Me.pnlOldOnline.Controls.Add(Me.cmdOldEsportaFileUnicoWeb)
        Me.pnlOldOnline.Controls.Add(Me.cmdOldEsportaFilePersonaliWeb)
        Me.pnlOldOnline.Controls.Add(Me.chkOldEliminaFileDopoInvio)
        Me.pnlOldOnline.Controls.Add(Me.chkOldSovrascriviFileSuSito)
        Me.pnlOldOnline.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlOldOnline.Location = New System.Drawing.Point(3, 333)
        Me.pnlOldOnline.Logo = My.Resources.Resources.Online32
        Me.pnlOldOnline.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlOldOnline.MostraLogo = True
        Me.pnlOldOnline.Name = "pnlOldOnline"
        Me.pnlOldOnline.SalvaStatoControllo = False
        Me.pnlOldOnline.Size = New System.Drawing.Size(437, 114)
        Me.pnlOldOnline.TabIndex = 298
        Me.pnlOldOnline.Titolo = "Esporta sul sito"
        Me.pnlOldOnline.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlOldOnline.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkOldIgnoraEsercizio
        '
        Me.chkOldIgnoraEsercizio.AutoSize = True
        Me.chkOldIgnoraEsercizio.Location = New System.Drawing.Point(31, 76)
        Me.chkOldIgnoraEsercizio.Name = "chkOldIgnoraEsercizio"
        Me.chkOldIgnoraEsercizio.Nascondi = False
        Me.chkOldIgnoraEsercizio.SalvaStatoControllo = False
        Me.chkOldIgnoraEsercizio.Size = New System.Drawing.Size(211, 17)
        Me.chkOldIgnoraEsercizio.TabIndex = 388
        Me.chkOldIgnoraEsercizio.Text = "Non collegare il documento all'esercizio"
        Me.chkOldIgnoraEsercizio.UseVisualStyleBackColor = True
        '
        'cmdOldEsportaFileUnicoWeb
        '
        Me.cmdOldEsportaFileUnicoWeb.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOldEsportaFileUnicoWeb.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOldEsportaFileUnicoWeb.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOldEsportaFileUnicoWeb.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOldEsportaFileUnicoWeb.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOldEsportaFileUnicoWeb.FlatAppearance.BorderSize = 0
        Me.cmdOldEsportaFileUnicoWeb.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOldEsportaFileUnicoWeb.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdOldEsportaFileUnicoWeb.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOldEsportaFileUnicoWeb.Image = My.Resources.Resources.Upload_1_16
        Me.cmdOldEsportaFileUnicoWeb.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOldEsportaFileUnicoWeb.Location = New System.Drawing.Point(28, 40)
        Me.cmdOldEsportaFileUnicoWeb.Name = "cmdOldEsportaFileUnicoWeb"
        Me.cmdOldEsportaFileUnicoWeb.Nascondi = False
        Me.cmdOldEsportaFileUnicoWeb.Size = New System.Drawing.Size(144, 27)
        Me.cmdOldEsportaFileUnicoWeb.TabIndex = 279
        Me.cmdOldEsportaFileUnicoWeb.Tag = ""
        Me.cmdOldEsportaFileUnicoWeb.Text = "  Esporta file unico"
        Me.cmdOldEsportaFileUnicoWeb.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOldEsportaFileUnicoWeb.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdOldEsportaFileUnicoWeb.UseVisualStyleBackColor = True
        '
        'cmdOldEsportaFilePersonaliWeb
        '
        Me.cmdOldEsportaFilePersonaliWeb.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOldEsportaFilePersonaliWeb.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOldEsportaFilePersonaliWeb.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOldEsportaFilePersonaliWeb.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOldEsportaFilePersonaliWeb.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOldEsportaFilePersonaliWeb.FlatAppearance.BorderSize = 0
        Me.cmdOldEsportaFilePersonaliWeb.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOldEsportaFilePersonaliWeb.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdOldEsportaFilePersonaliWeb.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOldEsportaFilePersonaliWeb.Image = My.Resources.Resources.Pdf16
        Me.cmdOldEsportaFilePersonaliWeb.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOldEsportaFilePersonaliWeb.Location = New System.Drawing.Point(232, 40)
        Me.cmdOldEsportaFilePersonaliWeb.Name = "cmdOldEsportaFilePersonaliWeb"
        Me.cmdOldEsportaFilePersonaliWeb.Nascondi = False
        Me.cmdOldEsportaFilePersonaliWeb.Size = New System.Drawing.Size(142, 27)
        Me.cmdOldEsportaFilePersonaliWeb.TabIndex = 278
        Me.cmdOldEsportaFilePersonaliWeb.Tag = ""
        Me.cmdOldEsportaFilePersonaliWeb.Text = "  Esporta file personali"
        Me.cmdOldEsportaFilePersonaliWeb.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOldEsportaFilePersonaliWeb.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdOldEsportaFilePersonaliWeb.UseVisualStyleBackColor = True
        '
        'chkOldEliminaFileDopoInvio
        '
        Me.chkOldEliminaFileDopoInvio.AutoSize = True
        Me.chkOldEliminaFileDopoInvio.Checked = True
        Me.chkOldEliminaFileDopoInvio.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOldEliminaFileDopoInvio.Location = New System.Drawing.Point(31, 101)
        Me.chkOldEliminaFileDopoInvio.Name = "chkOldEliminaFileDopoInvio"
        Me.chkOldEliminaFileDopoInvio.Nascondi = False
        Me.chkOldEliminaFileDopoInvio.SalvaStatoControllo = False
        Me.chkOldEliminaFileDopoInvio.Size = New System.Drawing.Size(163, 17)
        Me.chkOldEliminaFileDopoInvio.TabIndex = 377
        Me.chkOldEliminaFileDopoInvio.Text = "Elimina i file locali dopo l'invio"
        Me.chkOldEliminaFileDopoInvio.UseVisualStyleBackColor = True
        '
        'chkOldSovrascriviFileSuSito
        '
        Me.chkOldSovrascriviFileSuSito.AutoSize = True
        Me.chkOldSovrascriviFileSuSito.Checked = True
        Me.chkOldSovrascriviFileSuSito.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOldSovrascriviFileSuSito.Location = New System.Drawing.Point(200, 101)
        Me.chkOldSovrascriviFileSuSito.Name = "chkOldSovrascriviFileSuSito"
        Me.chkOldSovrascriviFileSuSito.Nascondi = False
        Me.chkOldSovrascriviFileSuSito.SalvaStatoControllo = False
        Me.chkOldSovrascriviFileSuSito.Size = New System.Drawing.Size(184, 17)
        Me.chkOldSovrascriviFileSuSito.TabIndex = 378
        Me.chkOldSovrascriviFileSuSito.Text = "Sovrascrivi se già presenti sul sito"
        Me.chkOldSovrascriviFileSuSito.UseVisualStyleBackColor = True
        '
        'pnlAllegati
        '
        Me.pnlAllegati.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlAllegati.BackColor = System.Drawing.Color.Transparent
        Me.pnlAllegati.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlAllegati.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlAllegati.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlAllegati.Controls.Add(Me.lblRiferimentoAllegatoA)
        Me.pnlAllegati.Controls.Add(Me.chkSincronizzaSito)
        Me.pnlAllegati.Controls.Add(Me.lblInfoSito)
        Me.pnlAllegati.Controls.Add(Me.cmdAllegato)
        Me.pnlAllegati.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlAllegati.Location = New System.Drawing.Point(12, 170)
        Me.pnlAllegati.Logo = My.Resources.Resources.Attach3_32
        Me.pnlAllegati.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlAllegati.MostraLogo = True
        Me.pnlAllegati.Name = "pnlAllegati"
        Me.pnlAllegati.SalvaStatoControllo = False
        Me.pnlAllegati.Size = New System.Drawing.Size(439, 134)
        Me.pnlAllegati.TabIndex = 296
        Me.pnlAllegati.Titolo = "Trasforma in allegato"
        Me.pnlAllegati.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlAllegati.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'lblRiferimentoAllegatoA
        '
        Me.lblRiferimentoAllegatoA.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRiferimentoAllegatoA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRiferimentoAllegatoA.Location = New System.Drawing.Point(28, 46)
        Me.lblRiferimentoAllegatoA.Name = "lblRiferimentoAllegatoA"
        Me.lblRiferimentoAllegatoA.Size = New System.Drawing.Size(399, 13)
        Me.lblRiferimentoAllegatoA.TabIndex = 405
        Me.lblRiferimentoAllegatoA.Text = "lblRiferimentoAllegatoA"
        '
        'chkSincronizzaSito
        '
        Me.chkSincronizzaSito.AutoSize = True
        Me.chkSincronizzaSito.Checked = True
        Me.chkSincronizzaSito.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSincronizzaSito.Location = New System.Drawing.Point(31, 71)
        Me.chkSincronizzaSito.Name = "chkSincronizzaSito"
        Me.chkSincronizzaSito.Nascondi = False
        Me.chkSincronizzaSito.SalvaStatoControllo = False
        Me.chkSincronizzaSito.Size = New System.Drawing.Size(180, 17)
        Me.chkSincronizzaSito.TabIndex = 404
        Me.chkSincronizzaSito.Text = "Invia subito sul sito condominiale"
        Me.chkSincronizzaSito.UseVisualStyleBackColor = True
        '
        'lblInfoSito
        '
        Me.lblInfoSito.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfoSito.AutoSize = True
        Me.lblInfoSito.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfoSito.Location = New System.Drawing.Point(219, 72)
        Me.lblInfoSito.Name = "lblInfoSito"
        Me.lblInfoSito.Size = New System.Drawing.Size(53, 13)
        Me.lblInfoSito.TabIndex = 402
        Me.lblInfoSito.Text = "lblInfoSito"
        '
        'cmdAllegato
        '
        Me.cmdAllegato.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdAllegato.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdAllegato.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAllegato.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAllegato.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAllegato.FlatAppearance.BorderSize = 0
        Me.cmdAllegato.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAllegato.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdAllegato.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAllegato.Image = My.Resources.Resources.Attach3_16
        Me.cmdAllegato.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAllegato.Location = New System.Drawing.Point(28, 94)
        Me.cmdAllegato.Name = "cmdAllegato"
        Me.cmdAllegato.Nascondi = False
        Me.cmdAllegato.Size = New System.Drawing.Size(163, 27)
        Me.cmdAllegato.TabIndex = 279
        Me.cmdAllegato.Tag = ""
        Me.cmdAllegato.Text = "  Trasforma in allegato"
        Me.cmdAllegato.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAllegato.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdAllegato.UseVisualStyleBackColor = True
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.cmdOutlook)
        Me.MsPanel2.Controls.Add(Me.chkEsportaPersonaliEUnico)
        Me.MsPanel2.Controls.Add(Me.chkEsportaFileTemporaneoLocale)
        Me.MsPanel2.Controls.Add(Me.cmdEsportaFileUnico)
        Me.MsPanel2.Controls.Add(Me.cmdEsportaFilePersonali)
        Me.MsPanel2.Controls.Add(Me.chkApriFile)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(12, 6)
        Me.MsPanel2.Logo = My.Resources.Resources.Salva
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(439, 158)
        Me.MsPanel2.TabIndex = 294
        Me.MsPanel2.Titolo = "Salva file su disco"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmdOutlook
        '
        Me.cmdOutlook.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdOutlook.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdOutlook.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdOutlook.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOutlook.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOutlook.FlatAppearance.BorderSize = 0
        Me.cmdOutlook.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdOutlook.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdOutlook.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOutlook.Image = My.Resources.Resources.Email2_16
        Me.cmdOutlook.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOutlook.Location = New System.Drawing.Point(28, 84)
        Me.cmdOutlook.Name = "cmdOutlook"
        Me.cmdOutlook.Nascondi = False
        Me.cmdOutlook.Size = New System.Drawing.Size(142, 27)
        Me.cmdOutlook.TabIndex = 407
        Me.cmdOutlook.Tag = ""
        Me.cmdOutlook.Text = "  Invia con Outlook"
        Me.cmdOutlook.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOutlook.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdOutlook.UseVisualStyleBackColor = True
        Me.cmdOutlook.Visible = False
        '
        'chkEsportaPersonaliEUnico
        '
        Me.chkEsportaPersonaliEUnico.AutoSize = True
        Me.chkEsportaPersonaliEUnico.Checked = True
        Me.chkEsportaPersonaliEUnico.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEsportaPersonaliEUnico.Location = New System.Drawing.Point(178, 121)
        Me.chkEsportaPersonaliEUnico.Name = "chkEsportaPersonaliEUnico"
        Me.chkEsportaPersonaliEUnico.Nascondi = False
        Me.chkEsportaPersonaliEUnico.SalvaStatoControllo = False
        Me.chkEsportaPersonaliEUnico.Size = New System.Drawing.Size(147, 17)
        Me.chkEsportaPersonaliEUnico.TabIndex = 380
        Me.chkEsportaPersonaliEUnico.Text = "Esporta anche il file unico"
        Me.chkEsportaPersonaliEUnico.UseVisualStyleBackColor = True
        '
        'chkEsportaFileTemporaneoLocale
        '
        Me.chkEsportaFileTemporaneoLocale.AutoSize = True
        Me.chkEsportaFileTemporaneoLocale.Checked = True
        Me.chkEsportaFileTemporaneoLocale.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEsportaFileTemporaneoLocale.Location = New System.Drawing.Point(178, 81)
        Me.chkEsportaFileTemporaneoLocale.Name = "chkEsportaFileTemporaneoLocale"
        Me.chkEsportaFileTemporaneoLocale.Nascondi = False
        Me.chkEsportaFileTemporaneoLocale.SalvaStatoControllo = False
        Me.chkEsportaFileTemporaneoLocale.Size = New System.Drawing.Size(193, 17)
        Me.chkEsportaFileTemporaneoLocale.TabIndex = 379
        Me.chkEsportaFileTemporaneoLocale.Text = "Esporta in un file temporaneo (PDF)"
        Me.chkEsportaFileTemporaneoLocale.UseVisualStyleBackColor = True
        '
        'cmdEsportaFileUnico
        '
        Me.cmdEsportaFileUnico.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdEsportaFileUnico.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdEsportaFileUnico.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdEsportaFileUnico.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEsportaFileUnico.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEsportaFileUnico.FlatAppearance.BorderSize = 0
        Me.cmdEsportaFileUnico.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaFileUnico.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaFileUnico.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEsportaFileUnico.Image = My.Resources.Resources.Salva16
        Me.cmdEsportaFileUnico.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaFileUnico.Location = New System.Drawing.Point(28, 52)
        Me.cmdEsportaFileUnico.Name = "cmdEsportaFileUnico"
        Me.cmdEsportaFileUnico.Nascondi = False
        Me.cmdEsportaFileUnico.Size = New System.Drawing.Size(142, 27)
        Me.cmdEsportaFileUnico.TabIndex = 279
        Me.cmdEsportaFileUnico.Tag = ""
        Me.cmdEsportaFileUnico.Text = "  Esporta file unico"
        Me.cmdEsportaFileUnico.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaFileUnico.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdEsportaFileUnico.UseVisualStyleBackColor = True
        '
        'cmdEsportaFilePersonali
        '
        Me.cmdEsportaFilePersonali.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdEsportaFilePersonali.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdEsportaFilePersonali.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdEsportaFilePersonali.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEsportaFilePersonali.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEsportaFilePersonali.FlatAppearance.BorderSize = 0
        Me.cmdEsportaFilePersonali.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaFilePersonali.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdEsportaFilePersonali.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEsportaFilePersonali.Image = My.Resources.Resources.Pdf16
        Me.cmdEsportaFilePersonali.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaFilePersonali.Location = New System.Drawing.Point(28, 115)
        Me.cmdEsportaFilePersonali.Name = "cmdEsportaFilePersonali"
        Me.cmdEsportaFilePersonali.Nascondi = False
        Me.cmdEsportaFilePersonali.Size = New System.Drawing.Size(142, 27)
        Me.cmdEsportaFilePersonali.TabIndex = 278
        Me.cmdEsportaFilePersonali.Tag = ""
        Me.cmdEsportaFilePersonali.Text = "  Esporta file personali"
        Me.cmdEsportaFilePersonali.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEsportaFilePersonali.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdEsportaFilePersonali.UseVisualStyleBackColor = True
        '
        'chkApriFile
        '
        Me.chkApriFile.AutoSize = True
        Me.chkApriFile.Checked = True
        Me.chkApriFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkApriFile.Location = New System.Drawing.Point(178, 58)
        Me.chkApriFile.Name = "chkApriFile"
        Me.chkApriFile.Nascondi = False
        Me.chkApriFile.SalvaStatoControllo = False
        Me.chkApriFile.Size = New System.Drawing.Size(198, 17)
        Me.chkApriFile.TabIndex = 378
        Me.chkApriFile.Text = "Apri automaticamente il file esportato"
        Me.chkApriFile.UseVisualStyleBackColor = True
        '
        'frmCRPrint_Esporta
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 525)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCRPrint_Esporta"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmCRPrint_EsportaNew"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.pnlGecoonline.ResumeLayout(False)
        Me.pnlGecoonline.PerformLayout()
        Me.pnlOldOnline.ResumeLayout(False)
        Me.pnlOldOnline.PerformLayout()
        Me.pnlAllegati.ResumeLayout(False)
        Me.pnlAllegati.PerformLayout()
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents pnlAllegati As MSControls.MsPanel
    Friend WithEvents lblRiferimentoAllegatoA As System.Windows.Forms.Label
    Friend WithEvents chkSincronizzaSito As MSControls.MsCheckBox
    Friend WithEvents lblInfoSito As System.Windows.Forms.Label
    Friend WithEvents cmdAllegato As MSControls.MSButton
    Friend WithEvents pnlGecoonline As MSControls.MsPanel
    Friend WithEvents cmdPubblicaNotizia As MSControls.MSButton
    Friend WithEvents cmdPubblicaDocumento As MSControls.MSButton
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents chkEsportaPersonaliEUnico As MSControls.MsCheckBox
    Friend WithEvents chkEsportaFileTemporaneoLocale As MSControls.MsCheckBox
    Friend WithEvents cmdEsportaFileUnico As MSControls.MSButton
    Friend WithEvents cmdEsportaFilePersonali As MSControls.MSButton
    Friend WithEvents chkApriFile As MSControls.MsCheckBox
    Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmdOutlook As MSControls.MSButton
    Friend WithEvents pnlOldOnline As MSControls.MsPanel
    Friend WithEvents chkOldIgnoraEsercizio As MSControls.MsCheckBox
    Friend WithEvents cmdOldEsportaFileUnicoWeb As MSControls.MSButton
    Friend WithEvents cmdOldEsportaFilePersonaliWeb As MSControls.MSButton
    Friend WithEvents chkOldEliminaFileDopoInvio As MSControls.MsCheckBox
    Friend WithEvents chkOldSovrascriviFileSuSito As MSControls.MsCheckBox
End Class
