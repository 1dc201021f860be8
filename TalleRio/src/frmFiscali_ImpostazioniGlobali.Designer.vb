<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFiscali_ImpostazioniGlobali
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
    'Non modificarla con l'editor del codice. 
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFiscali_ImpostazioniGlobali))
        Me.MsTopPanel = New MSControls.MSTopPanel
        Me.MsBottomPanel = New MSControls.MSBottomPanel
        Me.MsPanel2 = New MSControls.MsPanel
        Me.MsCheckBox4 = New MSControls.MsCheckBox
        Me.lblAvvisoCUAccorpate = New System.Windows.Forms.Label
        Me.chkCUAccorpaModelliPerPercipiente = New MSControls.MsCheckBox
        Me.MsCheckBox3 = New MSControls.MsCheckBox
        Me.MsCheckBox1 = New MSControls.MsCheckBox
        Me.MsPanel1 = New MSControls.MsPanel
        Me.chkCLPC_VerificaPresenzaAFineAnno = New MSControls.MsCheckBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.cmbTipoCessione = New MSControls.MSComboBox(Me.components)
        Me.chkCLPC_ImpostaTuttiVersati = New MSControls.MsCheckBox
        Me.chkCLPC_UsaComuneCatastaleInSezione = New MSControls.MsCheckBox
        Me.MsPanel3 = New MSControls.MsPanel
        Me.chkCassettoFiscale_VecchioMetodoConnessione = New MSControls.MsCheckBox
        Me.cmdVerificaElencoComuni = New MSControls.MSButton
        Me.MsTextBox3 = New MSControls.MSTextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.chkConfrontoCU_770 = New MSControls.MsCheckBox
        Me.chkCassettoFiscale = New MSControls.MsCheckBox
        Me.chkVerificaCodiceTributoGenericoMinimi = New MSControls.MsCheckBox
        Me.chkUsaRecapitiRappresentateFiscale = New MSControls.MsCheckBox
        Me.MsTextBox2 = New MSControls.MSTextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.MsTextBox1 = New MSControls.MSTextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtCodiceAttività = New MSControls.MSTextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtCausale_PrestazioneOccasionale = New MSControls.MSTextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtCausaleSC_1040 = New MSControls.MSTextBox
        Me.txtCausaleSC_1019_1020 = New MSControls.MSTextBox
        Me.Label28 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.cmdOK = New MSControls.MSButton
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.MsBottomPanel.SuspendLayout()
        Me.MsPanel2.SuspendLayout()
        Me.MsPanel1.SuspendLayout()
        Me.MsPanel3.SuspendLayout()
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
        Me.MsTopPanel.GradientIntensity = 95
        Me.MsTopPanel.GradientPercentPosition = 40
        Me.MsTopPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsTopPanel.Location = New System.Drawing.Point(0, 0)
        Me.MsTopPanel.Logo = My.Resources.Resources.Impostazioni48
        Me.MsTopPanel.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.MsTopPanel.SalvaStatoControllo = False
        Me.MsTopPanel.Size = New System.Drawing.Size(697, 63)
        Me.MsTopPanel.SottoTitolo = "Opzioni Certificazione Unica / Modello 770 / CLPC / CIR"
        Me.MsTopPanel.TabIndex = 53
        Me.MsTopPanel.TabStop = False
        Me.MsTopPanel.Titolo = "IMPOSTAZIONI FISCALI"
        '
        'MsBottomPanel
        '
        Me.MsBottomPanel.BackColorGradient1 = System.Drawing.SystemColors.Window
        Me.MsBottomPanel.BackColorGradient2 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsBottomPanel.Controls.Add(Me.MsPanel2)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel1)
        Me.MsBottomPanel.Controls.Add(Me.MsPanel3)
        Me.MsBottomPanel.Controls.Add(Me.Panel1)
        Me.MsBottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MsBottomPanel.GradientIntensity = 10
        Me.MsBottomPanel.GradientPercentPosition = 90
        Me.MsBottomPanel.GradientType = System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal
        Me.MsBottomPanel.Location = New System.Drawing.Point(0, 63)
        Me.MsBottomPanel.Name = "MsBottomPanel"
        Me.MsBottomPanel.SalvaStatoControllo = False
        Me.MsBottomPanel.Size = New System.Drawing.Size(697, 568)
        Me.MsBottomPanel.TabIndex = 54
        '
        'MsPanel2
        '
        Me.MsPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel2.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel2.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel2.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.Controls.Add(Me.MsCheckBox4)
        Me.MsPanel2.Controls.Add(Me.lblAvvisoCUAccorpate)
        Me.MsPanel2.Controls.Add(Me.chkCUAccorpaModelliPerPercipiente)
        Me.MsPanel2.Controls.Add(Me.MsCheckBox3)
        Me.MsPanel2.Controls.Add(Me.MsCheckBox1)
        Me.MsPanel2.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel2.Location = New System.Drawing.Point(12, 248)
        Me.MsPanel2.Logo = My.Resources.Resources.Fatture770_32
        Me.MsPanel2.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel2.MostraLogo = True
        Me.MsPanel2.Name = "MsPanel2"
        Me.MsPanel2.SalvaStatoControllo = False
        Me.MsPanel2.Size = New System.Drawing.Size(673, 116)
        Me.MsPanel2.TabIndex = 403
        Me.MsPanel2.Titolo = "Certificazione Unica / Modello 770"
        Me.MsPanel2.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel2.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'MsCheckBox4
        '
        Me.MsCheckBox4.BackColor = System.Drawing.Color.Transparent
        Me.MsCheckBox4.Location = New System.Drawing.Point(384, 59)
        Me.MsCheckBox4.Name = "MsCheckBox4"
        Me.MsCheckBox4.Nascondi = False
        Me.MsCheckBox4.SalvaStatoControllo = False
        Me.MsCheckBox4.Size = New System.Drawing.Size(278, 37)
        Me.MsCheckBox4.TabIndex = 502
        Me.MsCheckBox4.Tag = "Segnala_Fatture_Minimi_Con_Importi_Esenti"
        Me.MsCheckBox4.Text = "Nei minimi/forfettari  segnala fatture contenenti importi esenti che non costituis" & _
            "cono reddito"
        Me.MsCheckBox4.UseVisualStyleBackColor = False
        '
        'lblAvvisoCUAccorpate
        '
        Me.lblAvvisoCUAccorpate.AutoSize = True
        Me.lblAvvisoCUAccorpate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAvvisoCUAccorpate.Location = New System.Drawing.Point(36, 87)
        Me.lblAvvisoCUAccorpate.Name = "lblAvvisoCUAccorpate"
        Me.lblAvvisoCUAccorpate.Size = New System.Drawing.Size(330, 13)
        Me.lblAvvisoCUAccorpate.TabIndex = 501
        Me.lblAvvisoCUAccorpate.Text = "(*) L'invio tramite programma richiede che questa opzione sia abilitata"
        '
        'chkCUAccorpaModelliPerPercipiente
        '
        Me.chkCUAccorpaModelliPerPercipiente.BackColor = System.Drawing.Color.Transparent
        Me.chkCUAccorpaModelliPerPercipiente.Location = New System.Drawing.Point(26, 67)
        Me.chkCUAccorpaModelliPerPercipiente.Name = "chkCUAccorpaModelliPerPercipiente"
        Me.chkCUAccorpaModelliPerPercipiente.Nascondi = False
        Me.chkCUAccorpaModelliPerPercipiente.SalvaStatoControllo = False
        Me.chkCUAccorpaModelliPerPercipiente.Size = New System.Drawing.Size(335, 17)
        Me.chkCUAccorpaModelliPerPercipiente.TabIndex = 500
        Me.chkCUAccorpaModelliPerPercipiente.Tag = "CU_Accorpa_Modelli_Per_Percipiente"
        Me.chkCUAccorpaModelliPerPercipiente.Text = "Quando possibile, nelle CU accorpa i modelli di ogni percipiente"
        Me.chkCUAccorpaModelliPerPercipiente.UseVisualStyleBackColor = False
        '
        'MsCheckBox3
        '
        Me.MsCheckBox3.BackColor = System.Drawing.Color.Transparent
        Me.MsCheckBox3.Location = New System.Drawing.Point(384, 44)
        Me.MsCheckBox3.Name = "MsCheckBox3"
        Me.MsCheckBox3.Nascondi = False
        Me.MsCheckBox3.SalvaStatoControllo = False
        Me.MsCheckBox3.Size = New System.Drawing.Size(199, 17)
        Me.MsCheckBox3.TabIndex = 494
        Me.MsCheckBox3.Tag = "Mod770_Accorpa_ST"
        Me.MsCheckBox3.Text = "Accorpa i dettagli del quadro ST"
        Me.MsCheckBox3.UseVisualStyleBackColor = False
        '
        'MsCheckBox1
        '
        Me.MsCheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.MsCheckBox1.Location = New System.Drawing.Point(26, 44)
        Me.MsCheckBox1.Name = "MsCheckBox1"
        Me.MsCheckBox1.Nascondi = False
        Me.MsCheckBox1.SalvaStatoControllo = False
        Me.MsCheckBox1.Size = New System.Drawing.Size(335, 17)
        Me.MsCheckBox1.TabIndex = 492
        Me.MsCheckBox1.Tag = "Non_Controllare_Differenza_RA_Operata_Versata"
        Me.MsCheckBox1.Text = "Non segnalare la differenza tra ritenuta operata e ritenuta versata"
        Me.MsCheckBox1.UseVisualStyleBackColor = False
        '
        'MsPanel1
        '
        Me.MsPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.MsPanel1.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel1.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel1.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.Controls.Add(Me.chkCLPC_VerificaPresenzaAFineAnno)
        Me.MsPanel1.Controls.Add(Me.Label11)
        Me.MsPanel1.Controls.Add(Me.Label9)
        Me.MsPanel1.Controls.Add(Me.cmbTipoCessione)
        Me.MsPanel1.Controls.Add(Me.chkCLPC_ImpostaTuttiVersati)
        Me.MsPanel1.Controls.Add(Me.chkCLPC_UsaComuneCatastaleInSezione)
        Me.MsPanel1.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel1.Location = New System.Drawing.Point(12, 370)
        Me.MsPanel1.Logo = My.Resources.Resources.CertificazioneSpeseStraordinarie32
        Me.MsPanel1.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel1.MostraLogo = True
        Me.MsPanel1.Name = "MsPanel1"
        Me.MsPanel1.SalvaStatoControllo = False
        Me.MsPanel1.Size = New System.Drawing.Size(673, 153)
        Me.MsPanel1.TabIndex = 402
        Me.MsPanel1.Titolo = "Certificazione Lavori Parti Comuni (CLPC)"
        Me.MsPanel1.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel1.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkCLPC_VerificaPresenzaAFineAnno
        '
        Me.chkCLPC_VerificaPresenzaAFineAnno.BackColor = System.Drawing.Color.Transparent
        Me.chkCLPC_VerificaPresenzaAFineAnno.Location = New System.Drawing.Point(384, 71)
        Me.chkCLPC_VerificaPresenzaAFineAnno.Name = "chkCLPC_VerificaPresenzaAFineAnno"
        Me.chkCLPC_VerificaPresenzaAFineAnno.Nascondi = False
        Me.chkCLPC_VerificaPresenzaAFineAnno.SalvaStatoControllo = False
        Me.chkCLPC_VerificaPresenzaAFineAnno.Size = New System.Drawing.Size(284, 17)
        Me.chkCLPC_VerificaPresenzaAFineAnno.TabIndex = 502
        Me.chkCLPC_VerificaPresenzaAFineAnno.Tag = "CLPC_Verifica_Presenza_Fine_Anno"
        Me.chkCLPC_VerificaPresenzaAFineAnno.Text = "Verifica la presenza del nominativo a fine anno fiscale"
        Me.chkCLPC_VerificaPresenzaAFineAnno.UseVisualStyleBackColor = False
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Transparent
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(23, 96)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(344, 55)
        Me.Label11.TabIndex = 501
        Me.Label11.Text = resources.GetString("Label11.Text")
        Me.Label11.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(23, 72)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(122, 13)
        Me.Label9.TabIndex = 497
        Me.Label9.Text = "Accorpamento interventi"
        '
        'cmbTipoCessione
        '
        Me.cmbTipoCessione.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.cmbTipoCessione.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoCessione.FocusBackColor = System.Drawing.SystemColors.Window
        Me.cmbTipoCessione.FormattingEnabled = True
        Me.cmbTipoCessione.ItemHeight = 13
        Me.cmbTipoCessione.Location = New System.Drawing.Point(151, 69)
        Me.cmbTipoCessione.Name = "cmbTipoCessione"
        Me.cmbTipoCessione.Nascondi = False
        Me.cmbTipoCessione.NomeCampoDaVisualizzare = "Descrizione"
        Me.cmbTipoCessione.SalvaStatoControllo = False
        Me.cmbTipoCessione.Size = New System.Drawing.Size(196, 21)
        Me.cmbTipoCessione.TabIndex = 496
        Me.cmbTipoCessione.Tag = "Id_CLPC_Citerio_Accorpamento_Interventi"
        '
        'chkCLPC_ImpostaTuttiVersati
        '
        Me.chkCLPC_ImpostaTuttiVersati.BackColor = System.Drawing.Color.Transparent
        Me.chkCLPC_ImpostaTuttiVersati.Location = New System.Drawing.Point(384, 44)
        Me.chkCLPC_ImpostaTuttiVersati.Name = "chkCLPC_ImpostaTuttiVersati"
        Me.chkCLPC_ImpostaTuttiVersati.Nascondi = False
        Me.chkCLPC_ImpostaTuttiVersati.SalvaStatoControllo = False
        Me.chkCLPC_ImpostaTuttiVersati.Size = New System.Drawing.Size(266, 17)
        Me.chkCLPC_ImpostaTuttiVersati.TabIndex = 495
        Me.chkCLPC_ImpostaTuttiVersati.Tag = "CLPC_Imposta_Tutti_Versati"
        Me.chkCLPC_ImpostaTuttiVersati.Text = "Imposta gli importi come ""completamente versati"""
        Me.chkCLPC_ImpostaTuttiVersati.UseVisualStyleBackColor = False
        '
        'chkCLPC_UsaComuneCatastaleInSezione
        '
        Me.chkCLPC_UsaComuneCatastaleInSezione.BackColor = System.Drawing.Color.Transparent
        Me.chkCLPC_UsaComuneCatastaleInSezione.Location = New System.Drawing.Point(26, 44)
        Me.chkCLPC_UsaComuneCatastaleInSezione.Name = "chkCLPC_UsaComuneCatastaleInSezione"
        Me.chkCLPC_UsaComuneCatastaleInSezione.Nascondi = False
        Me.chkCLPC_UsaComuneCatastaleInSezione.SalvaStatoControllo = False
        Me.chkCLPC_UsaComuneCatastaleInSezione.Size = New System.Drawing.Size(410, 17)
        Me.chkCLPC_UsaComuneCatastaleInSezione.TabIndex = 494
        Me.chkCLPC_UsaComuneCatastaleInSezione.Tag = "CLPC_Usa_Comune_Catastale_In_Sezione"
        Me.chkCLPC_UsaComuneCatastaleInSezione.Text = "In assenza della ""Sezione"" utilizza il codice catastale del comune"
        Me.chkCLPC_UsaComuneCatastaleInSezione.UseVisualStyleBackColor = False
        '
        'MsPanel3
        '
        Me.MsPanel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MsPanel3.BackColor = System.Drawing.Color.Transparent
        Me.MsPanel3.BackgroundImage = My.Resources.Resources.SfondoMSPanel_originale
        Me.MsPanel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MsPanel3.BorderColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel3.Controls.Add(Me.chkCassettoFiscale_VecchioMetodoConnessione)
        Me.MsPanel3.Controls.Add(Me.cmdVerificaElencoComuni)
        Me.MsPanel3.Controls.Add(Me.MsTextBox3)
        Me.MsPanel3.Controls.Add(Me.Label8)
        Me.MsPanel3.Controls.Add(Me.chkConfrontoCU_770)
        Me.MsPanel3.Controls.Add(Me.chkCassettoFiscale)
        Me.MsPanel3.Controls.Add(Me.chkVerificaCodiceTributoGenericoMinimi)
        Me.MsPanel3.Controls.Add(Me.chkUsaRecapitiRappresentateFiscale)
        Me.MsPanel3.Controls.Add(Me.MsTextBox2)
        Me.MsPanel3.Controls.Add(Me.Label6)
        Me.MsPanel3.Controls.Add(Me.MsTextBox1)
        Me.MsPanel3.Controls.Add(Me.Label5)
        Me.MsPanel3.Controls.Add(Me.txtCodiceAttività)
        Me.MsPanel3.Controls.Add(Me.Label4)
        Me.MsPanel3.Controls.Add(Me.txtCausale_PrestazioneOccasionale)
        Me.MsPanel3.Controls.Add(Me.Label3)
        Me.MsPanel3.Controls.Add(Me.txtCausaleSC_1040)
        Me.MsPanel3.Controls.Add(Me.txtCausaleSC_1019_1020)
        Me.MsPanel3.Controls.Add(Me.Label28)
        Me.MsPanel3.Controls.Add(Me.Label1)
        Me.MsPanel3.FontTitolo = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MsPanel3.Location = New System.Drawing.Point(12, 15)
        Me.MsPanel3.Logo = My.Resources.Resources.Impostazioni32
        Me.MsPanel3.LogoSizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.MsPanel3.MostraLogo = True
        Me.MsPanel3.Name = "MsPanel3"
        Me.MsPanel3.SalvaStatoControllo = False
        Me.MsPanel3.Size = New System.Drawing.Size(673, 227)
        Me.MsPanel3.TabIndex = 0
        Me.MsPanel3.Titolo = "Impostazioni generali"
        Me.MsPanel3.TitoloColor1 = System.Drawing.SystemColors.GradientActiveCaption
        Me.MsPanel3.TitoloColor2 = System.Drawing.SystemColors.GradientInactiveCaption
        '
        'chkCassettoFiscale_VecchioMetodoConnessione
        '
        Me.chkCassettoFiscale_VecchioMetodoConnessione.BackColor = System.Drawing.Color.Transparent
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Location = New System.Drawing.Point(48, 73)
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Name = "chkCassettoFiscale_VecchioMetodoConnessione"
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Nascondi = False
        Me.chkCassettoFiscale_VecchioMetodoConnessione.SalvaStatoControllo = False
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Size = New System.Drawing.Size(219, 17)
        Me.chkCassettoFiscale_VecchioMetodoConnessione.TabIndex = 500
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Tag = "Vecchia_Versione_Verifica_Cassetto_Fiscale"
        Me.chkCassettoFiscale_VecchioMetodoConnessione.Text = "Utilizza il vecchio metodo di connessione"
        Me.chkCassettoFiscale_VecchioMetodoConnessione.UseVisualStyleBackColor = False
        '
        'cmdVerificaElencoComuni
        '
        Me.cmdVerificaElencoComuni.BackColor = System.Drawing.Color.Transparent
        Me.cmdVerificaElencoComuni.BackgroundImageClick = My.Resources.Resources.MSButtonClick
        Me.cmdVerificaElencoComuni.BackgroundImageHover = My.Resources.Resources.MSButtonHover
        Me.cmdVerificaElencoComuni.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdVerificaElencoComuni.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdVerificaElencoComuni.FlatAppearance.BorderSize = 0
        Me.cmdVerificaElencoComuni.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdVerificaElencoComuni.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdVerificaElencoComuni.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdVerificaElencoComuni.Image = My.Resources.Resources.Indirizzo16
        Me.cmdVerificaElencoComuni.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVerificaElencoComuni.Location = New System.Drawing.Point(266, 171)
        Me.cmdVerificaElencoComuni.Name = "cmdVerificaElencoComuni"
        Me.cmdVerificaElencoComuni.Nascondi = False
        Me.cmdVerificaElencoComuni.Size = New System.Drawing.Size(209, 27)
        Me.cmdVerificaElencoComuni.TabIndex = 499
        Me.cmdVerificaElencoComuni.Tag = ""
        Me.cmdVerificaElencoComuni.Text = "  Verifica presenza comuni duplicati"
        Me.cmdVerificaElencoComuni.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVerificaElencoComuni.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdVerificaElencoComuni.UseVisualStyleBackColor = False
        '
        'MsTextBox3
        '
        Me.MsTextBox3.AccettaNumeriNegativi = False
        Me.MsTextBox3.BackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox3.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.MsTextBox3.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.MsTextBox3.FocusBackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox3.Location = New System.Drawing.Point(163, 175)
        Me.MsTextBox3.Name = "MsTextBox3"
        Me.MsTextBox3.Nascondi = False
        Me.MsTextBox3.NumeroDecimali = 0
        Me.MsTextBox3.SalvaStatoControllo = False
        Me.MsTextBox3.SelezionaTestoSuFocus = True
        Me.MsTextBox3.SimboloMigliaia = False
        Me.MsTextBox3.Size = New System.Drawing.Size(58, 20)
        Me.MsTextBox3.TabIndex = 497
        Me.MsTextBox3.Tag = "Timeout_Connessione"
        Me.MsTextBox3.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumeroIntero
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(27, 178)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(130, 13)
        Me.Label8.TabIndex = 498
        Me.Label8.Text = "Timeout connessione (ms)"
        '
        'chkConfrontoCU_770
        '
        Me.chkConfrontoCU_770.BackColor = System.Drawing.Color.Transparent
        Me.chkConfrontoCU_770.Location = New System.Drawing.Point(273, 50)
        Me.chkConfrontoCU_770.Name = "chkConfrontoCU_770"
        Me.chkConfrontoCU_770.Nascondi = False
        Me.chkConfrontoCU_770.SalvaStatoControllo = False
        Me.chkConfrontoCU_770.Size = New System.Drawing.Size(389, 17)
        Me.chkConfrontoCU_770.TabIndex = 496
        Me.chkConfrontoCU_770.Tag = "Abilita_Confronto_CU_770"
        Me.chkConfrontoCU_770.Text = "Confronto tra CU e 770  (richiede l'invio dei file tramite questo programma)"
        Me.chkConfrontoCU_770.UseVisualStyleBackColor = False
        '
        'chkCassettoFiscale
        '
        Me.chkCassettoFiscale.BackColor = System.Drawing.Color.Transparent
        Me.chkCassettoFiscale.Location = New System.Drawing.Point(30, 50)
        Me.chkCassettoFiscale.Name = "chkCassettoFiscale"
        Me.chkCassettoFiscale.Nascondi = False
        Me.chkCassettoFiscale.SalvaStatoControllo = False
        Me.chkCassettoFiscale.Size = New System.Drawing.Size(230, 17)
        Me.chkCassettoFiscale.TabIndex = 495
        Me.chkCassettoFiscale.Tag = "Abilita_Cassetto_Fiscale"
        Me.chkCassettoFiscale.Text = "Abilita la verifica tramite il Cassetto Fiscale  del condominio"
        Me.chkCassettoFiscale.UseVisualStyleBackColor = False
        '
        'chkVerificaCodiceTributoGenericoMinimi
        '
        Me.chkVerificaCodiceTributoGenericoMinimi.BackColor = System.Drawing.Color.Transparent
        Me.chkVerificaCodiceTributoGenericoMinimi.Location = New System.Drawing.Point(273, 151)
        Me.chkVerificaCodiceTributoGenericoMinimi.Name = "chkVerificaCodiceTributoGenericoMinimi"
        Me.chkVerificaCodiceTributoGenericoMinimi.Nascondi = False
        Me.chkVerificaCodiceTributoGenericoMinimi.SalvaStatoControllo = False
        Me.chkVerificaCodiceTributoGenericoMinimi.Size = New System.Drawing.Size(389, 17)
        Me.chkVerificaCodiceTributoGenericoMinimi.TabIndex = 494
        Me.chkVerificaCodiceTributoGenericoMinimi.Tag = "Verifica_Codice_Tributo_Generico_Minimi"
        Me.chkVerificaCodiceTributoGenericoMinimi.Text = "Avvisa se viene utilizzata la causale generica per i soggetti ""minimi"""
        Me.chkVerificaCodiceTributoGenericoMinimi.UseVisualStyleBackColor = False
        '
        'chkUsaRecapitiRappresentateFiscale
        '
        Me.chkUsaRecapitiRappresentateFiscale.BackColor = System.Drawing.Color.Transparent
        Me.chkUsaRecapitiRappresentateFiscale.Location = New System.Drawing.Point(273, 74)
        Me.chkUsaRecapitiRappresentateFiscale.Name = "chkUsaRecapitiRappresentateFiscale"
        Me.chkUsaRecapitiRappresentateFiscale.Nascondi = False
        Me.chkUsaRecapitiRappresentateFiscale.SalvaStatoControllo = False
        Me.chkUsaRecapitiRappresentateFiscale.Size = New System.Drawing.Size(304, 17)
        Me.chkUsaRecapitiRappresentateFiscale.TabIndex = 6
        Me.chkUsaRecapitiRappresentateFiscale.Tag = "Usa_Recapiti_Rappresentante_Fiscale"
        Me.chkUsaRecapitiRappresentateFiscale.Text = "Il domicilio fiscale dei condomini è presso l'amministratore"
        Me.chkUsaRecapitiRappresentateFiscale.UseVisualStyleBackColor = False
        '
        'MsTextBox2
        '
        Me.MsTextBox2.AccettaNumeriNegativi = True
        Me.MsTextBox2.BackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox2.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.MsTextBox2.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.MsTextBox2.FocusBackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox2.Location = New System.Drawing.Point(489, 97)
        Me.MsTextBox2.MaxLength = 2
        Me.MsTextBox2.Name = "MsTextBox2"
        Me.MsTextBox2.Nascondi = False
        Me.MsTextBox2.NumeroDecimali = 2
        Me.MsTextBox2.SalvaStatoControllo = False
        Me.MsTextBox2.SelezionaTestoSuFocus = True
        Me.MsTextBox2.SimboloMigliaia = True
        Me.MsTextBox2.Size = New System.Drawing.Size(33, 20)
        Me.MsTextBox2.TabIndex = 490
        Me.MsTextBox2.Tag = "Causale_H_Esteri"
        Me.MsTextBox2.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumero
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(270, 100)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(182, 13)
        Me.Label6.TabIndex = 491
        Me.Label6.Text = "Causale percipienti residenti all'estero"
        '
        'MsTextBox1
        '
        Me.MsTextBox1.AccettaNumeriNegativi = True
        Me.MsTextBox1.BackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox1.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.MsTextBox1.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.MsTextBox1.FocusBackColor = System.Drawing.SystemColors.Window
        Me.MsTextBox1.Location = New System.Drawing.Point(188, 149)
        Me.MsTextBox1.MaxLength = 2
        Me.MsTextBox1.Name = "MsTextBox1"
        Me.MsTextBox1.Nascondi = False
        Me.MsTextBox1.NumeroDecimali = 2
        Me.MsTextBox1.SalvaStatoControllo = False
        Me.MsTextBox1.SelezionaTestoSuFocus = True
        Me.MsTextBox1.SimboloMigliaia = True
        Me.MsTextBox1.Size = New System.Drawing.Size(33, 20)
        Me.MsTextBox1.TabIndex = 488
        Me.MsTextBox1.Tag = "Causale_H_Minimi"
        Me.MsTextBox1.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumero
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(27, 152)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(137, 13)
        Me.Label5.TabIndex = 489
        Me.Label5.Text = "Causale percipienti ""minimi"""
        '
        'txtCodiceAttività
        '
        Me.txtCodiceAttività.AccettaNumeriNegativi = True
        Me.txtCodiceAttività.BackColor = System.Drawing.SystemColors.Window
        Me.txtCodiceAttività.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCodiceAttività.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtCodiceAttività.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtCodiceAttività.Location = New System.Drawing.Point(569, 192)
        Me.txtCodiceAttività.MaxLength = 6
        Me.txtCodiceAttività.Name = "txtCodiceAttività"
        Me.txtCodiceAttività.Nascondi = False
        Me.txtCodiceAttività.NumeroDecimali = 0
        Me.txtCodiceAttività.SalvaStatoControllo = False
        Me.txtCodiceAttività.SelezionaTestoSuFocus = True
        Me.txtCodiceAttività.SimboloMigliaia = True
        Me.txtCodiceAttività.Size = New System.Drawing.Size(60, 20)
        Me.txtCodiceAttività.TabIndex = 5
        Me.txtCodiceAttività.Tag = "Codice_Attivita"
        Me.txtCodiceAttività.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumero
        Me.txtCodiceAttività.Visible = False
        '
        'Label4
        '
        Me.Label4.ForeColor = System.Drawing.Color.Red
        Me.Label4.Location = New System.Drawing.Point(522, 162)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(226, 27)
        Me.Label4.TabIndex = 487
        Me.Label4.Text = "Codice attività sostituto d'imposta (condominio)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "spostato nel ""condominio"""
        Me.Label4.Visible = False
        '
        'txtCausale_PrestazioneOccasionale
        '
        Me.txtCausale_PrestazioneOccasionale.AccettaNumeriNegativi = True
        Me.txtCausale_PrestazioneOccasionale.BackColor = System.Drawing.SystemColors.Window
        Me.txtCausale_PrestazioneOccasionale.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCausale_PrestazioneOccasionale.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtCausale_PrestazioneOccasionale.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtCausale_PrestazioneOccasionale.Location = New System.Drawing.Point(489, 123)
        Me.txtCausale_PrestazioneOccasionale.MaxLength = 2
        Me.txtCausale_PrestazioneOccasionale.Name = "txtCausale_PrestazioneOccasionale"
        Me.txtCausale_PrestazioneOccasionale.Nascondi = False
        Me.txtCausale_PrestazioneOccasionale.NumeroDecimali = 2
        Me.txtCausale_PrestazioneOccasionale.SalvaStatoControllo = False
        Me.txtCausale_PrestazioneOccasionale.SelezionaTestoSuFocus = True
        Me.txtCausale_PrestazioneOccasionale.SimboloMigliaia = True
        Me.txtCausale_PrestazioneOccasionale.Size = New System.Drawing.Size(33, 20)
        Me.txtCausale_PrestazioneOccasionale.TabIndex = 4
        Me.txtCausale_PrestazioneOccasionale.Tag = "Causale_Prestazione_Occasionale"
        Me.txtCausale_PrestazioneOccasionale.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumero
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(270, 126)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(205, 13)
        Me.Label3.TabIndex = 485
        Me.Label3.Text = "Causale percipienti prestazioni occasionali"
        '
        'txtCausaleSC_1040
        '
        Me.txtCausaleSC_1040.AccettaNumeriNegativi = True
        Me.txtCausaleSC_1040.BackColor = System.Drawing.SystemColors.Window
        Me.txtCausaleSC_1040.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCausaleSC_1040.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtCausaleSC_1040.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtCausaleSC_1040.Location = New System.Drawing.Point(188, 97)
        Me.txtCausaleSC_1040.MaxLength = 2
        Me.txtCausaleSC_1040.Name = "txtCausaleSC_1040"
        Me.txtCausaleSC_1040.Nascondi = False
        Me.txtCausaleSC_1040.NumeroDecimali = 2
        Me.txtCausaleSC_1040.SalvaStatoControllo = False
        Me.txtCausaleSC_1040.SelezionaTestoSuFocus = True
        Me.txtCausaleSC_1040.SimboloMigliaia = True
        Me.txtCausaleSC_1040.Size = New System.Drawing.Size(33, 20)
        Me.txtCausaleSC_1040.TabIndex = 2
        Me.txtCausaleSC_1040.Tag = "Causale_H_1040"
        Me.txtCausaleSC_1040.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumero
        '
        'txtCausaleSC_1019_1020
        '
        Me.txtCausaleSC_1019_1020.AccettaNumeriNegativi = True
        Me.txtCausaleSC_1019_1020.BackColor = System.Drawing.SystemColors.Window
        Me.txtCausaleSC_1019_1020.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCausaleSC_1019_1020.DisabledBackColor = System.Drawing.SystemColors.Control
        Me.txtCausaleSC_1019_1020.FocusBackColor = System.Drawing.SystemColors.Window
        Me.txtCausaleSC_1019_1020.Location = New System.Drawing.Point(188, 123)
        Me.txtCausaleSC_1019_1020.MaxLength = 2
        Me.txtCausaleSC_1019_1020.Name = "txtCausaleSC_1019_1020"
        Me.txtCausaleSC_1019_1020.Nascondi = False
        Me.txtCausaleSC_1019_1020.NumeroDecimali = 2
        Me.txtCausaleSC_1019_1020.SalvaStatoControllo = False
        Me.txtCausaleSC_1019_1020.SelezionaTestoSuFocus = True
        Me.txtCausaleSC_1019_1020.SimboloMigliaia = True
        Me.txtCausaleSC_1019_1020.Size = New System.Drawing.Size(33, 20)
        Me.txtCausaleSC_1019_1020.TabIndex = 3
        Me.txtCausaleSC_1019_1020.Tag = "Causale_H_1019_1020"
        Me.txtCausaleSC_1019_1020.TipoDato = MSControls.MSTextBox.eMSTestBox_Tipo.TBNumero
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(27, 100)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(123, 13)
        Me.Label28.TabIndex = 477
        Me.Label28.Text = "Causale percipienti 1040"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 126)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(152, 13)
        Me.Label1.TabIndex = 478
        Me.Label1.Text = "Causale percipienti 1019/1020"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.cmdOK)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.Label10)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 529)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(697, 39)
        Me.Panel1.TabIndex = 401
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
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
        Me.cmdOK.Location = New System.Drawing.Point(601, 7)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Nascondi = False
        Me.cmdOK.Size = New System.Drawing.Size(79, 27)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Tag = "SalvaChiudi"
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(35, -3)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(399, 42)
        Me.Label7.TabIndex = 499
        Me.Label7.Text = "Negli anni fiscali 2023 e seguenti questa opzione non sarà applicata: gli interven" & _
            "ti saranno sempre dichiarati singolarmente tranne che nei casi previsti dalle re" & _
            "gole di creazione del file telematico"
        Me.Label7.Visible = False
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(440, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(164, 39)
        Me.Label10.TabIndex = 500
        Me.Label10.Text = "<--- per ora questa cosa è stata disattivata, vedi commenti dove si usa questa op" & _
            "zione"
        Me.Label10.Visible = False
        '
        'frmFiscali_ImpostazioniGlobali
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(697, 631)
        Me.Controls.Add(Me.MsBottomPanel)
        Me.Controls.Add(Me.MsTopPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFiscali_ImpostazioniGlobali"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IMPOSTAZIONI FISCALI"
        Me.MsBottomPanel.ResumeLayout(False)
        Me.MsPanel2.ResumeLayout(False)
        Me.MsPanel2.PerformLayout()
        Me.MsPanel1.ResumeLayout(False)
        Me.MsPanel1.PerformLayout()
        Me.MsPanel3.ResumeLayout(False)
        Me.MsPanel3.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents MsPanel3 As MSControls.MsPanel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cmdOK As MSControls.MSButton
    Friend WithEvents txtCausaleSC_1040 As MSControls.MSTextBox
    Friend WithEvents txtCausaleSC_1019_1020 As MSControls.MSTextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkUsaRecapitiRappresentateFiscale As MSControls.MsCheckBox
    Friend WithEvents txtCausale_PrestazioneOccasionale As MSControls.MSTextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtCodiceAttività As MSControls.MSTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents MsTextBox1 As MSControls.MSTextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents MsTextBox2 As MSControls.MSTextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents MsCheckBox1 As MSControls.MsCheckBox
    Friend WithEvents MsPanel1 As MSControls.MsPanel
    Friend WithEvents chkCLPC_UsaComuneCatastaleInSezione As MSControls.MsCheckBox
    Friend WithEvents chkCLPC_ImpostaTuttiVersati As MSControls.MsCheckBox
    Friend WithEvents chkVerificaCodiceTributoGenericoMinimi As MSControls.MsCheckBox
    Friend WithEvents chkCassettoFiscale As MSControls.MsCheckBox
    Friend WithEvents MsPanel2 As MSControls.MsPanel
    Friend WithEvents chkConfrontoCU_770 As MSControls.MsCheckBox
    Friend WithEvents MsTextBox3 As MSControls.MSTextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents MsCheckBox3 As MSControls.MsCheckBox
    Friend WithEvents cmbTipoCessione As MSControls.MSComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cmdVerificaElencoComuni As MSControls.MSButton
    Friend WithEvents chkCUAccorpaModelliPerPercipiente As MSControls.MsCheckBox
    Friend WithEvents lblAvvisoCUAccorpate As System.Windows.Forms.Label
    Friend WithEvents chkCassettoFiscale_VecchioMetodoConnessione As MSControls.MsCheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents MsCheckBox4 As MSControls.MsCheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents chkCLPC_VerificaPresenzaAFineAnno As MSControls.MsCheckBox
End Class
