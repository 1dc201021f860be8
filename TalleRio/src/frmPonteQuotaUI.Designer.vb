<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPonteQuotaUI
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPonteQuotaUI))
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.MsBottomPanel = New MSControls.MSBottomPanel()
        Me.pnlDati = New MSControls.MsPanel()
        Me.cmbTipologiaSoggettoDetrazionePartiComuni = New MSControls.MSComboBox(Me.components)
        Me.lblTipoSoggettoLavoriPartiComuni = New MSControls.MSLinkLabel()
        Me.cmdInfoCertificazionePartiComuni = New MSControls.MSButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblDescrizioneTipoDetrazionePartiComuni = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtPercentualeDetrazionePartiComuni = New MSControls.MSTextBox()
        Me.chkCartaceoAMano = New MSControls.MsCheckBox()
        Me.chkIncludiInEsercizio = New MSControls.MsCheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblDescrizioneTipoCatastale = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPercentualeCatastale = New MSControls.MSTextBox()
        Me.cmdAnagrafica = New MSControls.MSButton()
        Me.lnkFornitore = New MSControls.MSLinkLabel()
        Me.lblDescrizioneTipo = New System.Windows.Forms.Label()
        Me.dtpDataInizio = New MSControls.MSDateTimePicker()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dtpDataFine = New MSControls.MSDateTimePicker()
        Me.txtPercentuale = New MSControls.MSTextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Button3 = New MSControls.MSButton()
        Me.Button4 = New MSControls.MSButton()
        Me.MsBottomPanel.SuspendLayout()
        Me.pnlDati.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'MsTopPanel
        '
        Me.MsTopPanel.BackColor = System.Drawing.SystemColors.Control
        Me.MsTopPanel.BackColorGradient1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsTopPanel.BackColorGradient2 = System.Drawing.SystemColors.Window
        Me.MsTopPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsTopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MsTopPanel.GradientIntensity = CType(95.0!, Single)
        Me.MsTopPanel.GradientPercentPosition = CType(40.0!, Single)
        Me.MsTopPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsTopPanel.Location = New System.Drawing.Point(0, 0)
        Me.MsTopPanel.Logo = My.Resources.Resources.Anagrafica48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(409, 79)
        Me.MsTopPanel.SottoTitolo = "????????????"
        Me.MsTopPanel.TabIndex = 2
        Me.MsTopPanel.Titolo = "???????????"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.pnlDati)
        Me.MsBottomPanel.Controls.Add(Me.Panel2)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = CType(5.0!, Single)
        Me.MsBottomPanel.GradientPercentPosition = CType(98.0!, Single)
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 79)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(409, 395)
        Me.MsBottomPanel.TabIndex = 3
        '
        'pnlDati
        '
        Me.pnlDati.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlDati.BackColor = System.Drawing.Color.Transparent
        Me.pnlDati.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.pnlDati.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlDati.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDati.Controls.Add(Me.cmbTipologiaSoggettoDetrazionePartiComuni)
        Me.pnlDati.Controls.Add(Me.lblTipoSoggettoLavoriPartiComuni)
        Me.pnlDati.Controls.Add(Me.cmdInfoCertificazionePartiComuni)
        Me.pnlDati.Controls.Add(Me.Label4)
        Me.pnlDati.Controls.Add(Me.lblDescrizioneTipoDetrazionePartiComuni)
        Me.pnlDati.Controls.Add(Me.Label9)
        Me.pnlDati.Controls.Add(Me.txtPercentualeDetrazionePartiComuni)
        Me.pnlDati.Controls.Add(Me.chkCartaceoAMano)
        Me.pnlDati.Controls.Add(Me.chkIncludiInEsercizio)
        Me.pnlDati.Controls.Add(Me.Label7)
        Me.pnlDati.Controls.Add(Me.Label6)
        Me.pnlDati.Controls.Add(Me.lblDescrizioneTipoCatastale)
        Me.pnlDati.Controls.Add(Me.Label5)
        Me.pnlDati.Controls.Add(Me.txtPercentualeCatastale)
        Me.pnlDati.Controls.Add(Me.cmdAnagrafica)
        Me.pnlDati.Controls.Add(Me.lnkFornitore)
        Me.pnlDati.Controls.Add(Me.lblDescrizioneTipo)
        Me.pnlDati.Controls.Add(Me.dtpDataInizio)
        Me.pnlDati.Controls.Add(Me.Label2)
        Me.pnlDati.Controls.Add(Me.Label1)
        Me.pnlDati.Controls.Add(Me.Label3)
        Me.pnlDati.Controls.Add(Me.dtpDataFine)
        Me.pnlDati.Controls.Add(Me.txtPercentuale)
        Me.pnlDati.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlDati.Location = New System.Drawing.Point(12, 6)
        Me.pnlDati.Logo = My.Resources.Resources.Data32
        Me.pnlDati.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pnlDati.MostraLogo = True
        Me.pnlDati.Name = "pnlDati"
        Me.pnlDati.SalvaStatoControllo = False
        Me.pnlDati.Size = New System.Drawing.Size(385, 348)
        Me.pnlDati.TabIndex = 334
        Me.pnlDati.Tag = ""
        Me.pnlDati.Titolo = "?????????"
        Me.pnlDati.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnlDati.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'cmbTipologiaSoggettoDetrazionePartiComuni
        '
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.FormattingEnabled = True
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.ItemHeight = 13
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.Location = New System.Drawing.Point(107, 308)
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.Name = "cmbTipologiaSoggettoDetrazionePartiComuni"
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.Nascondi = False
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.NomeCampoDaVisualizzare = "Calc_CodiceDescrizione"
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.SalvaStatoControllo = False
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.Size = New System.Drawing.Size(246, 21)
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.Sorted = True
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.TabIndex = 9
        Me.cmbTipologiaSoggettoDetrazionePartiComuni.Tag = "Id_Tipologia_Soggetto_Detrazione_Parti_Comuni"
        '
        'lblTipoSoggettoLavoriPartiComuni
        '
        Me.lblTipoSoggettoLavoriPartiComuni.AggiornaLabel = False
        Me.lblTipoSoggettoLavoriPartiComuni.AutoSize = True
        Me.lblTipoSoggettoLavoriPartiComuni.BackColor = System.Drawing.Color.Transparent
        Me.lblTipoSoggettoLavoriPartiComuni.ControlloSecondario = True
        Me.lblTipoSoggettoLavoriPartiComuni.DefaultTestoAttivo = Nothing
        Me.lblTipoSoggettoLavoriPartiComuni.DescrizioneAttiva = False
        Me.lblTipoSoggettoLavoriPartiComuni.LinkArea = New System.Windows.Forms.LinkArea(0, 0)
        Me.lblTipoSoggettoLavoriPartiComuni.Location = New System.Drawing.Point(24, 311)
        Me.lblTipoSoggettoLavoriPartiComuni.Name = "lblTipoSoggettoLavoriPartiComuni"
        Me.lblTipoSoggettoLavoriPartiComuni.Nascondi = False
        Me.lblTipoSoggettoLavoriPartiComuni.NomeCampo = ""
        Me.lblTipoSoggettoLavoriPartiComuni.NomeCampoDescrittivo = Nothing
        Me.lblTipoSoggettoLavoriPartiComuni.NomeProcedura = ""
        Me.lblTipoSoggettoLavoriPartiComuni.OggettoCollegato = Nothing
        Me.lblTipoSoggettoLavoriPartiComuni.SalvaStatoControllo = False
        Me.lblTipoSoggettoLavoriPartiComuni.Size = New System.Drawing.Size(61, 13)
        Me.lblTipoSoggettoLavoriPartiComuni.TabIndex = 408
        Me.lblTipoSoggettoLavoriPartiComuni.Tag = ""
        Me.lblTipoSoggettoLavoriPartiComuni.Text = "In qualità di"
        '
        'cmdInfoCertificazionePartiComuni
        '
        Me.cmdInfoCertificazionePartiComuni.BackColor = System.Drawing.Color.Transparent
        Me.cmdInfoCertificazionePartiComuni.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdInfoCertificazionePartiComuni.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdInfoCertificazionePartiComuni.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdInfoCertificazionePartiComuni.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdInfoCertificazionePartiComuni.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdInfoCertificazionePartiComuni.FlatAppearance.BorderSize = 0
        Me.cmdInfoCertificazionePartiComuni.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdInfoCertificazionePartiComuni.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdInfoCertificazionePartiComuni.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdInfoCertificazionePartiComuni.Image = My.Resources.Resources.Info16
        Me.cmdInfoCertificazionePartiComuni.Location = New System.Drawing.Point(288, 277)
        Me.cmdInfoCertificazionePartiComuni.Name = "cmdInfoCertificazionePartiComuni"
        Me.cmdInfoCertificazionePartiComuni.Nascondi = False
        Me.cmdInfoCertificazionePartiComuni.Size = New System.Drawing.Size(67, 25)
        Me.cmdInfoCertificazionePartiComuni.TabIndex = 10
        Me.cmdInfoCertificazionePartiComuni.Tag = ""
        Me.cmdInfoCertificazionePartiComuni.Text = "  Note"
        Me.cmdInfoCertificazionePartiComuni.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdInfoCertificazionePartiComuni.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdInfoCertificazionePartiComuni.UseVisualStyleBackColor = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(24, 259)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(329, 13)
        Me.Label4.TabIndex = 406
        Me.Label4.Text = "Quota da utilizzare nelle CERTIFICAZIONI LAVORI PARTI COMUNI"
        '
        'lblDescrizioneTipoDetrazionePartiComuni
        '
        Me.lblDescrizioneTipoDetrazionePartiComuni.BackColor = System.Drawing.Color.Transparent
        Me.lblDescrizioneTipoDetrazionePartiComuni.Location = New System.Drawing.Point(24, 283)
        Me.lblDescrizioneTipoDetrazionePartiComuni.Name = "lblDescrizioneTipoDetrazionePartiComuni"
        Me.lblDescrizioneTipoDetrazionePartiComuni.Size = New System.Drawing.Size(73, 13)
        Me.lblDescrizioneTipoDetrazionePartiComuni.TabIndex = 404
        Me.lblDescrizioneTipoDetrazionePartiComuni.Text = "????????"
        Me.lblDescrizioneTipoDetrazionePartiComuni.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Location = New System.Drawing.Point(168, 283)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(15, 13)
        Me.Label9.TabIndex = 405
        Me.Label9.Text = "%"
        '
        'txtPercentualeDetrazionePartiComuni
        '
        Me.txtPercentualeDetrazionePartiComuni.AccettaNumeriNegativi = False
        Me.txtPercentualeDetrazionePartiComuni.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtPercentualeDetrazionePartiComuni.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtPercentualeDetrazionePartiComuni.Location = New System.Drawing.Point(107, 280)
        Me.txtPercentualeDetrazionePartiComuni.Name = "txtPercentualeDetrazionePartiComuni"
        Me.txtPercentualeDetrazionePartiComuni.Nascondi = False
        Me.txtPercentualeDetrazionePartiComuni.NumeroDecimali = 2
        Me.txtPercentualeDetrazionePartiComuni.SalvaStatoControllo = False
        Me.txtPercentualeDetrazionePartiComuni.SelezionaTestoSuFocus = True
        Me.txtPercentualeDetrazionePartiComuni.SimboloMigliaia = False
        Me.txtPercentualeDetrazionePartiComuni.Size = New System.Drawing.Size(55, 20)
        Me.txtPercentualeDetrazionePartiComuni.TabIndex = 7
        Me.txtPercentualeDetrazionePartiComuni.Tag = "Percentuale_Detrazione_Parti_Comuni"
        Me.txtPercentualeDetrazionePartiComuni.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.eMSTB_Currency
        '
        'chkCartaceoAMano
        '
        Me.chkCartaceoAMano.AutoSize = True
        Me.chkCartaceoAMano.Enabled = False
        Me.chkCartaceoAMano.Location = New System.Drawing.Point(41, 228)
        Me.chkCartaceoAMano.Name = "chkCartaceoAMano"
        Me.chkCartaceoAMano.Nascondi = False
        Me.chkCartaceoAMano.SalvaStatoControllo = False
        Me.chkCartaceoAMano.Size = New System.Drawing.Size(248, 17)
        Me.chkCartaceoAMano.TabIndex = 6
        Me.chkCartaceoAMano.Tag = "Cartaceo_A_Mano"
        Me.chkCartaceoAMano.Text = "Consegna ""a mano"" le comunicazioni cartacee"
        Me.chkCartaceoAMano.UseVisualStyleBackColor = True
        '
        'chkIncludiInEsercizio
        '
        Me.chkIncludiInEsercizio.AutoSize = True
        Me.chkIncludiInEsercizio.Location = New System.Drawing.Point(41, 205)
        Me.chkIncludiInEsercizio.Name = "chkIncludiInEsercizio"
        Me.chkIncludiInEsercizio.Nascondi = False
        Me.chkIncludiInEsercizio.SalvaStatoControllo = False
        Me.chkIncludiInEsercizio.Size = New System.Drawing.Size(262, 17)
        Me.chkIncludiInEsercizio.TabIndex = 5
        Me.chkIncludiInEsercizio.Tag = "Includi_In_Comunicazioni"
        Me.chkIncludiInEsercizio.Text = "Includi tra i possibili destinatari delle comunicazioni"
        Me.chkIncludiInEsercizio.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(24, 161)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(245, 13)
        Me.Label7.TabIndex = 400
        Me.Label7.Text = "Quota da utilizzare nel BILANCIO CONDOMINALE"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(24, 114)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(316, 13)
        Me.Label6.TabIndex = 399
        Me.Label6.Text = "Quota da utilizzare nel REGISTRO ANAGRAFE CONDOMINIALE"
        '
        'lblDescrizioneTipoCatastale
        '
        Me.lblDescrizioneTipoCatastale.BackColor = System.Drawing.Color.Transparent
        Me.lblDescrizioneTipoCatastale.Location = New System.Drawing.Point(24, 135)
        Me.lblDescrizioneTipoCatastale.Name = "lblDescrizioneTipoCatastale"
        Me.lblDescrizioneTipoCatastale.Size = New System.Drawing.Size(73, 13)
        Me.lblDescrizioneTipoCatastale.TabIndex = 397
        Me.lblDescrizioneTipoCatastale.Text = "????????"
        Me.lblDescrizioneTipoCatastale.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Location = New System.Drawing.Point(168, 135)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(15, 13)
        Me.Label5.TabIndex = 398
        Me.Label5.Text = "%"
        '
        'txtPercentualeCatastale
        '
        Me.txtPercentualeCatastale.AccettaNumeriNegativi = False
        Me.txtPercentualeCatastale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtPercentualeCatastale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtPercentualeCatastale.Location = New System.Drawing.Point(107, 132)
        Me.txtPercentualeCatastale.Name = "txtPercentualeCatastale"
        Me.txtPercentualeCatastale.Nascondi = False
        Me.txtPercentualeCatastale.NumeroDecimali = 2
        Me.txtPercentualeCatastale.SalvaStatoControllo = False
        Me.txtPercentualeCatastale.SelezionaTestoSuFocus = True
        Me.txtPercentualeCatastale.SimboloMigliaia = False
        Me.txtPercentualeCatastale.Size = New System.Drawing.Size(55, 20)
        Me.txtPercentualeCatastale.TabIndex = 3
        Me.txtPercentualeCatastale.Tag = "Percentuale_Catastale"
        Me.txtPercentualeCatastale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.eMSTB_Currency
        '
        'cmdAnagrafica
        '
        Me.cmdAnagrafica.BackColor = System.Drawing.Color.Transparent
        Me.cmdAnagrafica.BackgroundImageClick = My.Resources.Resources.MSButtonClick_16
        Me.cmdAnagrafica.BackgroundImageHover = My.Resources.Resources.MSButtonHover_16
        Me.cmdAnagrafica.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAnagrafica.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAnagrafica.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAnagrafica.FlatAppearance.BorderSize = 0
        Me.cmdAnagrafica.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdAnagrafica.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAnagrafica.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAnagrafica.Image = My.Resources.Resources.Trova1_16
        Me.cmdAnagrafica.Location = New System.Drawing.Point(24, 48)
        Me.cmdAnagrafica.Name = "cmdAnagrafica"
        Me.cmdAnagrafica.Nascondi = False
        Me.cmdAnagrafica.Size = New System.Drawing.Size(23, 23)
        Me.cmdAnagrafica.TabIndex = 10
        Me.cmdAnagrafica.Tag = "Id_Anagrafica|Scegli Senza Caricare"
        Me.cmdAnagrafica.UseVisualStyleBackColor = False
        '
        'lnkFornitore
        '
        Me.lnkFornitore.AggiornaLabel = False
        Me.lnkFornitore.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkFornitore.BackColor = System.Drawing.Color.Transparent
        Me.lnkFornitore.ControlloSecondario = False
        Me.lnkFornitore.DefaultTestoAttivo = "Crea una nuova scheda anagrafica..."
        Me.lnkFornitore.DescrizioneAttiva = True
        Me.lnkFornitore.DisabledLinkColor = System.Drawing.Color.Blue
        Me.lnkFornitore.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkFornitore.LinkColor = System.Drawing.Color.Blue
        Me.lnkFornitore.Location = New System.Drawing.Point(53, 53)
        Me.lnkFornitore.Name = "lnkFornitore"
        Me.lnkFornitore.Nascondi = False
        Me.lnkFornitore.NomeCampo = "Id_Anagrafica"
        Me.lnkFornitore.NomeCampoDescrittivo = Nothing
        Me.lnkFornitore.NomeProcedura = "Modifica"
        Me.lnkFornitore.OggettoCollegato = Nothing
        Me.lnkFornitore.SalvaStatoControllo = False
        Me.lnkFornitore.Size = New System.Drawing.Size(318, 13)
        Me.lnkFornitore.TabIndex = 394
        Me.lnkFornitore.TabStop = True
        Me.lnkFornitore.Tag = ""
        Me.lnkFornitore.Text = "Crea una nuova scheda anagrafica..."
        '
        'lblDescrizioneTipo
        '
        Me.lblDescrizioneTipo.BackColor = System.Drawing.Color.Transparent
        Me.lblDescrizioneTipo.Location = New System.Drawing.Point(24, 182)
        Me.lblDescrizioneTipo.Name = "lblDescrizioneTipo"
        Me.lblDescrizioneTipo.Size = New System.Drawing.Size(73, 13)
        Me.lblDescrizioneTipo.TabIndex = 379
        Me.lblDescrizioneTipo.Text = "????????"
        Me.lblDescrizioneTipo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpDataInizio
        '
        Me.dtpDataInizio.BackColor = System.Drawing.Color.Transparent
        Me.dtpDataInizio.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDataInizio.Formato = "dd/MM/yyyy"
        Me.dtpDataInizio.Location = New System.Drawing.Point(107, 81)
        Me.dtpDataInizio.Mask = "00/00/0000"
        Me.dtpDataInizio.Name = "dtpDataInizio"
        Me.dtpDataInizio.Nascondi = False
        Me.dtpDataInizio.PromptChar = Global.Microsoft.VisualBasic.ChrW(95)
        Me.dtpDataInizio.SalvaStatoControllo = False
        Me.dtpDataInizio.SelezionaTestoSuFocus = True
        Me.dtpDataInizio.Size = New System.Drawing.Size(97, 20)
        Me.dtpDataInizio.TabIndex = 1
        Me.dtpDataInizio.Tag = "Data_Inizio"
        Me.dtpDataInizio.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.eMSDT_Data
        Me.dtpDataInizio.Value = ""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(217, 83)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(35, 13)
        Me.Label2.TabIndex = 377
        Me.Label2.Text = "fino al"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(24, 83)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 13)
        Me.Label1.TabIndex = 285
        Me.Label1.Text = "A partire dal"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(168, 182)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(15, 13)
        Me.Label3.TabIndex = 395
        Me.Label3.Text = "%"
        '
        'dtpDataFine
        '
        Me.dtpDataFine.BackColor = System.Drawing.Color.Transparent
        Me.dtpDataFine.FocusBackColor = System.Drawing.SystemColors.Window
        Me.dtpDataFine.Formato = "dd/MM/yyyy"
        Me.dtpDataFine.Location = New System.Drawing.Point(258, 81)
        Me.dtpDataFine.Mask = "00/00/0000"
        Me.dtpDataFine.Name = "dtpDataFine"
        Me.dtpDataFine.Nascondi = False
        Me.dtpDataFine.PromptChar = Global.Microsoft.VisualBasic.ChrW(95)
        Me.dtpDataFine.SalvaStatoControllo = False
        Me.dtpDataFine.SelezionaTestoSuFocus = True
        Me.dtpDataFine.Size = New System.Drawing.Size(97, 20)
        Me.dtpDataFine.TabIndex = 2
        Me.dtpDataFine.Tag = "Data_Fine"
        Me.dtpDataFine.TipoDato = MSControls.MSDateTimePicker.eMSDT_Tipo.eMSDT_Data
        Me.dtpDataFine.Value = ""
        '
        'txtPercentuale
        '
        Me.txtPercentuale.AccettaNumeriNegativi = False
        Me.txtPercentuale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtPercentuale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtPercentuale.Location = New System.Drawing.Point(107, 179)
        Me.txtPercentuale.Name = "txtPercentuale"
        Me.txtPercentuale.Nascondi = False
        Me.txtPercentuale.NumeroDecimali = 2
        Me.txtPercentuale.SalvaStatoControllo = False
        Me.txtPercentuale.SelezionaTestoSuFocus = True
        Me.txtPercentuale.SimboloMigliaia = False
        Me.txtPercentuale.Size = New System.Drawing.Size(55, 20)
        Me.txtPercentuale.TabIndex = 4
        Me.txtPercentuale.Tag = "Percentuale"
        Me.txtPercentuale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.eMSTB_Currency
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.Panel2.Controls.Add(Me.Button3)
        Me.Panel2.Controls.Add(Me.Button4)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 360)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(409, 35)
        Me.Panel2.TabIndex = 265
        Me.Panel2.Tag = ""
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.BackColor = System.Drawing.Color.Transparent
        Me.Button3.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.Button3.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button3.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.Button3.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.Image = My.Resources.Resources.Annulla16
        Me.Button3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button3.Location = New System.Drawing.Point(317, 4)
        Me.Button3.Name = "Button3"
        Me.Button3.Nascondi = False
        Me.Button3.Size = New System.Drawing.Size(80, 27)
        Me.Button3.TabIndex = 6
        Me.Button3.Tag = "Annulla"
        Me.Button3.Text = " Annulla"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button4
        '
        Me.Button4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button4.BackColor = System.Drawing.Color.Transparent
        Me.Button4.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.Button4.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.Button4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button4.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.Button4.FlatAppearance.BorderSize = 0
        Me.Button4.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.Button4.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Button4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button4.Image = My.Resources.Resources.ok
        Me.Button4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button4.Location = New System.Drawing.Point(231, 4)
        Me.Button4.Name = "Button4"
        Me.Button4.Nascondi = False
        Me.Button4.Size = New System.Drawing.Size(80, 27)
        Me.Button4.TabIndex = 5
        Me.Button4.Tag = "SalvaChiudi"
        Me.Button4.Text = "OK"
        Me.Button4.UseVisualStyleBackColor = False
        '
        'frmPonteQuotaUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(409, 474)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPonteQuotaUI"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmPonteQuotaUI"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.pnlDati.ResumeLayout(False)
        Me.pnlDati.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Button3 As MSControls.MSButton
    Friend WithEvents Button4 As MSControls.MSButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtpDataInizio As MSControls.MSDateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dtpDataFine As MSControls.MSDateTimePicker
    Friend WithEvents lblDescrizioneTipo As System.Windows.Forms.Label
    Friend WithEvents txtPercentuale As MSControls.MSTextBox
    Friend WithEvents lnkFornitore As MSControls.MSLinkLabel
    Friend WithEvents cmdAnagrafica As MSControls.MSButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents pnlDati As MSControls.MsPanel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblDescrizioneTipoCatastale As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtPercentualeCatastale As MSControls.MSTextBox
    Friend WithEvents chkIncludiInEsercizio As MSControls.MsCheckBox
    Friend WithEvents chkCartaceoAMano As MSControls.MsCheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblDescrizioneTipoDetrazionePartiComuni As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtPercentualeDetrazionePartiComuni As MSControls.MSTextBox
    Friend WithEvents cmdInfoCertificazionePartiComuni As MSControls.MSButton
    Friend WithEvents cmbTipologiaSoggettoDetrazionePartiComuni As MSControls.MSComboBox
    Friend WithEvents lblTipoSoggettoLavoriPartiComuni As MSControls.MSLinkLabel
End Class
