' The layout of frmResidui (its code is in frmResidui.vb, .Filtri.vb, .DURC.vb and frmResidui.Elenco.vb): the filters
' (condominium, year, dates, supplier, kinds of entries), the grouping, the list of residuals and
' its commands. The code's handlers are wired here.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmResidui

    Private components As System.ComponentModel.IContainer

    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents pnlFiltri As System.Windows.Forms.Panel
    Friend WithEvents lblCondominio As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaCondominio As MSControls.MSButton
    Friend WithEvents lblEsercizio As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaEsercizi As MSControls.MSButton
    Friend WithEvents lblDal As System.Windows.Forms.Label
    Friend WithEvents dtpDal As MSControls.MSDateTimePicker
    Friend WithEvents cmdAnnullaDal As MSControls.MSButton
    Friend WithEvents lblAl As System.Windows.Forms.Label
    Friend WithEvents dtpAl As MSControls.MSDateTimePicker
    Friend WithEvents cmdAnnullaAl As MSControls.MSButton
    Friend WithEvents cmdNominativo As MSControls.MSButton
    Friend WithEvents lnkNominativo As MSControls.MSLinkLabel
    Friend WithEvents cmdAnnullaNominativo As MSControls.MSButton
    Friend WithEvents pnlAmministratore As System.Windows.Forms.Panel
    Friend WithEvents chkSpese As MSControls.MsCheckBox
    Friend WithEvents chkAltreRegistrazioni As MSControls.MsCheckBox
    Friend WithEvents chkIgnoraResiduo As MSControls.MsCheckBox
    Friend WithEvents chkEvidenziaCLPC As MSControls.MsCheckBox
    Friend WithEvents cmdDurc As MSControls.MSButton
    Friend WithEvents cmdSincronizzaDURC As MSControls.MSButton
    Friend WithEvents grpRaggruppa As System.Windows.Forms.GroupBox
    Friend WithEvents optNessunGruppo As MSControls.MsRadioButton
    Friend WithEvents optRaggruppaPerCondominio As MSControls.MsRadioButton
    Friend WithEvents optRaggruppaPerFornitore As MSControls.MsRadioButton
    Friend WithEvents optRaggruppaPerEsercizio As MSControls.MsRadioButton
    Friend WithEvents optRaggruppaPerTipo As MSControls.MsRadioButton
    Friend WithEvents pnlElenco As MSControls.MsPanel
    Friend WithEvents lvwElenco As MSControls.MSListView
    Friend WithEvents colNominativo As System.Windows.Forms.ColumnHeader
    Friend WithEvents colEsercizio As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDescrizione As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFattura As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDataFattura As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDovuto As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPagato As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSaldo As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDaConfermare As System.Windows.Forms.ColumnHeader
    Friend WithEvents iml16 As System.Windows.Forms.ImageList
    Friend WithEvents pnlComandi As System.Windows.Forms.Panel
    Friend WithEvents cmdTutti As MSControls.MSButton
    Friend WithEvents cmdNessuno As MSControls.MSButton
    Friend WithEvents cmdStampaElenco As MSControls.MSButton
    Friend WithEvents cmdModificaIgnoraResiduo As MSControls.MSButton
    Friend WithEvents cmdEliminaPagamentiNonConfermati As MSControls.MSButton
    Friend WithEvents cmdOrdiniDiPagamento As MSControls.MSButton
    Friend WithEvents ctxElenco As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSchedaFornitore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVisualizzaDURC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLegendaDURC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopiaBIANFornitore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDettagliScadenze As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRegistroContabilità As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaldoContoCorrenteCondominiale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEccezioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllegati As System.Windows.Forms.ToolStripMenuItem

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MsTopPanel = New MSControls.MSTopPanel()
        Me.pnlFiltri = New System.Windows.Forms.Panel()
        Me.pnlCondominio = New System.Windows.Forms.Panel()
        Me.lblCondominio = New System.Windows.Forms.Label()
        Me.txtCondominio = New MSControls.MSTextBox()
        Me.cmdAnnullaCondominio = New MSControls.MSButton()
        Me.chkTuttiCondomini = New MSControls.MsCheckBox()
        Me.lblEsercizio = New System.Windows.Forms.Label()
        Me.cmbEsercizi = New MSControls.MSComboBox()
        Me.cmdAnnullaEsercizi = New MSControls.MSButton()
        Me.lblDal = New System.Windows.Forms.Label()
        Me.dtpDal = New MSControls.MSDateTimePicker()
        Me.cmdAnnullaDal = New MSControls.MSButton()
        Me.lblAl = New System.Windows.Forms.Label()
        Me.dtpAl = New MSControls.MSDateTimePicker()
        Me.cmdAnnullaAl = New MSControls.MSButton()
        Me.cmdNominativo = New MSControls.MSButton()
        Me.lnkNominativo = New MSControls.MSLinkLabel()
        Me.cmdAnnullaNominativo = New MSControls.MSButton()
        Me.pnlAmministratore = New System.Windows.Forms.Panel()
        Me.cmdAmministratore = New MSControls.MSButton()
        Me.lblAmministratore = New System.Windows.Forms.Label()
        Me.cmdAnnullaAmministratore = New MSControls.MSButton()
        Me.chkSpese = New MSControls.MsCheckBox()
        Me.chkAltreRegistrazioni = New MSControls.MsCheckBox()
        Me.chkIgnoraResiduo = New MSControls.MsCheckBox()
        Me.chkCertificazioneStraordinaria = New MSControls.MsCheckBox()
        Me.chkEscludiCertificazioneStraordinaria = New MSControls.MsCheckBox()
        Me.chkEvidenziaCLPC = New MSControls.MsCheckBox()
        Me.chkMostraIBAN = New MSControls.MsCheckBox()
        Me.chkMostraEccezioni = New MSControls.MsCheckBox()
        Me.chkDurc = New MSControls.MsCheckBox()
        Me.cmdDurc = New MSControls.MSButton()
        Me.cmdSincronizzaDURC = New MSControls.MSButton()
        Me.grpRaggruppa = New System.Windows.Forms.GroupBox()
        Me.optNessunGruppo = New MSControls.MsRadioButton()
        Me.optRaggruppaPerCondominio = New MSControls.MsRadioButton()
        Me.optRaggruppaPerFornitore = New MSControls.MsRadioButton()
        Me.optRaggruppaPerEsercizio = New MSControls.MsRadioButton()
        Me.optRaggruppaPerTipo = New MSControls.MsRadioButton()
        Me.pnlElenco = New MSControls.MsPanel()
        Me.lvwElenco = New MSControls.MSListView()
        Me.colNominativo = New System.Windows.Forms.ColumnHeader()
        Me.colEsercizio = New System.Windows.Forms.ColumnHeader()
        Me.colDescrizione = New System.Windows.Forms.ColumnHeader()
        Me.colFattura = New System.Windows.Forms.ColumnHeader()
        Me.colDataFattura = New System.Windows.Forms.ColumnHeader()
        Me.colDovuto = New System.Windows.Forms.ColumnHeader()
        Me.colPagato = New System.Windows.Forms.ColumnHeader()
        Me.colSaldo = New System.Windows.Forms.ColumnHeader()
        Me.colDaConfermare = New System.Windows.Forms.ColumnHeader()
        Me.colCC = New System.Windows.Forms.ColumnHeader()
        Me.iml16 = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlComandi = New System.Windows.Forms.Panel()
        Me.chkSelezioneMultipla = New MSControls.MsCheckBox()
        Me.cmdTutti = New MSControls.MSButton()
        Me.cmdNessuno = New MSControls.MSButton()
        Me.cmdStampaElenco = New MSControls.MSButton()
        Me.cmdModificaIgnoraResiduo = New MSControls.MSButton()
        Me.cmdEliminaPagamentiNonConfermati = New MSControls.MSButton()
        Me.cmdOrdiniDiPagamento = New MSControls.MSButton()
        Me.ctxElenco = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSchedaFornitore = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVisualizzaDURC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLegendaDURC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopiaBIANFornitore = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDettagliScadenze = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRegistroContabilità = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaldoContoCorrenteCondominiale = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEccezioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllegati = New System.Windows.Forms.ToolStripMenuItem()
        Me.SuspendLayout()
        Me.MsTopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MsTopPanel.Size = New System.Drawing.Size(1000, 50)
        Me.MsTopPanel.Titolo = "RESIDUI"
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.pnlFiltri.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlFiltri.Size = New System.Drawing.Size(1000, 150)
        Me.pnlFiltri.Name = "pnlFiltri"
        Me.pnlCondominio.Location = New System.Drawing.Point(4, 4)
        Me.pnlCondominio.Size = New System.Drawing.Size(250, 26)
        Me.pnlCondominio.Name = "pnlCondominio"
        Me.pnlFiltri.Controls.Add(Me.pnlCondominio)
        Me.lblCondominio.Location = New System.Drawing.Point(0, 4)
        Me.lblCondominio.Size = New System.Drawing.Size(80, 16)
        Me.lblCondominio.Text = "Condominio"
        Me.lblCondominio.Name = "lblCondominio"
        Me.pnlCondominio.Controls.Add(Me.lblCondominio)
        Me.txtCondominio.Location = New System.Drawing.Point(84, 2)
        Me.txtCondominio.Size = New System.Drawing.Size(130, 20)
        Me.txtCondominio.Name = "txtCondominio"
        Me.pnlCondominio.Controls.Add(Me.txtCondominio)
        Me.cmdAnnullaCondominio.Location = New System.Drawing.Point(218, 1)
        Me.cmdAnnullaCondominio.Size = New System.Drawing.Size(24, 22)
        Me.cmdAnnullaCondominio.Text = "X"
        Me.cmdAnnullaCondominio.Name = "cmdAnnullaCondominio"
        Me.pnlCondominio.Controls.Add(Me.cmdAnnullaCondominio)
        Me.chkTuttiCondomini.Location = New System.Drawing.Point(260, 6)
        Me.chkTuttiCondomini.Size = New System.Drawing.Size(140, 20)
        Me.chkTuttiCondomini.Text = "Tutti i condomini"
        Me.chkTuttiCondomini.Name = "chkTuttiCondomini"
        Me.pnlFiltri.Controls.Add(Me.chkTuttiCondomini)
        Me.lblEsercizio.Location = New System.Drawing.Point(410, 8)
        Me.lblEsercizio.Size = New System.Drawing.Size(60, 16)
        Me.lblEsercizio.Text = "Esercizio"
        Me.lblEsercizio.Name = "lblEsercizio"
        Me.pnlFiltri.Controls.Add(Me.lblEsercizio)
        Me.cmbEsercizi.Location = New System.Drawing.Point(472, 6)
        Me.cmbEsercizi.Size = New System.Drawing.Size(200, 21)
        Me.cmbEsercizi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEsercizi.Name = "cmbEsercizi"
        Me.pnlFiltri.Controls.Add(Me.cmbEsercizi)
        Me.cmdAnnullaEsercizi.Location = New System.Drawing.Point(676, 5)
        Me.cmdAnnullaEsercizi.Size = New System.Drawing.Size(24, 22)
        Me.cmdAnnullaEsercizi.Text = "X"
        Me.cmdAnnullaEsercizi.Name = "cmdAnnullaEsercizi"
        Me.pnlFiltri.Controls.Add(Me.cmdAnnullaEsercizi)
        Me.lblDal.Location = New System.Drawing.Point(4, 38)
        Me.lblDal.Size = New System.Drawing.Size(30, 16)
        Me.lblDal.Text = "Dal"
        Me.lblDal.Name = "lblDal"
        Me.pnlFiltri.Controls.Add(Me.lblDal)
        Me.dtpDal.Location = New System.Drawing.Point(40, 36)
        Me.dtpDal.Size = New System.Drawing.Size(100, 22)
        Me.dtpDal.Name = "dtpDal"
        Me.pnlFiltri.Controls.Add(Me.dtpDal)
        Me.cmdAnnullaDal.Location = New System.Drawing.Point(144, 36)
        Me.cmdAnnullaDal.Size = New System.Drawing.Size(24, 22)
        Me.cmdAnnullaDal.Text = "X"
        Me.cmdAnnullaDal.Name = "cmdAnnullaDal"
        Me.pnlFiltri.Controls.Add(Me.cmdAnnullaDal)
        Me.lblAl.Location = New System.Drawing.Point(180, 38)
        Me.lblAl.Size = New System.Drawing.Size(24, 16)
        Me.lblAl.Text = "Al"
        Me.lblAl.Name = "lblAl"
        Me.pnlFiltri.Controls.Add(Me.lblAl)
        Me.dtpAl.Location = New System.Drawing.Point(206, 36)
        Me.dtpAl.Size = New System.Drawing.Size(100, 22)
        Me.dtpAl.Name = "dtpAl"
        Me.pnlFiltri.Controls.Add(Me.dtpAl)
        Me.cmdAnnullaAl.Location = New System.Drawing.Point(310, 36)
        Me.cmdAnnullaAl.Size = New System.Drawing.Size(24, 22)
        Me.cmdAnnullaAl.Text = "X"
        Me.cmdAnnullaAl.Name = "cmdAnnullaAl"
        Me.pnlFiltri.Controls.Add(Me.cmdAnnullaAl)
        Me.cmdNominativo.Location = New System.Drawing.Point(350, 36)
        Me.cmdNominativo.Size = New System.Drawing.Size(80, 22)
        Me.cmdNominativo.Text = "Fornitore"
        Me.cmdNominativo.Name = "cmdNominativo"
        Me.pnlFiltri.Controls.Add(Me.cmdNominativo)
        Me.lnkNominativo.Location = New System.Drawing.Point(434, 40)
        Me.lnkNominativo.Size = New System.Drawing.Size(240, 16)
        Me.lnkNominativo.DefaultTestoAttivo = "(tutti i fornitori)"
        Me.lnkNominativo.Text = "(tutti i fornitori)"
        Me.lnkNominativo.Name = "lnkNominativo"
        Me.pnlFiltri.Controls.Add(Me.lnkNominativo)
        Me.cmdAnnullaNominativo.Location = New System.Drawing.Point(676, 36)
        Me.cmdAnnullaNominativo.Size = New System.Drawing.Size(24, 22)
        Me.cmdAnnullaNominativo.Text = "X"
        Me.cmdAnnullaNominativo.Name = "cmdAnnullaNominativo"
        Me.pnlFiltri.Controls.Add(Me.cmdAnnullaNominativo)
        Me.pnlAmministratore.Location = New System.Drawing.Point(710, 4)
        Me.pnlAmministratore.Size = New System.Drawing.Size(280, 26)
        Me.pnlAmministratore.Name = "pnlAmministratore"
        Me.pnlFiltri.Controls.Add(Me.pnlAmministratore)
        Me.cmdAmministratore.Location = New System.Drawing.Point(0, 2)
        Me.cmdAmministratore.Size = New System.Drawing.Size(100, 22)
        Me.cmdAmministratore.Text = "Amministratore"
        Me.cmdAmministratore.Name = "cmdAmministratore"
        Me.pnlAmministratore.Controls.Add(Me.cmdAmministratore)
        Me.lblAmministratore.Location = New System.Drawing.Point(104, 4)
        Me.lblAmministratore.Size = New System.Drawing.Size(140, 16)
        Me.lblAmministratore.Text = ""
        Me.lblAmministratore.Name = "lblAmministratore"
        Me.pnlAmministratore.Controls.Add(Me.lblAmministratore)
        Me.cmdAnnullaAmministratore.Location = New System.Drawing.Point(250, 2)
        Me.cmdAnnullaAmministratore.Size = New System.Drawing.Size(24, 22)
        Me.cmdAnnullaAmministratore.Text = "X"
        Me.cmdAnnullaAmministratore.Name = "cmdAnnullaAmministratore"
        Me.pnlAmministratore.Controls.Add(Me.cmdAnnullaAmministratore)
        Me.chkSpese.Location = New System.Drawing.Point(4, 66)
        Me.chkSpese.Size = New System.Drawing.Size(140, 20)
        Me.chkSpese.Text = "Spese con fattura"
        Me.chkSpese.Name = "chkSpese"
        Me.chkSpese.Checked = True
        Me.pnlFiltri.Controls.Add(Me.chkSpese)
        Me.chkAltreRegistrazioni.Location = New System.Drawing.Point(150, 66)
        Me.chkAltreRegistrazioni.Size = New System.Drawing.Size(140, 20)
        Me.chkAltreRegistrazioni.Text = "Altre registrazioni"
        Me.chkAltreRegistrazioni.Name = "chkAltreRegistrazioni"
        Me.pnlFiltri.Controls.Add(Me.chkAltreRegistrazioni)
        Me.chkIgnoraResiduo.Location = New System.Drawing.Point(296, 66)
        Me.chkIgnoraResiduo.Size = New System.Drawing.Size(170, 20)
        Me.chkIgnoraResiduo.Text = "Mostra residui ignorati"
        Me.chkIgnoraResiduo.Name = "chkIgnoraResiduo"
        Me.pnlFiltri.Controls.Add(Me.chkIgnoraResiduo)
        Me.chkCertificazioneStraordinaria.Location = New System.Drawing.Point(470, 66)
        Me.chkCertificazioneStraordinaria.Size = New System.Drawing.Size(160, 20)
        Me.chkCertificazioneStraordinaria.Text = "Solo lavori certificati"
        Me.chkCertificazioneStraordinaria.Name = "chkCertificazioneStraordinaria"
        Me.pnlFiltri.Controls.Add(Me.chkCertificazioneStraordinaria)
        Me.chkEscludiCertificazioneStraordinaria.Location = New System.Drawing.Point(634, 66)
        Me.chkEscludiCertificazioneStraordinaria.Size = New System.Drawing.Size(170, 20)
        Me.chkEscludiCertificazioneStraordinaria.Text = "Escludi lavori certificati"
        Me.chkEscludiCertificazioneStraordinaria.Name = "chkEscludiCertificazioneStraordinaria"
        Me.pnlFiltri.Controls.Add(Me.chkEscludiCertificazioneStraordinaria)
        Me.chkEvidenziaCLPC.Location = New System.Drawing.Point(4, 90)
        Me.chkEvidenziaCLPC.Size = New System.Drawing.Size(180, 20)
        Me.chkEvidenziaCLPC.Text = "Evidenzia lavori certificati"
        Me.chkEvidenziaCLPC.Name = "chkEvidenziaCLPC"
        Me.pnlFiltri.Controls.Add(Me.chkEvidenziaCLPC)
        Me.chkMostraIBAN.Location = New System.Drawing.Point(190, 90)
        Me.chkMostraIBAN.Size = New System.Drawing.Size(110, 20)
        Me.chkMostraIBAN.Text = "Mostra IBAN"
        Me.chkMostraIBAN.Name = "chkMostraIBAN"
        Me.pnlFiltri.Controls.Add(Me.chkMostraIBAN)
        Me.chkMostraEccezioni.Location = New System.Drawing.Point(306, 90)
        Me.chkMostraEccezioni.Size = New System.Drawing.Size(130, 20)
        Me.chkMostraEccezioni.Text = "Mostra eccezioni"
        Me.chkMostraEccezioni.Name = "chkMostraEccezioni"
        Me.chkMostraEccezioni.Checked = True
        Me.pnlFiltri.Controls.Add(Me.chkMostraEccezioni)
        Me.chkDurc.Location = New System.Drawing.Point(440, 90)
        Me.chkDurc.Size = New System.Drawing.Size(110, 20)
        Me.chkDurc.Text = "Verifica DURC"
        Me.chkDurc.Name = "chkDurc"
        Me.pnlFiltri.Controls.Add(Me.chkDurc)
        Me.cmdDurc.Location = New System.Drawing.Point(554, 88)
        Me.cmdDurc.Size = New System.Drawing.Size(70, 22)
        Me.cmdDurc.Text = "DURC"
        Me.cmdDurc.Name = "cmdDurc"
        Me.pnlFiltri.Controls.Add(Me.cmdDurc)
        Me.cmdSincronizzaDURC.Location = New System.Drawing.Point(628, 88)
        Me.cmdSincronizzaDURC.Size = New System.Drawing.Size(130, 22)
        Me.cmdSincronizzaDURC.Text = "Sincronizza DURC"
        Me.cmdSincronizzaDURC.Name = "cmdSincronizzaDURC"
        Me.pnlFiltri.Controls.Add(Me.cmdSincronizzaDURC)
        Me.grpRaggruppa.Location = New System.Drawing.Point(4, 112)
        Me.grpRaggruppa.Size = New System.Drawing.Size(700, 36)
        Me.grpRaggruppa.Text = "Raggruppa"
        Me.grpRaggruppa.Name = "grpRaggruppa"
        Me.pnlFiltri.Controls.Add(Me.grpRaggruppa)
        Me.optNessunGruppo.Location = New System.Drawing.Point(8, 14)
        Me.optNessunGruppo.Size = New System.Drawing.Size(130, 20)
        Me.optNessunGruppo.Text = "Nessun gruppo"
        Me.optNessunGruppo.Name = "optNessunGruppo"
        Me.grpRaggruppa.Controls.Add(Me.optNessunGruppo)
        Me.optRaggruppaPerCondominio.Location = New System.Drawing.Point(143, 14)
        Me.optRaggruppaPerCondominio.Size = New System.Drawing.Size(130, 20)
        Me.optRaggruppaPerCondominio.Text = "Per condominio"
        Me.optRaggruppaPerCondominio.Name = "optRaggruppaPerCondominio"
        Me.optRaggruppaPerCondominio.Checked = True
        Me.grpRaggruppa.Controls.Add(Me.optRaggruppaPerCondominio)
        Me.optRaggruppaPerFornitore.Location = New System.Drawing.Point(278, 14)
        Me.optRaggruppaPerFornitore.Size = New System.Drawing.Size(130, 20)
        Me.optRaggruppaPerFornitore.Text = "Per fornitore"
        Me.optRaggruppaPerFornitore.Name = "optRaggruppaPerFornitore"
        Me.grpRaggruppa.Controls.Add(Me.optRaggruppaPerFornitore)
        Me.optRaggruppaPerEsercizio.Location = New System.Drawing.Point(413, 14)
        Me.optRaggruppaPerEsercizio.Size = New System.Drawing.Size(130, 20)
        Me.optRaggruppaPerEsercizio.Text = "Per esercizio"
        Me.optRaggruppaPerEsercizio.Name = "optRaggruppaPerEsercizio"
        Me.grpRaggruppa.Controls.Add(Me.optRaggruppaPerEsercizio)
        Me.optRaggruppaPerTipo.Location = New System.Drawing.Point(548, 14)
        Me.optRaggruppaPerTipo.Size = New System.Drawing.Size(130, 20)
        Me.optRaggruppaPerTipo.Text = "Per tipo"
        Me.optRaggruppaPerTipo.Name = "optRaggruppaPerTipo"
        Me.grpRaggruppa.Controls.Add(Me.optRaggruppaPerTipo)
        Me.pnlElenco.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlElenco.Name = "pnlElenco"
        Me.pnlElenco.Titolo = ""
        Me.lvwElenco.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwElenco.View = System.Windows.Forms.View.Details
        Me.lvwElenco.FullRowSelect = True
        Me.lvwElenco.GridLines = True
        Me.lvwElenco.HideSelection = False
        Me.lvwElenco.MultiSelect = False
        Me.lvwElenco.SmallImageList = Me.iml16
        Me.lvwElenco.ContextMenuStrip = Me.ctxElenco
        Me.lvwElenco.Tag = "Residui"
        Me.lvwElenco.Name = "lvwElenco"
        Me.lvwElenco.ListaModelliGruppi.Add(New MSControls.MSGroupModel("Calc_Condominio"))
        Me.colNominativo.Text = "Nominativo"
        Me.colNominativo.Tag = "Calc_Nominativo"
        Me.colNominativo.Width = 180
        Me.colEsercizio.Text = "ESE."
        Me.colEsercizio.Tag = "Calc_EsercizioBreve"
        Me.colEsercizio.Width = 60
        Me.colDescrizione.Text = "Descrizione"
        Me.colDescrizione.Tag = "Registrazione_Descrizione"
        Me.colDescrizione.Width = 220
        Me.colFattura.Text = "Documento"
        Me.colFattura.Tag = "Calc_TipoNumeroFattura"
        Me.colFattura.Width = 120
        Me.colDataFattura.Text = "Data"
        Me.colDataFattura.Tag = "Calc_DataFattura"
        Me.colDataFattura.Width = 80
        Me.colDovuto.Text = "Dovuto"
        Me.colDovuto.Tag = "Calc_Dovuto"
        Me.colDovuto.Width = 90
        Me.colDovuto.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colPagato.Text = "Pagato"
        Me.colPagato.Tag = "Calc_Pagato"
        Me.colPagato.Width = 90
        Me.colPagato.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colSaldo.Text = "Saldo"
        Me.colSaldo.Tag = "Calc_Saldo"
        Me.colSaldo.Width = 90
        Me.colSaldo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colDaConfermare.Text = "Da confermare"
        Me.colDaConfermare.Tag = "Calc_DaConfermare"
        Me.colDaConfermare.Width = 90
        Me.colDaConfermare.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colCC.Text = "C/C"
        Me.colCC.Tag = "Calc_NumeroContoCorrenteFattura"
        Me.colCC.Width = 140
        Me.lvwElenco.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colNominativo, Me.colEsercizio, Me.colDescrizione, Me.colFattura, Me.colDataFattura, Me.colDovuto, Me.colPagato, Me.colSaldo, Me.colDaConfermare, Me.colCC})
        Me.pnlElenco.Controls.Add(Me.lvwElenco)
        Me.iml16.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.iml16.ImageSize = New System.Drawing.Size(16, 16)
        Me.pnlComandi.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlComandi.Size = New System.Drawing.Size(1000, 34)
        Me.pnlComandi.Name = "pnlComandi"
        Me.chkSelezioneMultipla.Location = New System.Drawing.Point(4, 8)
        Me.chkSelezioneMultipla.Size = New System.Drawing.Size(140, 20)
        Me.chkSelezioneMultipla.Text = "Selezione multipla"
        Me.chkSelezioneMultipla.Name = "chkSelezioneMultipla"
        Me.pnlComandi.Controls.Add(Me.chkSelezioneMultipla)
        Me.cmdTutti.Location = New System.Drawing.Point(150, 6)
        Me.cmdTutti.Size = New System.Drawing.Size(60, 22)
        Me.cmdTutti.Text = "Tutti"
        Me.cmdTutti.Name = "cmdTutti"
        Me.pnlComandi.Controls.Add(Me.cmdTutti)
        Me.cmdNessuno.Location = New System.Drawing.Point(214, 6)
        Me.cmdNessuno.Size = New System.Drawing.Size(70, 22)
        Me.cmdNessuno.Text = "Nessuno"
        Me.cmdNessuno.Name = "cmdNessuno"
        Me.pnlComandi.Controls.Add(Me.cmdNessuno)
        Me.cmdStampaElenco.Location = New System.Drawing.Point(300, 6)
        Me.cmdStampaElenco.Size = New System.Drawing.Size(110, 22)
        Me.cmdStampaElenco.Text = "Stampa elenco"
        Me.cmdStampaElenco.Name = "cmdStampaElenco"
        Me.pnlComandi.Controls.Add(Me.cmdStampaElenco)
        Me.cmdModificaIgnoraResiduo.Location = New System.Drawing.Point(414, 6)
        Me.cmdModificaIgnoraResiduo.Size = New System.Drawing.Size(120, 22)
        Me.cmdModificaIgnoraResiduo.Text = "Ignora residuo..."
        Me.cmdModificaIgnoraResiduo.Name = "cmdModificaIgnoraResiduo"
        Me.pnlComandi.Controls.Add(Me.cmdModificaIgnoraResiduo)
        Me.cmdEliminaPagamentiNonConfermati.Location = New System.Drawing.Point(538, 6)
        Me.cmdEliminaPagamentiNonConfermati.Size = New System.Drawing.Size(210, 22)
        Me.cmdEliminaPagamentiNonConfermati.Text = "Elimina pagamenti non confermati"
        Me.cmdEliminaPagamentiNonConfermati.Name = "cmdEliminaPagamentiNonConfermati"
        Me.pnlComandi.Controls.Add(Me.cmdEliminaPagamentiNonConfermati)
        Me.cmdOrdiniDiPagamento.Location = New System.Drawing.Point(752, 6)
        Me.cmdOrdiniDiPagamento.Size = New System.Drawing.Size(150, 22)
        Me.cmdOrdiniDiPagamento.Text = "Ordini di pagamento"
        Me.cmdOrdiniDiPagamento.Name = "cmdOrdiniDiPagamento"
        Me.pnlComandi.Controls.Add(Me.cmdOrdiniDiPagamento)
        Me.mnuSchedaFornitore.Text = "Scheda fornitore"
        Me.mnuSchedaFornitore.Name = "mnuSchedaFornitore"
        Me.mnuVisualizzaDURC.Text = "Visualizza DURC"
        Me.mnuVisualizzaDURC.Name = "mnuVisualizzaDURC"
        Me.mnuLegendaDURC.Text = "Legenda DURC"
        Me.mnuLegendaDURC.Name = "mnuLegendaDURC"
        Me.mnuCopiaBIANFornitore.Text = "Copia IBAN fornitore"
        Me.mnuCopiaBIANFornitore.Name = "mnuCopiaBIANFornitore"
        Me.mnuDettagliScadenze.Text = "Dettagli scadenze"
        Me.mnuDettagliScadenze.Name = "mnuDettagliScadenze"
        Me.mnuRegistroContabilità.Text = "Registro di contabilità"
        Me.mnuRegistroContabilità.Name = "mnuRegistroContabilità"
        Me.mnuSaldoContoCorrenteCondominiale.Text = "Saldo del conto corrente"
        Me.mnuSaldoContoCorrenteCondominiale.Name = "mnuSaldoContoCorrenteCondominiale"
        Me.mnuEccezioni.Text = "Eccezioni"
        Me.mnuEccezioni.Name = "mnuEccezioni"
        Me.mnuAllegati.Text = "Allegati"
        Me.mnuAllegati.Name = "mnuAllegati"
        Me.ctxElenco.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSchedaFornitore, Me.mnuVisualizzaDURC, Me.mnuLegendaDURC, Me.mnuCopiaBIANFornitore, Me.mnuDettagliScadenze, Me.mnuRegistroContabilità, Me.mnuSaldoContoCorrenteCondominiale, Me.mnuEccezioni, Me.mnuAllegati})
        Me.ClientSize = New System.Drawing.Size(1000, 650)
        Me.Controls.Add(Me.pnlElenco)
        Me.Controls.Add(Me.pnlComandi)
        Me.Controls.Add(Me.pnlFiltri)
        Me.Controls.Add(Me.MsTopPanel)
        Me.KeyPreview = True
        Me.Name = "frmResidui"
        Me.Text = "RESIDUI"
        AddHandler Me.Load, AddressOf frmResidui_Load
        AddHandler Me.Shown, AddressOf frmResidui_Shown
        AddHandler Me.Disposed, AddressOf frmResidui_Disposed
        AddHandler Me.KeyUp, AddressOf frmResidui_KeyUp
        AddHandler Me.txtCondominio.TextChanged, AddressOf txtCondominio_TextChanged
        AddHandler Me.chkTuttiCondomini.CheckedChanged, AddressOf chkTuttiCondomini_CheckedChanged
        AddHandler Me.cmbEsercizi.SelectedIndexChanged, AddressOf cmbEsercizi_SelectedIndexChanged
        AddHandler Me.cmdAnnullaEsercizi.Click, AddressOf cmdAnnullaEsercizi_Click
        AddHandler Me.dtpDal.ValueChanged, AddressOf dtpDal_ValueChanged
        AddHandler Me.cmdAnnullaDal.Click, AddressOf cmdAnnullaDal_Click
        AddHandler Me.dtpAl.ValueChanged, AddressOf dtpAl_ValueChanged
        AddHandler Me.cmdAnnullaAl.Click, AddressOf cmdAnnullaAl_Click
        AddHandler Me.cmdNominativo.Click, AddressOf cmdNominativo_Click
        AddHandler Me.cmdAnnullaNominativo.Click, AddressOf cmdAnnullaNominativo_Click
        AddHandler Me.lnkNominativo.TextChanged, AddressOf lnkNominativo_TextChanged
        AddHandler Me.lnkNominativo.LinkClicked, AddressOf lnkNominativo_LinkClicked
        AddHandler Me.cmdAmministratore.Click, AddressOf cmdAmministratore_Click
        AddHandler Me.lblAmministratore.TextChanged, AddressOf lblAmministratore_TextChanged
        AddHandler Me.cmdAnnullaAmministratore.Click, AddressOf cmdAnnullaAmministratore_Click
        AddHandler Me.chkSpese.Click, AddressOf chkSpese_Click
        AddHandler Me.chkAltreRegistrazioni.CheckedChanged, AddressOf chkAltreRegistrazioni_CheckedChanged
        AddHandler Me.chkIgnoraResiduo.Click, AddressOf chkIgnoraResiduo_Click
        AddHandler Me.chkCertificazioneStraordinaria.Click, AddressOf chkCertificazioneStraordinaria_Click
        AddHandler Me.chkEscludiCertificazioneStraordinaria.Click, AddressOf chkEscludiCertificazioneStraordinaria_Click
        AddHandler Me.chkEvidenziaCLPC.Click, AddressOf chkEvidenziaCLPC_Click
        AddHandler Me.chkMostraIBAN.Click, AddressOf chkMostraIBAN_Click
        AddHandler Me.chkMostraEccezioni.CheckedChanged, AddressOf chkNascondiEccezioni_CheckedChanged
        AddHandler Me.chkMostraEccezioni.Click, AddressOf chkNascondiEccezioni_Click
        AddHandler Me.chkDurc.CheckedChanged, AddressOf chkDurc_CheckedChanged
        AddHandler Me.chkDurc.Click, AddressOf chkDurc_Click
        AddHandler Me.cmdDurc.Click, AddressOf cmdDurc_Click
        AddHandler Me.cmdSincronizzaDURC.Click, AddressOf cmdSincronizzaDURC_Click
        AddHandler Me.optNessunGruppo.Click, AddressOf optNessunGruppo_Click
        AddHandler Me.optRaggruppaPerCondominio.Click, AddressOf optRaggruppaPerCondominio_Click
        AddHandler Me.optRaggruppaPerFornitore.Click, AddressOf optRaggruppaPerFornitore_Click
        AddHandler Me.optRaggruppaPerEsercizio.Click, AddressOf optRaggruppaPerEsercizio_Click
        AddHandler Me.optRaggruppaPerTipo.Click, AddressOf optRaggruppaPerTipo_Click
        AddHandler Me.lvwElenco.DoubleClick, AddressOf lvwElenco_DoubleClick
        AddHandler Me.lvwElenco.ItemChecked, AddressOf lvwElenco_ItemChecked
        AddHandler Me.lvwElenco.KeyUp, AddressOf lvwElenco_KeyUp
        AddHandler Me.lvwElenco.SelectedIndexChanged, AddressOf lvwElenco_SelectedIndexChanged
        AddHandler Me.chkSelezioneMultipla.CheckedChanged, AddressOf chkSelezioneMultipla_CheckedChanged
        AddHandler Me.cmdTutti.Click, AddressOf cmdTutti_Click
        AddHandler Me.cmdNessuno.Click, AddressOf cmdNessuno_Click
        AddHandler Me.cmdStampaElenco.Click, AddressOf cmdStampa_Click
        AddHandler Me.cmdModificaIgnoraResiduo.Click, AddressOf cmdModificaIgnoraResiduo_Click
        AddHandler Me.cmdEliminaPagamentiNonConfermati.Click, AddressOf cmdEliminaPagamentiNonConfermati_Click
        AddHandler Me.cmdOrdiniDiPagamento.Click, AddressOf cmdOrdiniDiPagamento_Click
        AddHandler Me.mnuSchedaFornitore.Click, AddressOf mnuSchedaFornitore_Click
        AddHandler Me.mnuVisualizzaDURC.Click, AddressOf mnuVisualizzaDURC_Click
        AddHandler Me.mnuLegendaDURC.Click, AddressOf mnuLegendaDURC_Click
        AddHandler Me.mnuCopiaBIANFornitore.Click, AddressOf mnucopiaBIANFornitore_Click
        AddHandler Me.mnuDettagliScadenze.Click, AddressOf mnuDettagliScadenze_Click
        AddHandler Me.mnuSaldoContoCorrenteCondominiale.Click, AddressOf mnuSaldoContoCorrenteCondominiale_Click
        AddHandler Me.cmdAnnullaCondominio.Click, Sub(s, e) Me.txtCondominio.Text = ""
        Me.ResumeLayout(False)
    End Sub

End Class
