<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOS_RicevutaVersamento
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOS_RicevutaVersamento))
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.MsPanel2 = New MSControls.MsPanel()
        Me.chkIncludiDatiCatastaliUI = New MSControls.MsCheckBox()
        Me.chkAumentaSpazioCausale = New MSControls.MsCheckBox()
        Me.chkStampaDiSeguito = New MSControls.MsCheckBox()
        Me.chkStampaNumeroRicevuta = New MSControls.MsCheckBox()
        Me.chkNascondiBarCode = New MSControls.MsCheckBox()
        Me.chkSoloBarCodeUguale = New MSControls.MsCheckBox()
        Me.chkRicevutaCumulativa = New MSControls.MsCheckBox()
        Me.chkDettagliRegistrazione = New MSControls.MsCheckBox()
        Me.chkNumeroCCInveceDiIBAN = New MSControls.MsCheckBox()
        Me.chkCausaleACapo = New MSControls.MsCheckBox()
        Me.chkImportoTestualeGrassetto = New MSControls.MsCheckBox()
        Me.chkNascondiRiferimentiUI = New MSControls.MsCheckBox()
        Me.chkMeseEsteso = New MSControls.MsCheckBox()
        Me.chkSingolaCopia = New MSControls.MsCheckBox()
        Me.chkIncludiDatiCC = New MSControls.MsCheckBox()
        Me.chkLetteraAccompagnamento = New MSControls.MsCheckBox()
        Me.chkNumeroRiferimentoSemplice = New MSControls.MsCheckBox()
        Me.cmbModello = New MSControls.MSComboBox(Me.components)
        Me.optPersonalizzato = New System.Windows.Forms.RadioButton()
        Me.optStandard = New System.Windows.Forms.RadioButton()
        Me.MsPanel1 = New MSControls.MsPanel()
        Me.cmdImpostazioniGenerali = New MSControls.MSButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdSalva = New MSControls.MSButton()
        Me.cmdAnnulla = New MSControls.MSButton()
        Me.cmdOK = New MSControls.MSButton()
        Me.prnDialog = New System.Windows.Forms.PrintDialog()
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
        Me.MsTopPanel.Logo = My.Resources.Resources.Impostazioni48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(517, 63)
        Me.MsTopPanel.SottoTitolo = "????????????????????"
        Me.MsTopPanel.TabIndex = 60
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "Opzioni di stampa"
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
        Me.MsBottomPanel.Size = New System.Drawing.Size(517, 526)
        Me.MsBottomPanel.TabIndex = 61
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.chkIncludiDatiCatastaliUI)
        Me.MsPanel2.Controls.Add(Me.chkAumentaSpazioCausale)
        Me.MsPanel2.Controls.Add(Me.chkStampaDiSeguito)
        Me.MsPanel2.Controls.Add(Me.chkStampaNumeroRicevuta)
        Me.MsPanel2.Controls.Add(Me.chkNascondiBarCode)
        Me.MsPanel2.Controls.Add(Me.chkSoloBarCodeUguale)
        Me.MsPanel2.Controls.Add(Me.chkRicevutaCumulativa)
        Me.MsPanel2.Controls.Add(Me.chkDettagliRegistrazione)
        Me.MsPanel2.Controls.Add(Me.chkNumeroCCInveceDiIBAN)
        Me.MsPanel2.Controls.Add(Me.chkCausaleACapo)
        Me.MsPanel2.Controls.Add(Me.chkImportoTestualeGrassetto)
        Me.MsPanel2.Controls.Add(Me.chkNascondiRiferimentiUI)
        Me.MsPanel2.Controls.Add(Me.chkMeseEsteso)
        Me.MsPanel2.Controls.Add(Me.chkSingolaCopia)
        Me.MsPanel2.Controls.Add(Me.chkIncludiDatiCC)
        Me.MsPanel2.Controls.Add(Me.chkLetteraAccompagnamento)
        Me.MsPanel2.Controls.Add(Me.chkNumeroRiferimentoSemplice)
        Me.MsPanel2.Controls.Add(Me.cmbModello)
        Me.MsPanel2.Controls.Add(Me.optPersonalizzato)
        Me.MsPanel2.Controls.Add(Me.optStandard)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(9, 93)
        Me.MsPanel2.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(495, 388)
        Me.MsPanel2.TabIndex = 294
        Me.MsPanel2.Titolo = "Opzioni ricevuta incasso"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkIncludiDatiCatastaliUI
        '
        Me.chkIncludiDatiCatastaliUI.AutoSize = True
        Me.chkIncludiDatiCatastaliUI.BackColor = System.Drawing.Color.Transparent
        Me.chkIncludiDatiCatastaliUI.Location = New System.Drawing.Point(22, 313)
        Me.chkIncludiDatiCatastaliUI.Name = "chkIncludiDatiCatastaliUI"
        Me.chkIncludiDatiCatastaliUI.Nascondi = False
        Me.chkIncludiDatiCatastaliUI.SalvaStatoControllo = False
        Me.chkIncludiDatiCatastaliUI.Size = New System.Drawing.Size(162, 17)
        Me.chkIncludiDatiCatastaliUI.TabIndex = 490
        Me.chkIncludiDatiCatastaliUI.Text = "Includi dati catastali e tipo UI"
        Me.chkIncludiDatiCatastaliUI.UseVisualStyleBackColor = False
        '
        'chkAumentaSpazioCausale
        '
        Me.chkAumentaSpazioCausale.AutoSize = True
        Me.chkAumentaSpazioCausale.BackColor = System.Drawing.Color.Transparent
        Me.chkAumentaSpazioCausale.Location = New System.Drawing.Point(22, 337)
        Me.chkAumentaSpazioCausale.Name = "chkAumentaSpazioCausale"
        Me.chkAumentaSpazioCausale.Nascondi = False
        Me.chkAumentaSpazioCausale.SalvaStatoControllo = False
        Me.chkAumentaSpazioCausale.Size = New System.Drawing.Size(200, 17)
        Me.chkAumentaSpazioCausale.TabIndex = 489
        Me.chkAumentaSpazioCausale.Text = "Aumenta righe disponibili per causale"
        Me.chkAumentaSpazioCausale.UseVisualStyleBackColor = False
        '
        'chkStampaDiSeguito
        '
        Me.chkStampaDiSeguito.AutoSize = True
        Me.chkStampaDiSeguito.BackColor = System.Drawing.Color.Transparent
        Me.chkStampaDiSeguito.Enabled = False
        Me.chkStampaDiSeguito.Location = New System.Drawing.Point(247, 174)
        Me.chkStampaDiSeguito.Name = "chkStampaDiSeguito"
        Me.chkStampaDiSeguito.Nascondi = False
        Me.chkStampaDiSeguito.SalvaStatoControllo = False
        Me.chkStampaDiSeguito.Size = New System.Drawing.Size(207, 17)
        Me.chkStampaDiSeguito.TabIndex = 488
        Me.chkStampaDiSeguito.Text = "Stampa una ricevuta di seguito all'altra"
        Me.chkStampaDiSeguito.UseVisualStyleBackColor = False
        '
        'chkStampaNumeroRicevuta
        '
        Me.chkStampaNumeroRicevuta.AutoSize = True
        Me.chkStampaNumeroRicevuta.BackColor = System.Drawing.Color.Transparent
        Me.chkStampaNumeroRicevuta.Checked = True
        Me.chkStampaNumeroRicevuta.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStampaNumeroRicevuta.Location = New System.Drawing.Point(247, 266)
        Me.chkStampaNumeroRicevuta.Name = "chkStampaNumeroRicevuta"
        Me.chkStampaNumeroRicevuta.Nascondi = False
        Me.chkStampaNumeroRicevuta.SalvaStatoControllo = False
        Me.chkStampaNumeroRicevuta.Size = New System.Drawing.Size(173, 17)
        Me.chkStampaNumeroRicevuta.TabIndex = 480
        Me.chkStampaNumeroRicevuta.Text = "Stampa il numero della ricevuta"
        Me.chkStampaNumeroRicevuta.UseVisualStyleBackColor = False
        '
        'chkNascondiBarCode
        '
        Me.chkNascondiBarCode.AutoSize = True
        Me.chkNascondiBarCode.BackColor = System.Drawing.Color.Transparent
        Me.chkNascondiBarCode.Location = New System.Drawing.Point(247, 337)
        Me.chkNascondiBarCode.Name = "chkNascondiBarCode"
        Me.chkNascondiBarCode.Nascondi = False
        Me.chkNascondiBarCode.SalvaStatoControllo = False
        Me.chkNascondiBarCode.Size = New System.Drawing.Size(151, 17)
        Me.chkNascondiBarCode.TabIndex = 487
        Me.chkNascondiBarCode.Text = "Nascondi codice bollettino"
        Me.chkNascondiBarCode.UseVisualStyleBackColor = False
        '
        'chkSoloBarCodeUguale
        '
        Me.chkSoloBarCodeUguale.AutoSize = True
        Me.chkSoloBarCodeUguale.BackColor = System.Drawing.Color.Transparent
        Me.chkSoloBarCodeUguale.Enabled = False
        Me.chkSoloBarCodeUguale.Location = New System.Drawing.Point(264, 314)
        Me.chkSoloBarCodeUguale.Name = "chkSoloBarCodeUguale"
        Me.chkSoloBarCodeUguale.Nascondi = False
        Me.chkSoloBarCodeUguale.SalvaStatoControllo = False
        Me.chkSoloBarCodeUguale.Size = New System.Drawing.Size(177, 17)
        Me.chkSoloBarCodeUguale.TabIndex = 486
        Me.chkSoloBarCodeUguale.Text = "Raggruppa per codice bollettino"
        Me.chkSoloBarCodeUguale.UseVisualStyleBackColor = False
        '
        'chkRicevutaCumulativa
        '
        Me.chkRicevutaCumulativa.BackColor = System.Drawing.Color.Transparent
        Me.chkRicevutaCumulativa.Location = New System.Drawing.Point(247, 279)
        Me.chkRicevutaCumulativa.Name = "chkRicevutaCumulativa"
        Me.chkRicevutaCumulativa.Nascondi = False
        Me.chkRicevutaCumulativa.SalvaStatoControllo = False
        Me.chkRicevutaCumulativa.Size = New System.Drawing.Size(224, 40)
        Me.chkRicevutaCumulativa.TabIndex = 485
        Me.chkRicevutaCumulativa.Text = "Includi gli altri pagamenti effettuati nello stesso giorno dalla stessa persona"
        Me.chkRicevutaCumulativa.UseVisualStyleBackColor = False
        '
        'chkDettagliRegistrazione
        '
        Me.chkDettagliRegistrazione.AutoSize = True
        Me.chkDettagliRegistrazione.BackColor = System.Drawing.Color.Transparent
        Me.chkDettagliRegistrazione.Enabled = False
        Me.chkDettagliRegistrazione.Location = New System.Drawing.Point(38, 290)
        Me.chkDettagliRegistrazione.Name = "chkDettagliRegistrazione"
        Me.chkDettagliRegistrazione.Nascondi = False
        Me.chkDettagliRegistrazione.SalvaStatoControllo = False
        Me.chkDettagliRegistrazione.Size = New System.Drawing.Size(157, 17)
        Me.chkDettagliRegistrazione.TabIndex = 484
        Me.chkDettagliRegistrazione.Text = "Mostra i dettagli dell'incasso"
        Me.chkDettagliRegistrazione.UseVisualStyleBackColor = False
        '
        'chkNumeroCCInveceDiIBAN
        '
        Me.chkNumeroCCInveceDiIBAN.AutoSize = True
        Me.chkNumeroCCInveceDiIBAN.BackColor = System.Drawing.Color.Transparent
        Me.chkNumeroCCInveceDiIBAN.Location = New System.Drawing.Point(22, 360)
        Me.chkNumeroCCInveceDiIBAN.Name = "chkNumeroCCInveceDiIBAN"
        Me.chkNumeroCCInveceDiIBAN.Nascondi = False
        Me.chkNumeroCCInveceDiIBAN.SalvaStatoControllo = False
        Me.chkNumeroCCInveceDiIBAN.Size = New System.Drawing.Size(203, 17)
        Me.chkNumeroCCInveceDiIBAN.TabIndex = 483
        Me.chkNumeroCCInveceDiIBAN.Tag = ""
        Me.chkNumeroCCInveceDiIBAN.Text = "Stampa numero C/C invece dell'IBAN"
        Me.chkNumeroCCInveceDiIBAN.UseVisualStyleBackColor = False
        '
        'chkCausaleACapo
        '
        Me.chkCausaleACapo.AutoSize = True
        Me.chkCausaleACapo.BackColor = System.Drawing.Color.Transparent
        Me.chkCausaleACapo.Enabled = False
        Me.chkCausaleACapo.Location = New System.Drawing.Point(38, 266)
        Me.chkCausaleACapo.Name = "chkCausaleACapo"
        Me.chkCausaleACapo.Nascondi = False
        Me.chkCausaleACapo.SalvaStatoControllo = False
        Me.chkCausaleACapo.Size = New System.Drawing.Size(152, 17)
        Me.chkCausaleACapo.TabIndex = 482
        Me.chkCausaleACapo.Text = "Sposta la causale in basso"
        Me.chkCausaleACapo.UseVisualStyleBackColor = False
        '
        'chkImportoTestualeGrassetto
        '
        Me.chkImportoTestualeGrassetto.AutoSize = True
        Me.chkImportoTestualeGrassetto.BackColor = System.Drawing.Color.Transparent
        Me.chkImportoTestualeGrassetto.Checked = True
        Me.chkImportoTestualeGrassetto.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkImportoTestualeGrassetto.Location = New System.Drawing.Point(247, 243)
        Me.chkImportoTestualeGrassetto.Name = "chkImportoTestualeGrassetto"
        Me.chkImportoTestualeGrassetto.Nascondi = False
        Me.chkImportoTestualeGrassetto.SalvaStatoControllo = False
        Me.chkImportoTestualeGrassetto.Size = New System.Drawing.Size(158, 17)
        Me.chkImportoTestualeGrassetto.TabIndex = 481
        Me.chkImportoTestualeGrassetto.Text = "Importo testuale in grassetto"
        Me.chkImportoTestualeGrassetto.UseVisualStyleBackColor = False
        '
        'chkNascondiRiferimentiUI
        '
        Me.chkNascondiRiferimentiUI.AutoSize = True
        Me.chkNascondiRiferimentiUI.BackColor = System.Drawing.Color.Transparent
        Me.chkNascondiRiferimentiUI.Location = New System.Drawing.Point(22, 243)
        Me.chkNascondiRiferimentiUI.Name = "chkNascondiRiferimentiUI"
        Me.chkNascondiRiferimentiUI.Nascondi = False
        Me.chkNascondiRiferimentiUI.SalvaStatoControllo = False
        Me.chkNascondiRiferimentiUI.Size = New System.Drawing.Size(149, 17)
        Me.chkNascondiRiferimentiUI.TabIndex = 479
        Me.chkNascondiRiferimentiUI.Text = "Nascondi i riferimenti all'UI"
        Me.chkNascondiRiferimentiUI.UseVisualStyleBackColor = False
        '
        'chkMeseEsteso
        '
        Me.chkMeseEsteso.AutoSize = True
        Me.chkMeseEsteso.BackColor = System.Drawing.Color.Transparent
        Me.chkMeseEsteso.Location = New System.Drawing.Point(22, 220)
        Me.chkMeseEsteso.Name = "chkMeseEsteso"
        Me.chkMeseEsteso.Nascondi = False
        Me.chkMeseEsteso.SalvaStatoControllo = False
        Me.chkMeseEsteso.Size = New System.Drawing.Size(294, 17)
        Me.chkMeseEsteso.TabIndex = 478
        Me.chkMeseEsteso.Text = "Visualizza data versamento con il mese in forma ""estesa"""
        Me.chkMeseEsteso.UseVisualStyleBackColor = False
        '
        'chkSingolaCopia
        '
        Me.chkSingolaCopia.AutoSize = True
        Me.chkSingolaCopia.BackColor = System.Drawing.Color.Transparent
        Me.chkSingolaCopia.Location = New System.Drawing.Point(247, 151)
        Me.chkSingolaCopia.Name = "chkSingolaCopia"
        Me.chkSingolaCopia.Nascondi = False
        Me.chkSingolaCopia.SalvaStatoControllo = False
        Me.chkSingolaCopia.Size = New System.Drawing.Size(134, 17)
        Me.chkSingolaCopia.TabIndex = 477
        Me.chkSingolaCopia.Text = "Stampa una sola copia"
        Me.chkSingolaCopia.UseVisualStyleBackColor = False
        '
        'chkIncludiDatiCC
        '
        Me.chkIncludiDatiCC.AutoSize = True
        Me.chkIncludiDatiCC.BackColor = System.Drawing.Color.Transparent
        Me.chkIncludiDatiCC.Location = New System.Drawing.Point(22, 197)
        Me.chkIncludiDatiCC.Name = "chkIncludiDatiCC"
        Me.chkIncludiDatiCC.Nascondi = False
        Me.chkIncludiDatiCC.SalvaStatoControllo = False
        Me.chkIncludiDatiCC.Size = New System.Drawing.Size(389, 17)
        Me.chkIncludiDatiCC.TabIndex = 476
        Me.chkIncludiDatiCC.Text = "Includi i riferimenti al c/c predefinito anche nei versamenti effettuati per cassa"
        Me.chkIncludiDatiCC.UseVisualStyleBackColor = False
        '
        'chkLetteraAccompagnamento
        '
        Me.chkLetteraAccompagnamento.AutoSize = True
        Me.chkLetteraAccompagnamento.BackColor = System.Drawing.Color.Transparent
        Me.chkLetteraAccompagnamento.Location = New System.Drawing.Point(22, 151)
        Me.chkLetteraAccompagnamento.Name = "chkLetteraAccompagnamento"
        Me.chkLetteraAccompagnamento.Nascondi = False
        Me.chkLetteraAccompagnamento.SalvaStatoControllo = False
        Me.chkLetteraAccompagnamento.Size = New System.Drawing.Size(194, 17)
        Me.chkLetteraAccompagnamento.TabIndex = 475
        Me.chkLetteraAccompagnamento.Text = "Includi lettera di accompagnamento"
        Me.chkLetteraAccompagnamento.UseVisualStyleBackColor = False
        '
        'chkNumeroRiferimentoSemplice
        '
        Me.chkNumeroRiferimentoSemplice.AutoSize = True
        Me.chkNumeroRiferimentoSemplice.BackColor = System.Drawing.Color.Transparent
        Me.chkNumeroRiferimentoSemplice.Location = New System.Drawing.Point(22, 128)
        Me.chkNumeroRiferimentoSemplice.Name = "chkNumeroRiferimentoSemplice"
        Me.chkNumeroRiferimentoSemplice.Nascondi = False
        Me.chkNumeroRiferimentoSemplice.SalvaStatoControllo = False
        Me.chkNumeroRiferimentoSemplice.Size = New System.Drawing.Size(247, 17)
        Me.chkNumeroRiferimentoSemplice.TabIndex = 474
        Me.chkNumeroRiferimentoSemplice.Text = "Stampa solo il numero di riferimento della spesa"
        Me.chkNumeroRiferimentoSemplice.UseVisualStyleBackColor = False
        '
        'cmbModello
        '
        Me.cmbModello.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbModello.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModello.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbModello.FormattingEnabled = True
        Me.cmbModello.Location = New System.Drawing.Point(38, 95)
        Me.cmbModello.Name = "cmbModello"
        Me.cmbModello.Nascondi = False
        Me.cmbModello.NomeCampoDaVisualizzare = "sys_long_desc"
        Me.cmbModello.SalvaStatoControllo = False
        Me.cmbModello.Size = New System.Drawing.Size(281, 21)
        Me.cmbModello.TabIndex = 390
        '
        'optPersonalizzato
        '
        Me.optPersonalizzato.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optPersonalizzato.Location = New System.Drawing.Point(22, 68)
        Me.optPersonalizzato.Name = "optPersonalizzato"
        Me.optPersonalizzato.Size = New System.Drawing.Size(196, 21)
        Me.optPersonalizzato.TabIndex = 389
        Me.optPersonalizzato.Text = "Stampa la ricevuta personalizzata"
        Me.optPersonalizzato.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optPersonalizzato.UseVisualStyleBackColor = True
        '
        'optStandard
        '
        Me.optStandard.Checked = True
        Me.optStandard.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optStandard.Location = New System.Drawing.Point(22, 45)
        Me.optStandard.Name = "optStandard"
        Me.optStandard.Size = New System.Drawing.Size(186, 21)
        Me.optStandard.TabIndex = 388
        Me.optStandard.TabStop = True
        Me.optStandard.Text = "Stampa la ricevuta standard"
        Me.optStandard.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.optStandard.UseVisualStyleBackColor = True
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
        Me.MsPanel1.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(495, 81)
        Me.MsPanel1.TabIndex = 293
        Me.MsPanel1.Titolo = "Opzioni generali di stampa"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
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
        Me.cmdImpostazioniGenerali.TabIndex = 7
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
        Me.Panel1.Location = New System.Drawing.Point(0, 487)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(517, 39)
        Me.Panel1.TabIndex = 62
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
        Me.cmdSalva.TabIndex = 277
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
        Me.cmdAnnulla.Location = New System.Drawing.Point(429, 6)
        Me.cmdAnnulla.Name = "cmdAnnulla"
        Me.cmdAnnulla.Nascondi = False
        Me.cmdAnnulla.Size = New System.Drawing.Size(79, 27)
        Me.cmdAnnulla.TabIndex = 276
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
        Me.cmdOK.Location = New System.Drawing.Point(344, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Nascondi = False
        Me.cmdOK.Size = New System.Drawing.Size(79, 27)
        Me.cmdOK.TabIndex = 275
        Me.cmdOK.Tag = ""
        Me.cmdOK.Text = "   Stampa"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'prnDialog
        '
        Me.prnDialog.UseEXDialog = True
        '
        'frmOS_RicevutaVersamento
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(517, 589)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOS_RicevutaVersamento"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmStampeRicevutaVersamento"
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
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents cmdImpostazioniGenerali As MSControls.MSButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cmdSalva As MSControls.MSButton
    Friend WithEvents cmdAnnulla As MSControls.MSButton
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents optPersonalizzato As System.Windows.Forms.RadioButton
    Friend WithEvents optStandard As System.Windows.Forms.RadioButton
    Friend WithEvents cmbModello As MSControls.MSComboBox
    Friend WithEvents prnDialog As System.Windows.Forms.PrintDialog
    Friend WithEvents chkNumeroRiferimentoSemplice As MSControls.MsCheckBox
    Friend WithEvents chkLetteraAccompagnamento As MSControls.MsCheckBox
    Friend WithEvents chkIncludiDatiCC As MSControls.MsCheckBox
    Friend WithEvents chkSingolaCopia As MSControls.MsCheckBox
    Friend WithEvents chkNascondiRiferimentiUI As MSControls.MsCheckBox
    Friend WithEvents chkMeseEsteso As MSControls.MsCheckBox
    Friend WithEvents chkStampaNumeroRicevuta As MSControls.MsCheckBox
    Friend WithEvents chkImportoTestualeGrassetto As MSControls.MsCheckBox
    Friend WithEvents chkCausaleACapo As MSControls.MsCheckBox
    Friend WithEvents chkNumeroCCInveceDiIBAN As MSControls.MsCheckBox
    Friend WithEvents chkDettagliRegistrazione As MSControls.MsCheckBox
    Friend WithEvents chkRicevutaCumulativa As MSControls.MsCheckBox
    Friend WithEvents chkSoloBarCodeUguale As MSControls.MsCheckBox
    Friend WithEvents chkNascondiBarCode As MSControls.MsCheckBox
    Friend WithEvents chkStampaDiSeguito As MSControls.MsCheckBox
    Friend WithEvents chkAumentaSpazioCausale As MSControls.MsCheckBox
    Friend WithEvents chkIncludiDatiCatastaliUI As MSControls.MsCheckBox
End Class
