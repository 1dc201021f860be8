' Layout of frmMain, the MDI main window: the designer code that the first commit's designer files
' (frmMain.designer.vb, frmMain.MenuFiscali.Designer.vb, frmMain.MenuServizi.Designer.vb) leave out. They and the other partial
' files declare the fields; this file creates the controls, gives the menus their places and captions,
' and declares the controls that the code uses but no file declared.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every control field stays Nothing until InitializeComponent assigns it, so any statement
    ''' that touches a menu, strip or label must come after this call; placed earlier it would throw
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes MyBase.Dispose run even if disposing the container throws, so the form's
        ' window handle and child controls are still released.
        Try
            ' Of the items InitializeComponent creates, only tmrAvvisi is built with
            ' Me.components, so this branch is what stops and releases that 500 ms timer.
            ' components is Nothing if InitializeComponent never ran, and disposing is False on
            ' the finalizer path, where other managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs last, after the container, and releases what Controls holds: lblTest, tlsMain,
            ' StatusStrip and MenuStrip, the four controls added at the end of
            ' InitializeComponent.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.tlsMain = New System.Windows.Forms.ToolStrip()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.mnuProdotto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProdotto_www = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProdotto_Online = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProdotto_Facebook = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSmartSupportDylog_MenuProdotto = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem46 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVerificaAggiornamenti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparatorDopoVerificaAggiornamenti = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVerificaAggiornamentiADE = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparatorDopoVerificaADLLAde = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuInformativaPrivacy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChiediALauncherDatilicenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProdotto_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuProdotto_Esci = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArchivi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCondomini = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnagrafiche = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBanche = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnitàImmobiliari = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArchivi_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEsercizi = New System.Windows.Forms.ToolStripMenuItem()
        Me.PianoDeiContiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBeniComuni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArchivi_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTabelleMillesimali = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegoleDiRipartizioneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRipartizioniGeneriche = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArchivi_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAssemblee = New System.Windows.Forms.ToolStripMenuItem()
        Me.LetturaContatoriToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SegnalazioniESchedeLavoriToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSchedeLavori_Elenco = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSchedeLavori_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem55 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSchedeLavori_Servizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAgenda = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArchivi_Sep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDatiMancanti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContabilità = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRegistroContabilità = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOperazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.MovimentiFondiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRiepilogoFondi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRiepilogoIstitutiFondi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddebitaUtenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContabilità_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFattureFornitori = New System.Windows.Forms.ToolStripMenuItem()
        Me.FattureDiStudioToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContabilità_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRate = New System.Windows.Forms.ToolStripMenuItem()
        Me.IncassiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIncassoRateBarcode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMAV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPagamentiFuoriEsercizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnticipi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnticipiLista = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnticipiCausali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuInteressiDiMora = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContabilità_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSituazionePersonale = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSituazionePersonale_Riepilogo = New System.Windows.Forms.ToolStripMenuItem()
        Me.EstrattiContoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuElencoMorosi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRegistroSolleciti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContabilità_Sep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuResidui = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPatrimoniale = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuElencoPatrimoniali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRiepilogoPreventiviRendiconti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContabilità_Sep5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllegati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllegati_ElencoCompleto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMisterDoc = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparatorDopoMRDoc = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllegati_SeparatoreArxivar = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArxivar = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArxivar_Impostazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRitenuteDaContabilizzare = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuF24 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRitenuteDaVersare = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuListaF24 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_GestisciF24 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRitenuteVersate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCertificazioneRitenutaAcconto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_RiepilogoCrediti = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem42 = New System.Windows.Forms.ToolStripSeparator()
        Me.Modello770TelematicoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioTelematico770 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioTelematicoCU = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModello770_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVerificaCU770Telematico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCU770_VerificaAnagraficaFornitori = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRiepilogoInviiCU = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatoModelliFiscaliCreatiStampati = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem50 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCFOmocodici = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuScaricaListaCFErrati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCLPC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCertificazioneSpeseStraordinarie = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCertificazioneSpeseStraordinarie_Preventivo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCertificazioneSpeseStraordinarie_Verifica = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCLPC_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCLPC_ServizioTelematico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCLPC_ImportaFileCSV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRiepilogoInviiCLPC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCLPC_SeparatoreStatistiche = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCLPC_StatisticheFileTelematici = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCIR = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCIR_Comunicazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem16 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCIR_ServizioTelematico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConvertiCIRInJSON = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_DURC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_DURC_Servizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_DURC_Download = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVariazioneDatiCondomini = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVariazioneDatiCondomini_AttivaServizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVariazioneDatiCondomini_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem68 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVariazioneDatiCondomini_StampaModello = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_CodiceFiscale = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAA6_SeparatoreCreaFileTelematico = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAA6_CreaFileTelematico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuadroAC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStudiDiSettore = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiscali_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFiscali_Opzioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuComuniStatiPersonalizzati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuComuniStatiUfficiali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStampe = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModelliStampaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModelliDiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModelliAvvisi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStampe_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCircolariPostali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStampeRegistroAnagrafeCondominiale = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDuvri = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFatturazioneElettronica = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFatturaElettronica_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem57 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFatturaElettronica_AttivaServizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem58 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIAF_FattureElettroniche = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_FattureElettroniche_ImpostazioniGenerali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_FattureElettroniche_ImpostazioniPC = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem60 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIAF_ScaricaTutti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaADE = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaTMAX = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_FattureElettroniche_ImportaManuale = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem59 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIAF_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem69 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIAF_FattureElettroniche_CollegatiAlSito = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem62 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIAF_CAFGECO_F24 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_ImpostazioniGenerali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_ImpostazioniPC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_TMAX_Lab_ImpostazioniGenerali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Energrid = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Energrid_ImpostazioniGenerali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Energrid_Scarica = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Energrid_ImportaFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFatturazioneElettronica_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCreazioneAutomaticaSpese = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConvertiP7M_Xml = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCreaPDFdaXml = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConvertiBaioXml = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFatturazioneElettronica_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVisualizzaSDI = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopiaCodiceSDI = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFlussi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFlussiUtenze = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaENEL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaEON = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaUnogas = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaERRECI = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaDolomitiEnergia = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaDuferco = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaEnergrid = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaSIMECOM = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaGEONORDEST = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportaUtenzeAMCasaleseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaItaliaPower = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaGorlaEnergia = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaHERA = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem53 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFlussoFattureGenerico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImpostazioniFlussiUtenze = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFlussiTelematici = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModelliF24Telematici = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBonificiTelematici = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBollettiniPostaliPremarcati = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem65 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFreccia = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRendicontazioneRH = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPagoPA = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem19 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuScaricaDaBancoPosta = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPostalizzazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultidialogo_NuovoFlusso = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultidialogo_ListaFlussi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultidialogo_ImportazioniProgramma = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMultidialogo_FlussiWeb = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultidialogo_FlussiWeb_Flussi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Multidialogo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Multidialogo_Scarica = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIAF_Multidialogo_Impostazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem12 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContabilizzaDP = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPostalizzazione_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMultidialogo_Licenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultidialogo_AccediAlsito = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStrumentiProfessionali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServiziFisconline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_Servizi_Info = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem70 = New System.Windows.Forms.ToolStripSeparator()
        Me.ServizioIncarichiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_Incarichi_Servizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_Incarichi_Associa = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_Incarichi_Verifica = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem67 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_CAFI_Servizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem71 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuADE_CAFI_VisualizzaCassetto = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem72 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_EFATT_Servizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuADE_EFATT_Scarica = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem73 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuADE_EFATT_VerificaStatoCondomini = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem85 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuADE_EFATT_AssegnaIndirizzoTelematico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuADE_EFATT_VisualizzaIndirizzoTelematico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCassettoFiscale = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCassettoFiscale_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem56 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCassettoFiscale_AttivaServizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCassettoFiscale_Scarica = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaCassettoFiscaleDaAdE = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaCassettoFiscaleDaAdE_Singolo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaCassettoFiscaleDaAdE_Multiplo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVerificaDatiCatastali = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVerificaDatiCatastali_Servizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem79 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVerificaDatiCatastali_Esegui = New System.Windows.Forms.ToolStripMenuItem()
        Me.PassaggioDiConsegneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPassaggioConsegne_Esporta = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPassaggioConsegne_Importa = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem61 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPassaggioConsegne_ModuloCessione = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem64 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPassaggioConsegne_ModuloAcquisizione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPannelloServiziOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLicenzaPannelloOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPannelloOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem32 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuInviaXMLCondomini = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem83 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStatoServiziTalleRio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResettaStatoServiziTalleRio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizi_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGecoonline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_InviaRicevi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Ricevi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGecoonline_AccountOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_EntraComeAmministratore = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Notizie = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Documenti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGecoonline_ImportaNotizieDaVecchioSito = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_ImportaDocumentiDaVecchioSito = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGecoonline_OpzioniProgramma = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGecoonline_Licenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioCompleanni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioCompleanni_Attiva = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioCompleanni_Informazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem76 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuServizioCompleanni_Configurazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem86 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuServizioVMeet = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem20 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuServizioTBoard = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioCondominio360 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioCondominio360NQT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServizioPrivacyPlus = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigurazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpzioniProgramma = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUtenti = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGruppi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUtenteCorrente = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAgenda_ImpostazioniUtente = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAgendaImpostazioniScadenze = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSmartcard = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEccezioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigurazione_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBackupDati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBackupDati_FileTesto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRipristinoDati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRipristinoDati_FileTesto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBackup_Impostazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuServizioBackupOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigurazione_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDatabase_Parametri = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDatabase_AbilitaConnessioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDatabase_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDB_EsportaXML = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDB_ImportaXML = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCSV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCSV_InformazioniImportazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCSV_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCSV_ImportaCondomini = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCSV_ImportaFatture = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCVS_ImportaAnagraficheGeneriche = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaDati = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaPIGC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaMunifex = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaSfera = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem33 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdImportaCityUp = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdImportaCityCloud = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem22 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuImportaBuffetti_ElaboraSQL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaBuffetti_DaCSV = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem74 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuImportaBuffetti_EsportaSQL = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportaGestionaleCondominioCloud = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem75 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuImportaCSV_CondominioSicuro = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConfigurazione_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCodiceLicenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnagraficaLicenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem66 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuServiziAggiuntivi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeblattizzazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeformicazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDerattizzazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisinfestazioneZanzare = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuServiziAggiuntivi_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuServiziAggiuntivi_Listino = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowsMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChiudiTutteFinestre = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFinestre_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGuida = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAssistenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSchermataAssistenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTicket = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSmartSupportDylog_MenuAssistenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAssistenzaSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem81 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuYouTube = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSitoBignamino = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBignaminoSpotify = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuManualiDiConfigurazione = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDebug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatoDebug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatoLogCache = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuScriviLogCache = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem77 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPulisciLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCaricaOggetto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLogDB = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDebug_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFix_PannelloControllo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFixStruttura_TutteLeClassi = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFixStruttura_SingolaClasse = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFixPatch = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbrCondomini = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton8 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton9 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton6 = New System.Windows.Forms.ToolStripButton()
        Me.tlsMain_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tbrRegistrazioniContabiliRendiconto = New System.Windows.Forms.ToolStripButton()
        Me.tbrRegistrazioniContabiliIncassi = New System.Windows.Forms.ToolStripButton()
        Me.cmdRegistroContabilità = New System.Windows.Forms.ToolStripButton()
        Me.cmdConsuntivo = New System.Windows.Forms.ToolStripButton()
        Me.cmdGruppiRate = New System.Windows.Forms.ToolStripButton()
        Me.cmdSituazionePersonale = New System.Windows.Forms.ToolStripButton()
        Me.cmdSituazioneMorosi = New System.Windows.Forms.ToolStripButton()
        Me.cmdResidui = New System.Windows.Forms.ToolStripButton()
        Me.cmdPatrimoniale = New System.Windows.Forms.ToolStripButton()
        Me.cmdFattureStudio = New System.Windows.Forms.ToolStripButton()
        Me.tlsMain_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tbrSchedeLavori = New System.Windows.Forms.ToolStripButton()
        Me.cmdAgenda = New System.Windows.Forms.ToolStripButton()
        Me.cmdGecoonline_Ricevi = New System.Windows.Forms.ToolStripButton()
        Me.cmdGeCoonline_InviaRicevi = New System.Windows.Forms.ToolStripButton()
        Me.cmdIAF = New System.Windows.Forms.ToolStripButton()
        Me.cmdIAF_ADE = New System.Windows.Forms.ToolStripButton()
        Me.cmdIAF_DALRINIX = New System.Windows.Forms.ToolStripButton()
        Me.cmdScaricaEnergrid = New System.Windows.Forms.ToolStripButton()
        Me.cmdModelliAvvisi = New System.Windows.Forms.ToolStripButton()
        Me.tlsMain_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblCondominio = New System.Windows.Forms.ToolStripLabel()
        Me.txtCodiceCondominio = New System.Windows.Forms.ToolStripTextBox()
        Me.cmdCondominioDefault = New System.Windows.Forms.ToolStripButton()
        Me.cmdResetCondominioDefault = New System.Windows.Forms.ToolStripButton()
        Me.cmbEsercizi = New System.Windows.Forms.ToolStripComboBox()
        Me.cmdAnnullaEsercizio = New System.Windows.Forms.ToolStripButton()
        Me.cmbRappresentanteFiscale = New System.Windows.Forms.ToolStripComboBox()
        Me.cmdAnnullaRappresentanteFiscale = New System.Windows.Forms.ToolStripButton()
        Me.tlsMain_Sep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdTicket = New System.Windows.Forms.ToolStripButton()
        Me.cmdHelp = New System.Windows.Forms.ToolStripButton()
        Me.cmdCatalogo = New System.Windows.Forms.ToolStripButton()
        Me.cmdCatalogoTesti = New System.Windows.Forms.ToolStripButton()
        Me.cmdTest = New System.Windows.Forms.ToolStripButton()
        Me.cmdTest2 = New System.Windows.Forms.ToolStripButton()
        Me.cmdImporta = New System.Windows.Forms.ToolStripButton()
        Me.cmdSinteg = New System.Windows.Forms.ToolStripButton()
        Me.cmdVotazioni = New System.Windows.Forms.ToolStripButton()
        Me.lblVersione = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatoLicenza = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblCondominioDefaultInferiore = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblGestoreServizi = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblBackupOnline = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblAvvisi = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblPromemoriaAgenda = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblInformazioni = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrAvvisi = New System.Windows.Forms.Timer(Me.components)
        Me.dlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblTest = New System.Windows.Forms.Label()
        Me.MenuStrip.SuspendLayout()
        Me.tlsMain.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProdotto, Me.mnuArchivi, Me.mnuContabilità, Me.mnuFiscali, Me.mnuStampe, Me.mnuFatturazioneElettronica, Me.mnuFlussi, Me.mnuPostalizzazione, Me.mnuStrumentiProfessionali, Me.mnuServizi, Me.mnuConfigurazione, Me.WindowsMenu, Me.mnuGuida})
        Me.MenuStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.MenuStrip.MdiWindowListItem = Me.WindowsMenu
        Me.MenuStrip.Name = "MenuStrip"
        '
        'tlsMain
        '
        Me.tlsMain.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbrCondomini, Me.ToolStripButton4, Me.ToolStripButton8, Me.ToolStripButton1, Me.ToolStripButton9, Me.ToolStripButton6, Me.tlsMain_Sep1, Me.tbrRegistrazioniContabiliRendiconto, Me.tbrRegistrazioniContabiliIncassi, Me.cmdRegistroContabilità, Me.cmdConsuntivo, Me.cmdGruppiRate, Me.cmdSituazionePersonale, Me.cmdSituazioneMorosi, Me.cmdResidui, Me.cmdPatrimoniale, Me.cmdFattureStudio, Me.tlsMain_Sep2, Me.tbrSchedeLavori, Me.cmdAgenda, Me.cmdGecoonline_Ricevi, Me.cmdGeCoonline_InviaRicevi, Me.cmdIAF, Me.cmdIAF_ADE, Me.cmdIAF_DALRINIX, Me.cmdScaricaEnergrid, Me.cmdModelliAvvisi, Me.tlsMain_Sep3, Me.lblCondominio, Me.txtCodiceCondominio, Me.cmdCondominioDefault, Me.cmdResetCondominioDefault, Me.cmbEsercizi, Me.cmdAnnullaEsercizio, Me.cmbRappresentanteFiscale, Me.cmdAnnullaRappresentanteFiscale, Me.tlsMain_Sep4, Me.cmdTicket, Me.cmdHelp, Me.cmdCatalogo, Me.cmdCatalogoTesti, Me.cmdTest, Me.cmdTest2, Me.cmdImporta, Me.cmdSinteg, Me.cmdVotazioni})
        Me.tlsMain.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tlsMain.Name = "tlsMain"
        '
        'StatusStrip
        '
        Me.StatusStrip.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblVersione, Me.lblStatoLicenza, Me.lblCondominioDefaultInferiore, Me.lblGestoreServizi, Me.lblBackupOnline, Me.lblAvvisi, Me.lblPromemoriaAgenda, Me.lblInformazioni})
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.ShowItemToolTips = True
        '
        'mnuProdotto
        '
        Me.mnuProdotto.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProdotto_www, Me.mnuProdotto_Online, Me.mnuProdotto_Facebook, Me.mnuSmartSupportDylog_MenuProdotto, Me.ToolStripMenuItem46, Me.mnuVerificaAggiornamenti, Me.mnuSeparatorDopoVerificaAggiornamenti, Me.mnuVerificaAggiornamentiADE, Me.mnuSeparatorDopoVerificaADLLAde, Me.mnuInformativaPrivacy, Me.mnuChiediALauncherDatilicenza, Me.mnuProdotto_Sep1, Me.mnuProdotto_Esci})
        Me.mnuProdotto.Name = "mnuProdotto"
        Me.mnuProdotto.Text = "Prodotto"
        '
        'mnuProdotto_www
        '
        Me.mnuProdotto_www.Name = "mnuProdotto_www"
        Me.mnuProdotto_www.Text = "&Visita il sito del programma"
        '
        'mnuProdotto_Online
        '
        Me.mnuProdotto_Online.Name = "mnuProdotto_Online"
        Me.mnuProdotto_Online.Text = "Gestione online"
        '
        'mnuProdotto_Facebook
        '
        Me.mnuProdotto_Facebook.Name = "mnuProdotto_Facebook"
        Me.mnuProdotto_Facebook.Text = "Pagina Facebook"
        '
        'mnuSmartSupportDylog_MenuProdotto
        '
        Me.mnuSmartSupportDylog_MenuProdotto.Name = "mnuSmartSupportDylog_MenuProdotto"
        Me.mnuSmartSupportDylog_MenuProdotto.Text = "Smart support"
        Me.mnuSmartSupportDylog_MenuProdotto.Visible = False
        '
        'ToolStripMenuItem46
        '
        Me.ToolStripMenuItem46.Name = "ToolStripMenuItem46"
        '
        'mnuVerificaAggiornamenti
        '
        Me.mnuVerificaAggiornamenti.Name = "mnuVerificaAggiornamenti"
        Me.mnuVerificaAggiornamenti.Text = "Verifica aggiornamenti"
        '
        'mnuSeparatorDopoVerificaAggiornamenti
        '
        Me.mnuSeparatorDopoVerificaAggiornamenti.Name = "mnuSeparatorDopoVerificaAggiornamenti"
        '
        'mnuVerificaAggiornamentiADE
        '
        Me.mnuVerificaAggiornamentiADE.Name = "mnuVerificaAggiornamentiADE"
        Me.mnuVerificaAggiornamentiADE.Text = "Verifica aggiornamenti componenti ADE"
        '
        'mnuSeparatorDopoVerificaADLLAde
        '
        Me.mnuSeparatorDopoVerificaADLLAde.Name = "mnuSeparatorDopoVerificaADLLAde"
        '
        'mnuInformativaPrivacy
        '
        Me.mnuInformativaPrivacy.Name = "mnuInformativaPrivacy"
        Me.mnuInformativaPrivacy.Text = "Informativa privacy"
        '
        'mnuChiediALauncherDatilicenza
        '
        Me.mnuChiediALauncherDatilicenza.Name = "mnuChiediALauncherDatilicenza"
        Me.mnuChiediALauncherDatilicenza.Text = "Chiedi al launcher i dati della licenza"
        Me.mnuChiediALauncherDatilicenza.Visible = False
        '
        'mnuProdotto_Sep1
        '
        Me.mnuProdotto_Sep1.Name = "mnuProdotto_Sep1"
        '
        'mnuProdotto_Esci
        '
        Me.mnuProdotto_Esci.Name = "mnuProdotto_Esci"
        Me.mnuProdotto_Esci.Text = "&Esci"
        '
        'mnuArchivi
        '
        Me.mnuArchivi.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCondomini, Me.mnuAnagrafiche, Me.mnuBanche, Me.mnuUnitàImmobiliari, Me.mnuArchivi_Sep1, Me.mnuEsercizi, Me.PianoDeiContiToolStripMenuItem, Me.mnuBeniComuni, Me.mnuArchivi_Sep2, Me.mnuTabelleMillesimali, Me.RegoleDiRipartizioneToolStripMenuItem, Me.mnuRipartizioniGeneriche, Me.mnuArchivi_Sep3, Me.mnuAssemblee, Me.LetturaContatoriToolStripMenuItem, Me.SegnalazioniESchedeLavoriToolStripMenuItem, Me.mnuAgenda, Me.mnuArchivi_Sep4, Me.mnuDatiMancanti})
        Me.mnuArchivi.Name = "mnuArchivi"
        Me.mnuArchivi.Text = "&Archivi"
        '
        'mnuCondomini
        '
        Me.mnuCondomini.Name = "mnuCondomini"
        Me.mnuCondomini.Text = "Condomini"
        '
        'mnuAnagrafiche
        '
        Me.mnuAnagrafiche.Name = "mnuAnagrafiche"
        Me.mnuAnagrafiche.Text = "Anagrafiche"
        '
        'mnuBanche
        '
        Me.mnuBanche.Name = "mnuBanche"
        Me.mnuBanche.Text = "Banche"
        '
        'mnuUnitàImmobiliari
        '
        Me.mnuUnitàImmobiliari.Name = "mnuUnitàImmobiliari"
        Me.mnuUnitàImmobiliari.Text = "Unità immobiliari"
        '
        'mnuArchivi_Sep1
        '
        Me.mnuArchivi_Sep1.Name = "mnuArchivi_Sep1"
        '
        'mnuEsercizi
        '
        Me.mnuEsercizi.Name = "mnuEsercizi"
        Me.mnuEsercizi.Text = "Esercizi"
        '
        'PianoDeiContiToolStripMenuItem
        '
        Me.PianoDeiContiToolStripMenuItem.Name = "PianoDeiContiToolStripMenuItem"
        Me.PianoDeiContiToolStripMenuItem.Text = "Piano dei conti"
        '
        'mnuBeniComuni
        '
        Me.mnuBeniComuni.Name = "mnuBeniComuni"
        Me.mnuBeniComuni.Text = "Beni comuni"
        '
        'mnuArchivi_Sep2
        '
        Me.mnuArchivi_Sep2.Name = "mnuArchivi_Sep2"
        '
        'mnuTabelleMillesimali
        '
        Me.mnuTabelleMillesimali.Name = "mnuTabelleMillesimali"
        Me.mnuTabelleMillesimali.Text = "Tabelle millesimali"
        '
        'RegoleDiRipartizioneToolStripMenuItem
        '
        Me.RegoleDiRipartizioneToolStripMenuItem.Name = "RegoleDiRipartizioneToolStripMenuItem"
        Me.RegoleDiRipartizioneToolStripMenuItem.Text = "Regole di ripartizione"
        '
        'mnuRipartizioniGeneriche
        '
        Me.mnuRipartizioniGeneriche.Name = "mnuRipartizioniGeneriche"
        Me.mnuRipartizioniGeneriche.Text = "Ripartizioni generiche"
        '
        'mnuArchivi_Sep3
        '
        Me.mnuArchivi_Sep3.Name = "mnuArchivi_Sep3"
        '
        'mnuAssemblee
        '
        Me.mnuAssemblee.Name = "mnuAssemblee"
        Me.mnuAssemblee.Text = "Assemblee"
        '
        'LetturaContatoriToolStripMenuItem
        '
        Me.LetturaContatoriToolStripMenuItem.Name = "LetturaContatoriToolStripMenuItem"
        Me.LetturaContatoriToolStripMenuItem.Text = "Lettura contatori"
        '
        'SegnalazioniESchedeLavoriToolStripMenuItem
        '
        Me.SegnalazioniESchedeLavoriToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSchedeLavori_Elenco, Me.mnuSchedeLavori_Informazioni, Me.ToolStripMenuItem55, Me.mnuSchedeLavori_Servizio})
        Me.SegnalazioniESchedeLavoriToolStripMenuItem.Name = "SegnalazioniESchedeLavoriToolStripMenuItem"
        Me.SegnalazioniESchedeLavoriToolStripMenuItem.Text = "Segnalazioni e schede lavori"
        '
        'mnuSchedeLavori_Elenco
        '
        Me.mnuSchedeLavori_Elenco.Name = "mnuSchedeLavori_Elenco"
        Me.mnuSchedeLavori_Elenco.Text = "Elenco"
        '
        'mnuSchedeLavori_Informazioni
        '
        Me.mnuSchedeLavori_Informazioni.Name = "mnuSchedeLavori_Informazioni"
        Me.mnuSchedeLavori_Informazioni.Text = "Informazioni"
        '
        'ToolStripMenuItem55
        '
        Me.ToolStripMenuItem55.Name = "ToolStripMenuItem55"
        '
        'mnuSchedeLavori_Servizio
        '
        Me.mnuSchedeLavori_Servizio.Name = "mnuSchedeLavori_Servizio"
        Me.mnuSchedeLavori_Servizio.Text = "Attiva servizio"
        '
        'mnuAgenda
        '
        Me.mnuAgenda.Name = "mnuAgenda"
        Me.mnuAgenda.Text = "Agenda"
        '
        'mnuArchivi_Sep4
        '
        Me.mnuArchivi_Sep4.Name = "mnuArchivi_Sep4"
        '
        'mnuDatiMancanti
        '
        Me.mnuDatiMancanti.Name = "mnuDatiMancanti"
        Me.mnuDatiMancanti.Text = "Dati mancanti"
        '
        'mnuContabilità
        '
        Me.mnuContabilità.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRegistroContabilità, Me.mnuOperazioni, Me.MovimentiFondiToolStripMenuItem, Me.mnuRiepilogoFondi, Me.mnuRiepilogoIstitutiFondi, Me.mnuAddebitaUtenza, Me.mnuContabilità_Sep1, Me.mnuFattureFornitori, Me.FattureDiStudioToolStripMenuItem, Me.mnuContabilità_Sep2, Me.mnuRate, Me.IncassiToolStripMenuItem, Me.mnuIncassoRateBarcode, Me.mnuMAV, Me.mnuPagamentiFuoriEsercizio, Me.mnuAnticipi, Me.mnuInteressiDiMora, Me.mnuContabilità_Sep3, Me.mnuSituazionePersonale, Me.mnuSituazionePersonale_Riepilogo, Me.EstrattiContoToolStripMenuItem, Me.mnuElencoMorosi, Me.mnuRegistroSolleciti, Me.mnuContabilità_Sep4, Me.mnuResidui, Me.mnuPatrimoniale, Me.mnuElencoPatrimoniali, Me.mnuRiepilogoPreventiviRendiconti, Me.mnuContabilità_Sep5, Me.mnuAllegati})
        Me.mnuContabilità.Name = "mnuContabilità"
        Me.mnuContabilità.Text = "&Contabilità"
        '
        'mnuRegistroContabilità
        '
        Me.mnuRegistroContabilità.Name = "mnuRegistroContabilità"
        Me.mnuRegistroContabilità.Text = "Registro contabilità"
        '
        'mnuOperazioni
        '
        Me.mnuOperazioni.Name = "mnuOperazioni"
        Me.mnuOperazioni.Text = "Operazioni"
        '
        'MovimentiFondiToolStripMenuItem
        '
        Me.MovimentiFondiToolStripMenuItem.Name = "MovimentiFondiToolStripMenuItem"
        Me.MovimentiFondiToolStripMenuItem.Text = "Movimenti fondi"
        '
        'mnuRiepilogoFondi
        '
        Me.mnuRiepilogoFondi.Name = "mnuRiepilogoFondi"
        Me.mnuRiepilogoFondi.Text = "Riepilogo fondi"
        '
        'mnuRiepilogoIstitutiFondi
        '
        Me.mnuRiepilogoIstitutiFondi.Name = "mnuRiepilogoIstitutiFondi"
        Me.mnuRiepilogoIstitutiFondi.Text = "Riepilogo istituti fondi"
        '
        'mnuAddebitaUtenza
        '
        Me.mnuAddebitaUtenza.Name = "mnuAddebitaUtenza"
        Me.mnuAddebitaUtenza.Text = "Addebita utenza"
        '
        'mnuContabilità_Sep1
        '
        Me.mnuContabilità_Sep1.Name = "mnuContabilità_Sep1"
        '
        'mnuFattureFornitori
        '
        Me.mnuFattureFornitori.Name = "mnuFattureFornitori"
        Me.mnuFattureFornitori.Text = "Fatture fornitori"
        '
        'FattureDiStudioToolStripMenuItem
        '
        Me.FattureDiStudioToolStripMenuItem.Name = "FattureDiStudioToolStripMenuItem"
        Me.FattureDiStudioToolStripMenuItem.Text = "Fatture di studio"
        '
        'mnuContabilità_Sep2
        '
        Me.mnuContabilità_Sep2.Name = "mnuContabilità_Sep2"
        '
        'mnuRate
        '
        Me.mnuRate.Name = "mnuRate"
        Me.mnuRate.Text = "Rate"
        '
        'IncassiToolStripMenuItem
        '
        Me.IncassiToolStripMenuItem.Name = "IncassiToolStripMenuItem"
        Me.IncassiToolStripMenuItem.Text = "Incassi"
        '
        'mnuIncassoRateBarcode
        '
        Me.mnuIncassoRateBarcode.Name = "mnuIncassoRateBarcode"
        Me.mnuIncassoRateBarcode.Text = "Incasso rate con codice a barre"
        '
        'mnuMAV
        '
        Me.mnuMAV.Name = "mnuMAV"
        Me.mnuMAV.Text = "MAV"
        '
        'mnuPagamentiFuoriEsercizio
        '
        Me.mnuPagamentiFuoriEsercizio.Name = "mnuPagamentiFuoriEsercizio"
        Me.mnuPagamentiFuoriEsercizio.Text = "Pagamenti fuori esercizio"
        '
        'mnuAnticipi
        '
        Me.mnuAnticipi.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAnticipiLista, Me.mnuAnticipiCausali})
        Me.mnuAnticipi.Name = "mnuAnticipi"
        Me.mnuAnticipi.Text = "Anticipi"
        '
        'mnuAnticipiLista
        '
        Me.mnuAnticipiLista.Name = "mnuAnticipiLista"
        Me.mnuAnticipiLista.Text = "Lista"
        '
        'mnuAnticipiCausali
        '
        Me.mnuAnticipiCausali.Name = "mnuAnticipiCausali"
        Me.mnuAnticipiCausali.Text = "Causali"
        '
        'mnuInteressiDiMora
        '
        Me.mnuInteressiDiMora.Name = "mnuInteressiDiMora"
        Me.mnuInteressiDiMora.Text = "Interessi di mora"
        '
        'mnuContabilità_Sep3
        '
        Me.mnuContabilità_Sep3.Name = "mnuContabilità_Sep3"
        '
        'mnuSituazionePersonale
        '
        Me.mnuSituazionePersonale.Name = "mnuSituazionePersonale"
        Me.mnuSituazionePersonale.Text = "Situazione personale"
        '
        'mnuSituazionePersonale_Riepilogo
        '
        Me.mnuSituazionePersonale_Riepilogo.Name = "mnuSituazionePersonale_Riepilogo"
        Me.mnuSituazionePersonale_Riepilogo.Text = "Riepilogo situazione personale"
        '
        'EstrattiContoToolStripMenuItem
        '
        Me.EstrattiContoToolStripMenuItem.Name = "EstrattiContoToolStripMenuItem"
        Me.EstrattiContoToolStripMenuItem.Text = "Estratti conto"
        '
        'mnuElencoMorosi
        '
        Me.mnuElencoMorosi.Name = "mnuElencoMorosi"
        Me.mnuElencoMorosi.Text = "Elenco morosi"
        '
        'mnuRegistroSolleciti
        '
        Me.mnuRegistroSolleciti.Name = "mnuRegistroSolleciti"
        Me.mnuRegistroSolleciti.Text = "Registro solleciti"
        '
        'mnuContabilità_Sep4
        '
        Me.mnuContabilità_Sep4.Name = "mnuContabilità_Sep4"
        '
        'mnuResidui
        '
        Me.mnuResidui.Name = "mnuResidui"
        Me.mnuResidui.Text = "Residui"
        '
        'mnuPatrimoniale
        '
        Me.mnuPatrimoniale.Name = "mnuPatrimoniale"
        Me.mnuPatrimoniale.Text = "Patrimoniale"
        '
        'mnuElencoPatrimoniali
        '
        Me.mnuElencoPatrimoniali.Name = "mnuElencoPatrimoniali"
        Me.mnuElencoPatrimoniali.Text = "Elenco patrimoniali"
        '
        'mnuRiepilogoPreventiviRendiconti
        '
        Me.mnuRiepilogoPreventiviRendiconti.Name = "mnuRiepilogoPreventiviRendiconti"
        Me.mnuRiepilogoPreventiviRendiconti.Text = "Riepilogo preventivi e rendiconti"
        '
        'mnuContabilità_Sep5
        '
        Me.mnuContabilità_Sep5.Name = "mnuContabilità_Sep5"
        '
        'mnuAllegati
        '
        Me.mnuAllegati.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAllegati_ElencoCompleto, Me.mnuMisterDoc, Me.mnuSeparatorDopoMRDoc, Me.mnuAllegati_SeparatoreArxivar, Me.mnuArxivar})
        Me.mnuAllegati.Name = "mnuAllegati"
        Me.mnuAllegati.Text = "Allegati"
        '
        'mnuAllegati_ElencoCompleto
        '
        Me.mnuAllegati_ElencoCompleto.Name = "mnuAllegati_ElencoCompleto"
        Me.mnuAllegati_ElencoCompleto.Text = "Elenco completo"
        '
        'mnuMisterDoc
        '
        Me.mnuMisterDoc.Name = "mnuMisterDoc"
        Me.mnuMisterDoc.Text = "MisterDoc"
        '
        'mnuSeparatorDopoMRDoc
        '
        Me.mnuSeparatorDopoMRDoc.Name = "mnuSeparatorDopoMRDoc"
        '
        'mnuAllegati_SeparatoreArxivar
        '
        Me.mnuAllegati_SeparatoreArxivar.Name = "mnuAllegati_SeparatoreArxivar"
        Me.mnuAllegati_SeparatoreArxivar.Visible = False
        '
        'mnuArxivar
        '
        Me.mnuArxivar.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArxivar_Impostazioni})
        Me.mnuArxivar.Name = "mnuArxivar"
        Me.mnuArxivar.Text = "Arxivar"
        Me.mnuArxivar.Visible = False
        '
        'mnuArxivar_Impostazioni
        '
        Me.mnuArxivar_Impostazioni.Name = "mnuArxivar_Impostazioni"
        Me.mnuArxivar_Impostazioni.Text = "Impostazioni"
        '
        'mnuFiscali
        '
        Me.mnuFiscali.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRitenuteDaContabilizzare, Me.mnuF24, Me.mnuRitenuteVersate, Me.mnuCertificazioneRitenutaAcconto, Me.mnuFiscali_RiepilogoCrediti, Me.ToolStripMenuItem42, Me.Modello770TelematicoToolStripMenuItem, Me.mnuCLPC, Me.mnuCIR, Me.mnuFiscali_DURC, Me.mnuVariazioneDatiCondomini, Me.mnuFiscali_Sep1, Me.mnuQuadroAC, Me.mnuStudiDiSettore, Me.mnuFiscali_Sep2, Me.mnuFiscali_Opzioni, Me.mnuComuniStatiPersonalizzati, Me.mnuComuniStatiUfficiali})
        Me.mnuFiscali.Name = "mnuFiscali"
        Me.mnuFiscali.Text = "&Fiscali"
        '
        'mnuRitenuteDaContabilizzare
        '
        Me.mnuRitenuteDaContabilizzare.Name = "mnuRitenuteDaContabilizzare"
        Me.mnuRitenuteDaContabilizzare.Text = "Ritenute da contabilizzare"
        '
        'mnuF24
        '
        Me.mnuF24.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRitenuteDaVersare, Me.mnuListaF24, Me.mnuFiscali_GestisciF24})
        Me.mnuF24.Name = "mnuF24"
        Me.mnuF24.Text = "F24"
        '
        'mnuRitenuteDaVersare
        '
        Me.mnuRitenuteDaVersare.Name = "mnuRitenuteDaVersare"
        Me.mnuRitenuteDaVersare.Text = "Ritenute da versare"
        '
        'mnuListaF24
        '
        Me.mnuListaF24.Name = "mnuListaF24"
        Me.mnuListaF24.Text = "Lista F24"
        '
        'mnuFiscali_GestisciF24
        '
        Me.mnuFiscali_GestisciF24.Name = "mnuFiscali_GestisciF24"
        Me.mnuFiscali_GestisciF24.Text = "Gestisci F24"
        '
        'mnuRitenuteVersate
        '
        Me.mnuRitenuteVersate.Name = "mnuRitenuteVersate"
        Me.mnuRitenuteVersate.Text = "Ritenute versate"
        '
        'mnuCertificazioneRitenutaAcconto
        '
        Me.mnuCertificazioneRitenutaAcconto.Name = "mnuCertificazioneRitenutaAcconto"
        Me.mnuCertificazioneRitenutaAcconto.Text = "Certificazione ritenuta d'acconto"
        '
        'mnuFiscali_RiepilogoCrediti
        '
        Me.mnuFiscali_RiepilogoCrediti.Name = "mnuFiscali_RiepilogoCrediti"
        Me.mnuFiscali_RiepilogoCrediti.Text = "Riepilogo crediti"
        '
        'ToolStripMenuItem42
        '
        Me.ToolStripMenuItem42.Name = "ToolStripMenuItem42"
        '
        'Modello770TelematicoToolStripMenuItem
        '
        Me.Modello770TelematicoToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuServizioTelematico770, Me.mnuServizioTelematicoCU, Me.mnuModello770_Sep1, Me.mnuVerificaCU770Telematico, Me.mnuCU770_VerificaAnagraficaFornitori, Me.mnuRiepilogoInviiCU, Me.mnuStatoModelliFiscaliCreatiStampati, Me.ToolStripMenuItem50, Me.mnuCFOmocodici, Me.mnuScaricaListaCFErrati})
        Me.Modello770TelematicoToolStripMenuItem.Name = "Modello770TelematicoToolStripMenuItem"
        Me.Modello770TelematicoToolStripMenuItem.Text = "Modello 770 telematico"
        '
        'mnuServizioTelematico770
        '
        Me.mnuServizioTelematico770.Name = "mnuServizioTelematico770"
        Me.mnuServizioTelematico770.Text = "Servizio telematico 770"
        '
        'mnuServizioTelematicoCU
        '
        Me.mnuServizioTelematicoCU.Name = "mnuServizioTelematicoCU"
        Me.mnuServizioTelematicoCU.Text = "Servizio telematico CU"
        '
        'mnuModello770_Sep1
        '
        Me.mnuModello770_Sep1.Name = "mnuModello770_Sep1"
        '
        'mnuVerificaCU770Telematico
        '
        Me.mnuVerificaCU770Telematico.Name = "mnuVerificaCU770Telematico"
        Me.mnuVerificaCU770Telematico.Text = "Verifica CU/770 telematico"
        '
        'mnuCU770_VerificaAnagraficaFornitori
        '
        Me.mnuCU770_VerificaAnagraficaFornitori.Name = "mnuCU770_VerificaAnagraficaFornitori"
        Me.mnuCU770_VerificaAnagraficaFornitori.Text = "Verifica anagrafica fornitori"
        '
        'mnuRiepilogoInviiCU
        '
        Me.mnuRiepilogoInviiCU.Name = "mnuRiepilogoInviiCU"
        Me.mnuRiepilogoInviiCU.Text = "Riepilogo invii CU"
        Me.mnuRiepilogoInviiCU.Visible = False
        '
        'mnuStatoModelliFiscaliCreatiStampati
        '
        Me.mnuStatoModelliFiscaliCreatiStampati.Name = "mnuStatoModelliFiscaliCreatiStampati"
        Me.mnuStatoModelliFiscaliCreatiStampati.Text = "Stato modelli fiscali creati/stampati"
        '
        'ToolStripMenuItem50
        '
        Me.ToolStripMenuItem50.Name = "ToolStripMenuItem50"
        '
        'mnuCFOmocodici
        '
        Me.mnuCFOmocodici.Name = "mnuCFOmocodici"
        Me.mnuCFOmocodici.Text = "C.F. omocodici"
        '
        'mnuScaricaListaCFErrati
        '
        Me.mnuScaricaListaCFErrati.Name = "mnuScaricaListaCFErrati"
        Me.mnuScaricaListaCFErrati.Text = "Scarica lista C.F. errati"
        '
        'mnuCLPC
        '
        Me.mnuCLPC.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCertificazioneSpeseStraordinarie, Me.mnuCertificazioneSpeseStraordinarie_Preventivo, Me.mnuCertificazioneSpeseStraordinarie_Verifica, Me.mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati, Me.mnuCLPC_Sep1, Me.mnuCLPC_ServizioTelematico, Me.mnuCLPC_ImportaFileCSV, Me.mnuRiepilogoInviiCLPC, Me.mnuCLPC_SeparatoreStatistiche, Me.mnuCLPC_StatisticheFileTelematici})
        Me.mnuCLPC.Name = "mnuCLPC"
        Me.mnuCLPC.Text = "Certificazione spese straordinarie (CLPC)"
        '
        'mnuCertificazioneSpeseStraordinarie
        '
        Me.mnuCertificazioneSpeseStraordinarie.Name = "mnuCertificazioneSpeseStraordinarie"
        Me.mnuCertificazioneSpeseStraordinarie.Text = "Certificazione spese straordinarie"
        '
        'mnuCertificazioneSpeseStraordinarie_Preventivo
        '
        Me.mnuCertificazioneSpeseStraordinarie_Preventivo.Name = "mnuCertificazioneSpeseStraordinarie_Preventivo"
        Me.mnuCertificazioneSpeseStraordinarie_Preventivo.Text = "Preventivo"
        '
        'mnuCertificazioneSpeseStraordinarie_Verifica
        '
        Me.mnuCertificazioneSpeseStraordinarie_Verifica.Name = "mnuCertificazioneSpeseStraordinarie_Verifica"
        Me.mnuCertificazioneSpeseStraordinarie_Verifica.Text = "Verifica"
        '
        'mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati
        '
        Me.mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati.Name = "mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati"
        Me.mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati.Text = "Servizio telematico: richiedi dati"
        '
        'mnuCLPC_Sep1
        '
        Me.mnuCLPC_Sep1.Name = "mnuCLPC_Sep1"
        '
        'mnuCLPC_ServizioTelematico
        '
        Me.mnuCLPC_ServizioTelematico.Name = "mnuCLPC_ServizioTelematico"
        Me.mnuCLPC_ServizioTelematico.Text = "Servizio telematico"
        '
        'mnuCLPC_ImportaFileCSV
        '
        Me.mnuCLPC_ImportaFileCSV.Name = "mnuCLPC_ImportaFileCSV"
        Me.mnuCLPC_ImportaFileCSV.Text = "Importa file CSV"
        Me.mnuCLPC_ImportaFileCSV.Visible = False
        '
        'mnuRiepilogoInviiCLPC
        '
        Me.mnuRiepilogoInviiCLPC.Name = "mnuRiepilogoInviiCLPC"
        Me.mnuRiepilogoInviiCLPC.Text = "Riepilogo invii CLPC"
        Me.mnuRiepilogoInviiCLPC.Visible = False
        '
        'mnuCLPC_SeparatoreStatistiche
        '
        Me.mnuCLPC_SeparatoreStatistiche.Name = "mnuCLPC_SeparatoreStatistiche"
        Me.mnuCLPC_SeparatoreStatistiche.Visible = False
        '
        'mnuCLPC_StatisticheFileTelematici
        '
        Me.mnuCLPC_StatisticheFileTelematici.Name = "mnuCLPC_StatisticheFileTelematici"
        Me.mnuCLPC_StatisticheFileTelematici.Text = "Statistiche file telematici"
        Me.mnuCLPC_StatisticheFileTelematici.Visible = False
        '
        'mnuCIR
        '
        Me.mnuCIR.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCIR_Comunicazioni, Me.ToolStripMenuItem16, Me.mnuCIR_ServizioTelematico, Me.mnuConvertiCIRInJSON})
        Me.mnuCIR.Name = "mnuCIR"
        Me.mnuCIR.Text = "CIR"
        '
        'mnuCIR_Comunicazioni
        '
        Me.mnuCIR_Comunicazioni.Name = "mnuCIR_Comunicazioni"
        Me.mnuCIR_Comunicazioni.Text = "Comunicazioni"
        '
        'ToolStripMenuItem16
        '
        Me.ToolStripMenuItem16.Name = "ToolStripMenuItem16"
        '
        'mnuCIR_ServizioTelematico
        '
        Me.mnuCIR_ServizioTelematico.Name = "mnuCIR_ServizioTelematico"
        Me.mnuCIR_ServizioTelematico.Text = "Servizio telematico"
        '
        'mnuConvertiCIRInJSON
        '
        Me.mnuConvertiCIRInJSON.Name = "mnuConvertiCIRInJSON"
        Me.mnuConvertiCIRInJSON.Text = "Converti CIR in JSON"
        '
        'mnuFiscali_DURC
        '
        Me.mnuFiscali_DURC.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFiscali_DURC_Servizio, Me.mnuFiscali_DURC_Download})
        Me.mnuFiscali_DURC.Name = "mnuFiscali_DURC"
        Me.mnuFiscali_DURC.Text = "DURC"
        '
        'mnuFiscali_DURC_Servizio
        '
        Me.mnuFiscali_DURC_Servizio.Name = "mnuFiscali_DURC_Servizio"
        Me.mnuFiscali_DURC_Servizio.Text = "Attiva servizio"
        '
        'mnuFiscali_DURC_Download
        '
        Me.mnuFiscali_DURC_Download.Name = "mnuFiscali_DURC_Download"
        Me.mnuFiscali_DURC_Download.Text = "Download"
        Me.mnuFiscali_DURC_Download.Visible = False
        '
        'mnuVariazioneDatiCondomini
        '
        Me.mnuVariazioneDatiCondomini.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVariazioneDatiCondomini_AttivaServizio, Me.mnuVariazioneDatiCondomini_Informazioni, Me.ToolStripMenuItem68, Me.mnuVariazioneDatiCondomini_StampaModello, Me.mnuADE_CodiceFiscale, Me.mnuAA6_SeparatoreCreaFileTelematico, Me.mnuAA6_CreaFileTelematico})
        Me.mnuVariazioneDatiCondomini.Name = "mnuVariazioneDatiCondomini"
        Me.mnuVariazioneDatiCondomini.Text = "Variazione dati condomini"
        '
        'mnuVariazioneDatiCondomini_AttivaServizio
        '
        Me.mnuVariazioneDatiCondomini_AttivaServizio.Name = "mnuVariazioneDatiCondomini_AttivaServizio"
        Me.mnuVariazioneDatiCondomini_AttivaServizio.Text = "Attiva servizio"
        '
        'mnuVariazioneDatiCondomini_Informazioni
        '
        Me.mnuVariazioneDatiCondomini_Informazioni.Name = "mnuVariazioneDatiCondomini_Informazioni"
        Me.mnuVariazioneDatiCondomini_Informazioni.Text = "Informazioni"
        '
        'ToolStripMenuItem68
        '
        Me.ToolStripMenuItem68.Name = "ToolStripMenuItem68"
        '
        'mnuVariazioneDatiCondomini_StampaModello
        '
        Me.mnuVariazioneDatiCondomini_StampaModello.Name = "mnuVariazioneDatiCondomini_StampaModello"
        Me.mnuVariazioneDatiCondomini_StampaModello.Text = "Stampa modello"
        '
        'mnuADE_CodiceFiscale
        '
        Me.mnuADE_CodiceFiscale.Name = "mnuADE_CodiceFiscale"
        Me.mnuADE_CodiceFiscale.Text = "Codice fiscale ADE"
        '
        'mnuAA6_SeparatoreCreaFileTelematico
        '
        Me.mnuAA6_SeparatoreCreaFileTelematico.Name = "mnuAA6_SeparatoreCreaFileTelematico"
        Me.mnuAA6_SeparatoreCreaFileTelematico.Visible = False
        '
        'mnuAA6_CreaFileTelematico
        '
        Me.mnuAA6_CreaFileTelematico.Name = "mnuAA6_CreaFileTelematico"
        Me.mnuAA6_CreaFileTelematico.Text = "Crea file telematico AA5/AA6"
        Me.mnuAA6_CreaFileTelematico.Visible = False
        '
        'mnuFiscali_Sep1
        '
        Me.mnuFiscali_Sep1.Name = "mnuFiscali_Sep1"
        '
        'mnuQuadroAC
        '
        Me.mnuQuadroAC.Name = "mnuQuadroAC"
        Me.mnuQuadroAC.Text = "Quadro AC"
        '
        'mnuStudiDiSettore
        '
        Me.mnuStudiDiSettore.Name = "mnuStudiDiSettore"
        Me.mnuStudiDiSettore.Text = "Studi di settore"
        '
        'mnuFiscali_Sep2
        '
        Me.mnuFiscali_Sep2.Name = "mnuFiscali_Sep2"
        '
        'mnuFiscali_Opzioni
        '
        Me.mnuFiscali_Opzioni.Name = "mnuFiscali_Opzioni"
        Me.mnuFiscali_Opzioni.Text = "Opzioni"
        '
        'mnuComuniStatiPersonalizzati
        '
        Me.mnuComuniStatiPersonalizzati.Name = "mnuComuniStatiPersonalizzati"
        Me.mnuComuniStatiPersonalizzati.Text = "Comuni e stati personalizzati"
        '
        'mnuComuniStatiUfficiali
        '
        Me.mnuComuniStatiUfficiali.Name = "mnuComuniStatiUfficiali"
        Me.mnuComuniStatiUfficiali.Text = "Comuni e stati ufficiali"
        '
        'mnuStampe
        '
        Me.mnuStampe.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ModelliStampaToolStripMenuItem, Me.ModelliDiToolStripMenuItem, Me.mnuModelliAvvisi, Me.mnuStampe_Sep1, Me.mnuCircolariPostali, Me.mnuStampeRegistroAnagrafeCondominiale, Me.mnuDuvri})
        Me.mnuStampe.Name = "mnuStampe"
        Me.mnuStampe.Text = "&Stampe"
        '
        'ModelliStampaToolStripMenuItem
        '
        Me.ModelliStampaToolStripMenuItem.Name = "ModelliStampaToolStripMenuItem"
        Me.ModelliStampaToolStripMenuItem.Text = "Modelli di stampa"
        '
        'ModelliDiToolStripMenuItem
        '
        Me.ModelliDiToolStripMenuItem.Name = "ModelliDiToolStripMenuItem"
        Me.ModelliDiToolStripMenuItem.Text = "Modelli di testo"
        '
        'mnuModelliAvvisi
        '
        Me.mnuModelliAvvisi.Name = "mnuModelliAvvisi"
        Me.mnuModelliAvvisi.Text = "Modelli avvisi"
        Me.mnuModelliAvvisi.Visible = False
        '
        'mnuStampe_Sep1
        '
        Me.mnuStampe_Sep1.Name = "mnuStampe_Sep1"
        '
        'mnuCircolariPostali
        '
        Me.mnuCircolariPostali.Name = "mnuCircolariPostali"
        Me.mnuCircolariPostali.Text = "Circolari postali"
        '
        'mnuStampeRegistroAnagrafeCondominiale
        '
        Me.mnuStampeRegistroAnagrafeCondominiale.Name = "mnuStampeRegistroAnagrafeCondominiale"
        Me.mnuStampeRegistroAnagrafeCondominiale.Text = "Registro anagrafe condominiale"
        '
        'mnuDuvri
        '
        Me.mnuDuvri.Name = "mnuDuvri"
        Me.mnuDuvri.Text = "Richiesta DUVRI"
        '
        'mnuFatturazioneElettronica
        '
        Me.mnuFatturazioneElettronica.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFatturaElettronica_Informazioni, Me.ToolStripMenuItem57, Me.mnuFatturaElettronica_AttivaServizio, Me.ToolStripMenuItem58, Me.mnuIAF_FattureElettroniche, Me.mnuIAF, Me.mnuFatturazioneElettronica_Sep1, Me.mnuCreazioneAutomaticaSpese, Me.mnuConvertiP7M_Xml, Me.mnuCreaPDFdaXml, Me.mnuConvertiBaioXml, Me.mnuFatturazioneElettronica_Sep2, Me.mnuVisualizzaSDI, Me.mnuCopiaCodiceSDI})
        Me.mnuFatturazioneElettronica.Name = "mnuFatturazioneElettronica"
        Me.mnuFatturazioneElettronica.Text = "Fatturazione elettronica"
        '
        'mnuFatturaElettronica_Informazioni
        '
        Me.mnuFatturaElettronica_Informazioni.Name = "mnuFatturaElettronica_Informazioni"
        Me.mnuFatturaElettronica_Informazioni.Text = "Informazioni"
        '
        'ToolStripMenuItem57
        '
        Me.ToolStripMenuItem57.Name = "ToolStripMenuItem57"
        '
        'mnuFatturaElettronica_AttivaServizio
        '
        Me.mnuFatturaElettronica_AttivaServizio.Name = "mnuFatturaElettronica_AttivaServizio"
        Me.mnuFatturaElettronica_AttivaServizio.Text = "Attiva servizio"
        '
        'ToolStripMenuItem58
        '
        Me.ToolStripMenuItem58.Name = "ToolStripMenuItem58"
        '
        'mnuIAF_FattureElettroniche
        '
        Me.mnuIAF_FattureElettroniche.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIAF_FattureElettroniche_ImpostazioniGenerali, Me.mnuIAF_FattureElettroniche_ImpostazioniPC, Me.ToolStripMenuItem60, Me.mnuIAF_ScaricaTutti, Me.mnuIAF_FattureElettroniche_ScaricaEImportaADE, Me.mnuIAF_FattureElettroniche_ScaricaEImportaTMAX, Me.mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX, Me.mnuIAF_FattureElettroniche_ImportaManuale, Me.ToolStripMenuItem59, Me.mnuIAF_Informazioni, Me.ToolStripMenuItem69, Me.mnuIAF_FattureElettroniche_CollegatiAlSito, Me.ToolStripMenuItem62, Me.mnuIAF_CAFGECO_F24})
        Me.mnuIAF_FattureElettroniche.Name = "mnuIAF_FattureElettroniche"
        Me.mnuIAF_FattureElettroniche.Text = "Fatture elettroniche"
        '
        'mnuIAF_FattureElettroniche_ImpostazioniGenerali
        '
        Me.mnuIAF_FattureElettroniche_ImpostazioniGenerali.Name = "mnuIAF_FattureElettroniche_ImpostazioniGenerali"
        Me.mnuIAF_FattureElettroniche_ImpostazioniGenerali.Text = "Impostazioni generali"
        '
        'mnuIAF_FattureElettroniche_ImpostazioniPC
        '
        Me.mnuIAF_FattureElettroniche_ImpostazioniPC.Name = "mnuIAF_FattureElettroniche_ImpostazioniPC"
        Me.mnuIAF_FattureElettroniche_ImpostazioniPC.Text = "Impostazioni PC"
        '
        'ToolStripMenuItem60
        '
        Me.ToolStripMenuItem60.Name = "ToolStripMenuItem60"
        '
        'mnuIAF_ScaricaTutti
        '
        Me.mnuIAF_ScaricaTutti.Name = "mnuIAF_ScaricaTutti"
        Me.mnuIAF_ScaricaTutti.Text = "Scarica tutte"
        '
        'mnuIAF_FattureElettroniche_ScaricaEImportaADE
        '
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaADE.Name = "mnuIAF_FattureElettroniche_ScaricaEImportaADE"
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaADE.Text = "Scarica e importa (tramite ADE)"
        '
        'mnuIAF_FattureElettroniche_ScaricaEImportaTMAX
        '
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaTMAX.Name = "mnuIAF_FattureElettroniche_ScaricaEImportaTMAX"
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaTMAX.Text = "Scarica e importa (tramite TMAX)"
        '
        'mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX
        '
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX.Name = "mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX"
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX.Text = "Scarica e importa (tramite DALRINIX)"
        Me.mnuIAF_FattureElettroniche_ScaricaEImportaDALRINIX.Visible = False
        '
        'mnuIAF_FattureElettroniche_ImportaManuale
        '
        Me.mnuIAF_FattureElettroniche_ImportaManuale.Name = "mnuIAF_FattureElettroniche_ImportaManuale"
        Me.mnuIAF_FattureElettroniche_ImportaManuale.Text = "Importa manualmente"
        '
        'ToolStripMenuItem59
        '
        Me.ToolStripMenuItem59.Name = "ToolStripMenuItem59"
        '
        'mnuIAF_Informazioni
        '
        Me.mnuIAF_Informazioni.Name = "mnuIAF_Informazioni"
        Me.mnuIAF_Informazioni.Text = "Informazioni"
        '
        'ToolStripMenuItem69
        '
        Me.ToolStripMenuItem69.Name = "ToolStripMenuItem69"
        '
        'mnuIAF_FattureElettroniche_CollegatiAlSito
        '
        Me.mnuIAF_FattureElettroniche_CollegatiAlSito.Name = "mnuIAF_FattureElettroniche_CollegatiAlSito"
        Me.mnuIAF_FattureElettroniche_CollegatiAlSito.Text = "Collegati al sito"
        '
        'ToolStripMenuItem62
        '
        Me.ToolStripMenuItem62.Name = "ToolStripMenuItem62"
        Me.ToolStripMenuItem62.Visible = False
        '
        'mnuIAF_CAFGECO_F24
        '
        Me.mnuIAF_CAFGECO_F24.Name = "mnuIAF_CAFGECO_F24"
        Me.mnuIAF_CAFGECO_F24.Text = "CAF: pagamenti F24"
        Me.mnuIAF_CAFGECO_F24.Visible = False
        '
        'mnuIAF
        '
        Me.mnuIAF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIAF_ImpostazioniGenerali, Me.mnuIAF_ImpostazioniPC, Me.mnuIAF_TMAX_Lab_ImpostazioniGenerali, Me.mnuIAF_Energrid})
        Me.mnuIAF.Name = "mnuIAF"
        Me.mnuIAF.Text = "Importazione automatica fatture (IAF)"
        '
        'mnuIAF_ImpostazioniGenerali
        '
        Me.mnuIAF_ImpostazioniGenerali.Name = "mnuIAF_ImpostazioniGenerali"
        Me.mnuIAF_ImpostazioniGenerali.Text = "Impostazioni generali"
        '
        'mnuIAF_ImpostazioniPC
        '
        Me.mnuIAF_ImpostazioniPC.Name = "mnuIAF_ImpostazioniPC"
        Me.mnuIAF_ImpostazioniPC.Text = "Impostazioni PC"
        '
        'mnuIAF_TMAX_Lab_ImpostazioniGenerali
        '
        Me.mnuIAF_TMAX_Lab_ImpostazioniGenerali.Name = "mnuIAF_TMAX_Lab_ImpostazioniGenerali"
        Me.mnuIAF_TMAX_Lab_ImpostazioniGenerali.Text = "Impostazioni generali TMAX Lab"
        '
        'mnuIAF_Energrid
        '
        Me.mnuIAF_Energrid.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIAF_Energrid_ImpostazioniGenerali, Me.mnuIAF_Energrid_Scarica, Me.mnuIAF_Energrid_ImportaFile})
        Me.mnuIAF_Energrid.Name = "mnuIAF_Energrid"
        Me.mnuIAF_Energrid.Text = "Energrid"
        '
        'mnuIAF_Energrid_ImpostazioniGenerali
        '
        Me.mnuIAF_Energrid_ImpostazioniGenerali.Name = "mnuIAF_Energrid_ImpostazioniGenerali"
        Me.mnuIAF_Energrid_ImpostazioniGenerali.Text = "Impostazioni generali"
        '
        'mnuIAF_Energrid_Scarica
        '
        Me.mnuIAF_Energrid_Scarica.Name = "mnuIAF_Energrid_Scarica"
        Me.mnuIAF_Energrid_Scarica.Text = "Scarica"
        '
        'mnuIAF_Energrid_ImportaFile
        '
        Me.mnuIAF_Energrid_ImportaFile.Name = "mnuIAF_Energrid_ImportaFile"
        Me.mnuIAF_Energrid_ImportaFile.Text = "Importa file"
        '
        'mnuFatturazioneElettronica_Sep1
        '
        Me.mnuFatturazioneElettronica_Sep1.Name = "mnuFatturazioneElettronica_Sep1"
        '
        'mnuCreazioneAutomaticaSpese
        '
        Me.mnuCreazioneAutomaticaSpese.Name = "mnuCreazioneAutomaticaSpese"
        Me.mnuCreazioneAutomaticaSpese.Text = "Creazione automatica spese"
        '
        'mnuConvertiP7M_Xml
        '
        Me.mnuConvertiP7M_Xml.Name = "mnuConvertiP7M_Xml"
        Me.mnuConvertiP7M_Xml.Text = "Converti P7M in XML"
        '
        'mnuCreaPDFdaXml
        '
        Me.mnuCreaPDFdaXml.Name = "mnuCreaPDFdaXml"
        Me.mnuCreaPDFdaXml.Text = "Crea PDF da XML"
        '
        'mnuConvertiBaioXml
        '
        Me.mnuConvertiBaioXml.Name = "mnuConvertiBaioXml"
        Me.mnuConvertiBaioXml.Text = "Converti XML in CSV (ritenute)"
        Me.mnuConvertiBaioXml.Visible = False
        '
        'mnuFatturazioneElettronica_Sep2
        '
        Me.mnuFatturazioneElettronica_Sep2.Name = "mnuFatturazioneElettronica_Sep2"
        '
        'mnuVisualizzaSDI
        '
        Me.mnuVisualizzaSDI.Name = "mnuVisualizzaSDI"
        Me.mnuVisualizzaSDI.Text = "Visualizza codice SDI"
        '
        'mnuCopiaCodiceSDI
        '
        Me.mnuCopiaCodiceSDI.Name = "mnuCopiaCodiceSDI"
        Me.mnuCopiaCodiceSDI.Text = "Copia codice SDI"
        '
        'mnuFlussi
        '
        Me.mnuFlussi.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFlussiUtenze, Me.mnuFlussiTelematici})
        Me.mnuFlussi.Name = "mnuFlussi"
        Me.mnuFlussi.Text = "Fl&ussi"
        '
        'mnuFlussiUtenze
        '
        Me.mnuFlussiUtenze.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuImportaENEL, Me.mnuImportaEON, Me.mnuImportaUnogas, Me.mnuImportaERRECI, Me.mnuImportaDolomitiEnergia, Me.mnuImportaDuferco, Me.mnuImportaEnergrid, Me.mnuImportaSIMECOM, Me.mnuImportaGEONORDEST, Me.ImportaUtenzeAMCasaleseToolStripMenuItem, Me.mnuImportaItaliaPower, Me.mnuImportaGorlaEnergia, Me.mnuImportaHERA, Me.ToolStripMenuItem53, Me.mnuFlussoFattureGenerico, Me.mnuImpostazioniFlussiUtenze})
        Me.mnuFlussiUtenze.Name = "mnuFlussiUtenze"
        Me.mnuFlussiUtenze.Text = "Flussi utenze"
        '
        'mnuImportaENEL
        '
        Me.mnuImportaENEL.Name = "mnuImportaENEL"
        Me.mnuImportaENEL.Text = "Importa ENEL"
        '
        'mnuImportaEON
        '
        Me.mnuImportaEON.Name = "mnuImportaEON"
        Me.mnuImportaEON.Text = "Importa EON"
        '
        'mnuImportaUnogas
        '
        Me.mnuImportaUnogas.Name = "mnuImportaUnogas"
        Me.mnuImportaUnogas.Text = "Importa Unogas"
        '
        'mnuImportaERRECI
        '
        Me.mnuImportaERRECI.Name = "mnuImportaERRECI"
        Me.mnuImportaERRECI.Text = "Importa ERRECI"
        '
        'mnuImportaDolomitiEnergia
        '
        Me.mnuImportaDolomitiEnergia.Name = "mnuImportaDolomitiEnergia"
        Me.mnuImportaDolomitiEnergia.Text = "Importa Dolomiti Energia"
        '
        'mnuImportaDuferco
        '
        Me.mnuImportaDuferco.Name = "mnuImportaDuferco"
        Me.mnuImportaDuferco.Text = "Importa Duferco"
        '
        'mnuImportaEnergrid
        '
        Me.mnuImportaEnergrid.Name = "mnuImportaEnergrid"
        Me.mnuImportaEnergrid.Text = "Importa Energrid"
        '
        'mnuImportaSIMECOM
        '
        Me.mnuImportaSIMECOM.Name = "mnuImportaSIMECOM"
        Me.mnuImportaSIMECOM.Text = "Importa SIMECOM"
        '
        'mnuImportaGEONORDEST
        '
        Me.mnuImportaGEONORDEST.Name = "mnuImportaGEONORDEST"
        Me.mnuImportaGEONORDEST.Text = "Importa GEO Nordest"
        '
        'ImportaUtenzeAMCasaleseToolStripMenuItem
        '
        Me.ImportaUtenzeAMCasaleseToolStripMenuItem.Name = "ImportaUtenzeAMCasaleseToolStripMenuItem"
        Me.ImportaUtenzeAMCasaleseToolStripMenuItem.Text = "Importa utenze AM Casalese"
        '
        'mnuImportaItaliaPower
        '
        Me.mnuImportaItaliaPower.Name = "mnuImportaItaliaPower"
        Me.mnuImportaItaliaPower.Text = "Importa Italia Power"
        '
        'mnuImportaGorlaEnergia
        '
        Me.mnuImportaGorlaEnergia.Name = "mnuImportaGorlaEnergia"
        Me.mnuImportaGorlaEnergia.Text = "Importa Gorla Energia"
        '
        'mnuImportaHERA
        '
        Me.mnuImportaHERA.Name = "mnuImportaHERA"
        Me.mnuImportaHERA.Text = "Importa HERA"
        '
        'ToolStripMenuItem53
        '
        Me.ToolStripMenuItem53.Name = "ToolStripMenuItem53"
        '
        'mnuFlussoFattureGenerico
        '
        Me.mnuFlussoFattureGenerico.Name = "mnuFlussoFattureGenerico"
        Me.mnuFlussoFattureGenerico.Text = "Flusso fatture generico"
        '
        'mnuImpostazioniFlussiUtenze
        '
        Me.mnuImpostazioniFlussiUtenze.Name = "mnuImpostazioniFlussiUtenze"
        Me.mnuImpostazioniFlussiUtenze.Text = "Impostazioni flussi utenze"
        '
        'mnuFlussiTelematici
        '
        Me.mnuFlussiTelematici.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuModelliF24Telematici, Me.mnuBonificiTelematici, Me.mnuBollettiniPostaliPremarcati, Me.ToolStripMenuItem65, Me.mnuFreccia, Me.mnuRendicontazioneRH, Me.mnuPagoPA, Me.ToolStripMenuItem19, Me.mnuScaricaDaBancoPosta})
        Me.mnuFlussiTelematici.Name = "mnuFlussiTelematici"
        Me.mnuFlussiTelematici.Text = "Flussi telematici"
        '
        'mnuModelliF24Telematici
        '
        Me.mnuModelliF24Telematici.Name = "mnuModelliF24Telematici"
        Me.mnuModelliF24Telematici.Text = "Modelli F24 telematici"
        '
        'mnuBonificiTelematici
        '
        Me.mnuBonificiTelematici.Name = "mnuBonificiTelematici"
        Me.mnuBonificiTelematici.Text = "Bonifici telematici"
        '
        'mnuBollettiniPostaliPremarcati
        '
        Me.mnuBollettiniPostaliPremarcati.Name = "mnuBollettiniPostaliPremarcati"
        Me.mnuBollettiniPostaliPremarcati.Text = "Bollettini postali premarcati"
        '
        'ToolStripMenuItem65
        '
        Me.ToolStripMenuItem65.Name = "ToolStripMenuItem65"
        '
        'mnuFreccia
        '
        Me.mnuFreccia.Name = "mnuFreccia"
        Me.mnuFreccia.Text = "Freccia"
        '
        'mnuRendicontazioneRH
        '
        Me.mnuRendicontazioneRH.Name = "mnuRendicontazioneRH"
        Me.mnuRendicontazioneRH.Text = "Rendicontazione RH"
        '
        'mnuPagoPA
        '
        Me.mnuPagoPA.Name = "mnuPagoPA"
        Me.mnuPagoPA.Text = "PagoPA"
        '
        'ToolStripMenuItem19
        '
        Me.ToolStripMenuItem19.Name = "ToolStripMenuItem19"
        '
        'mnuScaricaDaBancoPosta
        '
        Me.mnuScaricaDaBancoPosta.Name = "mnuScaricaDaBancoPosta"
        Me.mnuScaricaDaBancoPosta.Text = "Scarica da BancoPosta"
        '
        'mnuPostalizzazione
        '
        Me.mnuPostalizzazione.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMultidialogo_NuovoFlusso, Me.mnuMultidialogo_ListaFlussi, Me.mnuMultidialogo_ImportazioniProgramma, Me.ToolStripSeparator7, Me.mnuMultidialogo_FlussiWeb, Me.mnuIAF_Multidialogo, Me.ToolStripMenuItem12, Me.mnuContabilizzaDP, Me.mnuPostalizzazione_Sep1, Me.mnuMultidialogo_Licenza, Me.mnuMultidialogo_AccediAlsito})
        Me.mnuPostalizzazione.Name = "mnuPostalizzazione"
        Me.mnuPostalizzazione.Text = "&Postalizzazione"
        '
        'mnuMultidialogo_NuovoFlusso
        '
        Me.mnuMultidialogo_NuovoFlusso.Name = "mnuMultidialogo_NuovoFlusso"
        Me.mnuMultidialogo_NuovoFlusso.Text = "Nuovo flusso"
        '
        'mnuMultidialogo_ListaFlussi
        '
        Me.mnuMultidialogo_ListaFlussi.Name = "mnuMultidialogo_ListaFlussi"
        Me.mnuMultidialogo_ListaFlussi.Text = "Lista flussi"
        '
        'mnuMultidialogo_ImportazioniProgramma
        '
        Me.mnuMultidialogo_ImportazioniProgramma.Name = "mnuMultidialogo_ImportazioniProgramma"
        Me.mnuMultidialogo_ImportazioniProgramma.Text = "Importazioni programma"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        '
        'mnuMultidialogo_FlussiWeb
        '
        Me.mnuMultidialogo_FlussiWeb.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMultidialogo_FlussiWeb_Flussi})
        Me.mnuMultidialogo_FlussiWeb.Name = "mnuMultidialogo_FlussiWeb"
        Me.mnuMultidialogo_FlussiWeb.Text = "Flussi web"
        '
        'mnuMultidialogo_FlussiWeb_Flussi
        '
        Me.mnuMultidialogo_FlussiWeb_Flussi.Name = "mnuMultidialogo_FlussiWeb_Flussi"
        Me.mnuMultidialogo_FlussiWeb_Flussi.Text = "Flussi"
        '
        'mnuIAF_Multidialogo
        '
        Me.mnuIAF_Multidialogo.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIAF_Multidialogo_Scarica, Me.mnuIAF_Multidialogo_Impostazioni})
        Me.mnuIAF_Multidialogo.Name = "mnuIAF_Multidialogo"
        Me.mnuIAF_Multidialogo.Text = "Fatture Multidialogo"
        '
        'mnuIAF_Multidialogo_Scarica
        '
        Me.mnuIAF_Multidialogo_Scarica.Name = "mnuIAF_Multidialogo_Scarica"
        Me.mnuIAF_Multidialogo_Scarica.Text = "Scarica"
        '
        'mnuIAF_Multidialogo_Impostazioni
        '
        Me.mnuIAF_Multidialogo_Impostazioni.Name = "mnuIAF_Multidialogo_Impostazioni"
        Me.mnuIAF_Multidialogo_Impostazioni.Text = "Impostazioni"
        '
        'ToolStripMenuItem12
        '
        Me.ToolStripMenuItem12.Name = "ToolStripMenuItem12"
        '
        'mnuContabilizzaDP
        '
        Me.mnuContabilizzaDP.Name = "mnuContabilizzaDP"
        Me.mnuContabilizzaDP.Text = "Contabilizza documenti postali"
        '
        'mnuPostalizzazione_Sep1
        '
        Me.mnuPostalizzazione_Sep1.Name = "mnuPostalizzazione_Sep1"
        '
        'mnuMultidialogo_Licenza
        '
        Me.mnuMultidialogo_Licenza.Name = "mnuMultidialogo_Licenza"
        Me.mnuMultidialogo_Licenza.Text = "Licenza"
        '
        'mnuMultidialogo_AccediAlsito
        '
        Me.mnuMultidialogo_AccediAlsito.Name = "mnuMultidialogo_AccediAlsito"
        Me.mnuMultidialogo_AccediAlsito.Text = "Accedi al sito"
        '
        'mnuStrumentiProfessionali
        '
        Me.mnuStrumentiProfessionali.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuServiziFisconline, Me.mnuVerificaDatiCatastali, Me.PassaggioDiConsegneToolStripMenuItem})
        Me.mnuStrumentiProfessionali.Name = "mnuStrumentiProfessionali"
        Me.mnuStrumentiProfessionali.Text = "Strumenti p&rofessionali"
        '
        'mnuServiziFisconline
        '
        Me.mnuServiziFisconline.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuADE_Servizi_Info, Me.ToolStripMenuItem70, Me.ServizioIncarichiToolStripMenuItem, Me.ToolStripMenuItem67, Me.ToolStripMenuItem72, Me.mnuCassettoFiscale})
        Me.mnuServiziFisconline.Name = "mnuServiziFisconline"
        Me.mnuServiziFisconline.Text = "Servizi Fisconline"
        '
        'mnuADE_Servizi_Info
        '
        Me.mnuADE_Servizi_Info.Name = "mnuADE_Servizi_Info"
        Me.mnuADE_Servizi_Info.Text = "Informazioni"
        '
        'ToolStripMenuItem70
        '
        Me.ToolStripMenuItem70.Name = "ToolStripMenuItem70"
        '
        'ServizioIncarichiToolStripMenuItem
        '
        Me.ServizioIncarichiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuADE_Incarichi_Servizio, Me.mnuADE_Incarichi_Associa, Me.mnuADE_Incarichi_Verifica})
        Me.ServizioIncarichiToolStripMenuItem.Name = "ServizioIncarichiToolStripMenuItem"
        Me.ServizioIncarichiToolStripMenuItem.Text = "Servizio incarichi"
        '
        'mnuADE_Incarichi_Servizio
        '
        Me.mnuADE_Incarichi_Servizio.Name = "mnuADE_Incarichi_Servizio"
        Me.mnuADE_Incarichi_Servizio.Text = "Attiva servizio"
        '
        'mnuADE_Incarichi_Associa
        '
        Me.mnuADE_Incarichi_Associa.Name = "mnuADE_Incarichi_Associa"
        Me.mnuADE_Incarichi_Associa.Text = "Associa condomini"
        '
        'mnuADE_Incarichi_Verifica
        '
        Me.mnuADE_Incarichi_Verifica.Name = "mnuADE_Incarichi_Verifica"
        Me.mnuADE_Incarichi_Verifica.Text = "Verifica condomini"
        '
        'ToolStripMenuItem67
        '
        Me.ToolStripMenuItem67.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuADE_CAFI_Servizio, Me.ToolStripMenuItem71, Me.mnuADE_CAFI_VisualizzaCassetto})
        Me.ToolStripMenuItem67.Name = "ToolStripMenuItem67"
        Me.ToolStripMenuItem67.Text = "Cassetto fiscale (ADE)"
        '
        'mnuADE_CAFI_Servizio
        '
        Me.mnuADE_CAFI_Servizio.Name = "mnuADE_CAFI_Servizio"
        Me.mnuADE_CAFI_Servizio.Text = "Attiva servizio"
        '
        'ToolStripMenuItem71
        '
        Me.ToolStripMenuItem71.Name = "ToolStripMenuItem71"
        '
        'mnuADE_CAFI_VisualizzaCassetto
        '
        Me.mnuADE_CAFI_VisualizzaCassetto.Name = "mnuADE_CAFI_VisualizzaCassetto"
        Me.mnuADE_CAFI_VisualizzaCassetto.Text = "Visualizza cassetto"
        '
        'ToolStripMenuItem72
        '
        Me.ToolStripMenuItem72.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuADE_EFATT_Servizio, Me.ToolStripSeparator11, Me.mnuADE_EFATT_Scarica, Me.ToolStripMenuItem73, Me.mnuADE_EFATT_VerificaStatoCondomini, Me.ToolStripMenuItem85, Me.mnuADE_EFATT_AssegnaIndirizzoTelematico, Me.mnuADE_EFATT_VisualizzaIndirizzoTelematico})
        Me.ToolStripMenuItem72.Name = "ToolStripMenuItem72"
        Me.ToolStripMenuItem72.Text = "Fatturazione elettronica (ADE)"
        '
        'mnuADE_EFATT_Servizio
        '
        Me.mnuADE_EFATT_Servizio.Name = "mnuADE_EFATT_Servizio"
        Me.mnuADE_EFATT_Servizio.Text = "Attiva servizio"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        '
        'mnuADE_EFATT_Scarica
        '
        Me.mnuADE_EFATT_Scarica.Name = "mnuADE_EFATT_Scarica"
        Me.mnuADE_EFATT_Scarica.Text = "Scarica"
        '
        'ToolStripMenuItem73
        '
        Me.ToolStripMenuItem73.Name = "ToolStripMenuItem73"
        '
        'mnuADE_EFATT_VerificaStatoCondomini
        '
        Me.mnuADE_EFATT_VerificaStatoCondomini.Name = "mnuADE_EFATT_VerificaStatoCondomini"
        Me.mnuADE_EFATT_VerificaStatoCondomini.Text = "Verifica stato condomini"
        '
        'ToolStripMenuItem85
        '
        Me.ToolStripMenuItem85.Name = "ToolStripMenuItem85"
        '
        'mnuADE_EFATT_AssegnaIndirizzoTelematico
        '
        Me.mnuADE_EFATT_AssegnaIndirizzoTelematico.Name = "mnuADE_EFATT_AssegnaIndirizzoTelematico"
        Me.mnuADE_EFATT_AssegnaIndirizzoTelematico.Text = "Assegna indirizzo telematico"
        '
        'mnuADE_EFATT_VisualizzaIndirizzoTelematico
        '
        Me.mnuADE_EFATT_VisualizzaIndirizzoTelematico.Name = "mnuADE_EFATT_VisualizzaIndirizzoTelematico"
        Me.mnuADE_EFATT_VisualizzaIndirizzoTelematico.Text = "Visualizza indirizzo telematico"
        '
        'mnuCassettoFiscale
        '
        Me.mnuCassettoFiscale.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCassettoFiscale_Informazioni, Me.ToolStripMenuItem56, Me.mnuCassettoFiscale_AttivaServizio, Me.mnuCassettoFiscale_Scarica, Me.mnuImportaCassettoFiscaleDaAdE})
        Me.mnuCassettoFiscale.Name = "mnuCassettoFiscale"
        Me.mnuCassettoFiscale.Text = "Cassetto fiscale"
        '
        'mnuCassettoFiscale_Informazioni
        '
        Me.mnuCassettoFiscale_Informazioni.Name = "mnuCassettoFiscale_Informazioni"
        Me.mnuCassettoFiscale_Informazioni.Text = "Informazioni"
        '
        'ToolStripMenuItem56
        '
        Me.ToolStripMenuItem56.Name = "ToolStripMenuItem56"
        '
        'mnuCassettoFiscale_AttivaServizio
        '
        Me.mnuCassettoFiscale_AttivaServizio.Name = "mnuCassettoFiscale_AttivaServizio"
        Me.mnuCassettoFiscale_AttivaServizio.Text = "Attiva servizio"
        '
        'mnuCassettoFiscale_Scarica
        '
        Me.mnuCassettoFiscale_Scarica.Name = "mnuCassettoFiscale_Scarica"
        Me.mnuCassettoFiscale_Scarica.Text = "Scarica"
        '
        'mnuImportaCassettoFiscaleDaAdE
        '
        Me.mnuImportaCassettoFiscaleDaAdE.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuImportaCassettoFiscaleDaAdE_Singolo, Me.mnuImportaCassettoFiscaleDaAdE_Multiplo})
        Me.mnuImportaCassettoFiscaleDaAdE.Name = "mnuImportaCassettoFiscaleDaAdE"
        Me.mnuImportaCassettoFiscaleDaAdE.Text = "Importa cassetto fiscale da AdE"
        Me.mnuImportaCassettoFiscaleDaAdE.Visible = False
        '
        'mnuImportaCassettoFiscaleDaAdE_Singolo
        '
        Me.mnuImportaCassettoFiscaleDaAdE_Singolo.Name = "mnuImportaCassettoFiscaleDaAdE_Singolo"
        Me.mnuImportaCassettoFiscaleDaAdE_Singolo.Text = "Singolo"
        '
        'mnuImportaCassettoFiscaleDaAdE_Multiplo
        '
        Me.mnuImportaCassettoFiscaleDaAdE_Multiplo.Name = "mnuImportaCassettoFiscaleDaAdE_Multiplo"
        Me.mnuImportaCassettoFiscaleDaAdE_Multiplo.Text = "Multiplo"
        '
        'mnuVerificaDatiCatastali
        '
        Me.mnuVerificaDatiCatastali.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVerificaDatiCatastali_Servizio, Me.ToolStripMenuItem79, Me.mnuVerificaDatiCatastali_Esegui})
        Me.mnuVerificaDatiCatastali.Name = "mnuVerificaDatiCatastali"
        Me.mnuVerificaDatiCatastali.Text = "Verifica dati catastali"
        '
        'mnuVerificaDatiCatastali_Servizio
        '
        Me.mnuVerificaDatiCatastali_Servizio.Name = "mnuVerificaDatiCatastali_Servizio"
        Me.mnuVerificaDatiCatastali_Servizio.Text = "Attiva servizio"
        '
        'ToolStripMenuItem79
        '
        Me.ToolStripMenuItem79.Name = "ToolStripMenuItem79"
        '
        'mnuVerificaDatiCatastali_Esegui
        '
        Me.mnuVerificaDatiCatastali_Esegui.Name = "mnuVerificaDatiCatastali_Esegui"
        Me.mnuVerificaDatiCatastali_Esegui.Text = "Esegui"
        '
        'PassaggioDiConsegneToolStripMenuItem
        '
        Me.PassaggioDiConsegneToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPassaggioConsegne_Esporta, Me.mnuPassaggioConsegne_Importa, Me.ToolStripMenuItem61, Me.mnuPassaggioConsegne_ModuloCessione, Me.ToolStripMenuItem64, Me.mnuPassaggioConsegne_ModuloAcquisizione})
        Me.PassaggioDiConsegneToolStripMenuItem.Name = "PassaggioDiConsegneToolStripMenuItem"
        Me.PassaggioDiConsegneToolStripMenuItem.Text = "Passaggio di consegne"
        '
        'mnuPassaggioConsegne_Esporta
        '
        Me.mnuPassaggioConsegne_Esporta.Name = "mnuPassaggioConsegne_Esporta"
        Me.mnuPassaggioConsegne_Esporta.Text = "Esporta"
        '
        'mnuPassaggioConsegne_Importa
        '
        Me.mnuPassaggioConsegne_Importa.Name = "mnuPassaggioConsegne_Importa"
        Me.mnuPassaggioConsegne_Importa.Text = "Importa"
        '
        'ToolStripMenuItem61
        '
        Me.ToolStripMenuItem61.Name = "ToolStripMenuItem61"
        '
        'mnuPassaggioConsegne_ModuloCessione
        '
        Me.mnuPassaggioConsegne_ModuloCessione.Name = "mnuPassaggioConsegne_ModuloCessione"
        Me.mnuPassaggioConsegne_ModuloCessione.Text = "Modulo cessione"
        '
        'ToolStripMenuItem64
        '
        Me.ToolStripMenuItem64.Name = "ToolStripMenuItem64"
        '
        'mnuPassaggioConsegne_ModuloAcquisizione
        '
        Me.mnuPassaggioConsegne_ModuloAcquisizione.Name = "mnuPassaggioConsegne_ModuloAcquisizione"
        Me.mnuPassaggioConsegne_ModuloAcquisizione.Text = "Modulo acquisizione"
        '
        'mnuServizi
        '
        Me.mnuServizi.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPannelloServiziOnline, Me.mnuLicenzaPannelloOnline, Me.mnuPannelloOnline, Me.ToolStripMenuItem32, Me.mnuInviaXMLCondomini, Me.ToolStripMenuItem83, Me.mnuStatoServiziTalleRio, Me.mnuResettaStatoServiziTalleRio, Me.mnuServizi_Sep1, Me.mnuGecoonline, Me.mnuServizioCompleanni, Me.ToolStripMenuItem86, Me.mnuServizioVMeet, Me.ToolStripMenuItem20, Me.mnuServizioTBoard, Me.mnuServizioCondominio360, Me.mnuServizioCondominio360NQT, Me.mnuServizioPrivacyPlus})
        Me.mnuServizi.Name = "mnuServizi"
        Me.mnuServizi.Text = "Ser&vizi"
        '
        'mnuPannelloServiziOnline
        '
        Me.mnuPannelloServiziOnline.Name = "mnuPannelloServiziOnline"
        Me.mnuPannelloServiziOnline.Text = "Pannello servizi online"
        '
        'mnuLicenzaPannelloOnline
        '
        Me.mnuLicenzaPannelloOnline.Name = "mnuLicenzaPannelloOnline"
        Me.mnuLicenzaPannelloOnline.Text = "Licenza: pannello online"
        '
        'mnuPannelloOnline
        '
        Me.mnuPannelloOnline.Name = "mnuPannelloOnline"
        Me.mnuPannelloOnline.Text = "Pannello online"
        '
        'ToolStripMenuItem32
        '
        Me.ToolStripMenuItem32.Name = "ToolStripMenuItem32"
        '
        'mnuInviaXMLCondomini
        '
        Me.mnuInviaXMLCondomini.Name = "mnuInviaXMLCondomini"
        Me.mnuInviaXMLCondomini.Text = "Invia XML condomini"
        '
        'ToolStripMenuItem83
        '
        Me.ToolStripMenuItem83.Name = "ToolStripMenuItem83"
        '
        'mnuStatoServiziTalleRio
        '
        Me.mnuStatoServiziTalleRio.Name = "mnuStatoServiziTalleRio"
        Me.mnuStatoServiziTalleRio.Text = "Stato servizi TalleRio"
        '
        'mnuResettaStatoServiziTalleRio
        '
        Me.mnuResettaStatoServiziTalleRio.Name = "mnuResettaStatoServiziTalleRio"
        Me.mnuResettaStatoServiziTalleRio.Text = "Resetta stato servizi TalleRio"
        '
        'mnuServizi_Sep1
        '
        Me.mnuServizi_Sep1.Name = "mnuServizi_Sep1"
        '
        'mnuGecoonline
        '
        Me.mnuGecoonline.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGecoonline_InviaRicevi, Me.mnuGecoonline_Ricevi, Me.mnuGecoonline_Sep1, Me.mnuGecoonline_AccountOnline, Me.mnuGecoonline_EntraComeAmministratore, Me.mnuGecoonline_Notizie, Me.mnuGecoonline_Documenti, Me.mnuGecoonline_Sep2, Me.mnuGecoonline_ImportaNotizieDaVecchioSito, Me.mnuGecoonline_ImportaDocumentiDaVecchioSito, Me.mnuGecoonline_Sep3, Me.mnuGecoonline_OpzioniProgramma, Me.mnuGecoonline_Informazioni, Me.mnuGecoonline_Licenza})
        Me.mnuGecoonline.Name = "mnuGecoonline"
        Me.mnuGecoonline.Text = "Gecoonline"
        '
        'mnuGecoonline_InviaRicevi
        '
        Me.mnuGecoonline_InviaRicevi.Name = "mnuGecoonline_InviaRicevi"
        Me.mnuGecoonline_InviaRicevi.Text = "Invia e ricevi"
        '
        'mnuGecoonline_Ricevi
        '
        Me.mnuGecoonline_Ricevi.Name = "mnuGecoonline_Ricevi"
        Me.mnuGecoonline_Ricevi.Text = "Ricevi"
        '
        'mnuGecoonline_Sep1
        '
        Me.mnuGecoonline_Sep1.Name = "mnuGecoonline_Sep1"
        '
        'mnuGecoonline_AccountOnline
        '
        Me.mnuGecoonline_AccountOnline.Name = "mnuGecoonline_AccountOnline"
        Me.mnuGecoonline_AccountOnline.Text = "Account online"
        '
        'mnuGecoonline_EntraComeAmministratore
        '
        Me.mnuGecoonline_EntraComeAmministratore.Name = "mnuGecoonline_EntraComeAmministratore"
        Me.mnuGecoonline_EntraComeAmministratore.Text = "Entra come amministratore"
        '
        'mnuGecoonline_Notizie
        '
        Me.mnuGecoonline_Notizie.Name = "mnuGecoonline_Notizie"
        Me.mnuGecoonline_Notizie.Text = "Notizie"
        '
        'mnuGecoonline_Documenti
        '
        Me.mnuGecoonline_Documenti.Name = "mnuGecoonline_Documenti"
        Me.mnuGecoonline_Documenti.Text = "Documenti"
        '
        'mnuGecoonline_Sep2
        '
        Me.mnuGecoonline_Sep2.Name = "mnuGecoonline_Sep2"
        '
        'mnuGecoonline_ImportaNotizieDaVecchioSito
        '
        Me.mnuGecoonline_ImportaNotizieDaVecchioSito.Name = "mnuGecoonline_ImportaNotizieDaVecchioSito"
        Me.mnuGecoonline_ImportaNotizieDaVecchioSito.Text = "Importa notizie da vecchio sito"
        '
        'mnuGecoonline_ImportaDocumentiDaVecchioSito
        '
        Me.mnuGecoonline_ImportaDocumentiDaVecchioSito.Name = "mnuGecoonline_ImportaDocumentiDaVecchioSito"
        Me.mnuGecoonline_ImportaDocumentiDaVecchioSito.Text = "Importa documenti da vecchio sito"
        '
        'mnuGecoonline_Sep3
        '
        Me.mnuGecoonline_Sep3.Name = "mnuGecoonline_Sep3"
        '
        'mnuGecoonline_OpzioniProgramma
        '
        Me.mnuGecoonline_OpzioniProgramma.Name = "mnuGecoonline_OpzioniProgramma"
        Me.mnuGecoonline_OpzioniProgramma.Text = "Opzioni programma"
        '
        'mnuGecoonline_Informazioni
        '
        Me.mnuGecoonline_Informazioni.Name = "mnuGecoonline_Informazioni"
        Me.mnuGecoonline_Informazioni.Text = "Informazioni"
        '
        'mnuGecoonline_Licenza
        '
        Me.mnuGecoonline_Licenza.Name = "mnuGecoonline_Licenza"
        Me.mnuGecoonline_Licenza.Text = "Licenza"
        '
        'mnuServizioCompleanni
        '
        Me.mnuServizioCompleanni.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuServizioCompleanni_Attiva, Me.mnuServizioCompleanni_Informazioni, Me.ToolStripMenuItem76, Me.mnuServizioCompleanni_Configurazione})
        Me.mnuServizioCompleanni.Name = "mnuServizioCompleanni"
        Me.mnuServizioCompleanni.Text = "Servizio compleanni"
        '
        'mnuServizioCompleanni_Attiva
        '
        Me.mnuServizioCompleanni_Attiva.Name = "mnuServizioCompleanni_Attiva"
        Me.mnuServizioCompleanni_Attiva.Text = "Attiva"
        '
        'mnuServizioCompleanni_Informazioni
        '
        Me.mnuServizioCompleanni_Informazioni.Name = "mnuServizioCompleanni_Informazioni"
        Me.mnuServizioCompleanni_Informazioni.Text = "Informazioni"
        '
        'ToolStripMenuItem76
        '
        Me.ToolStripMenuItem76.Name = "ToolStripMenuItem76"
        '
        'mnuServizioCompleanni_Configurazione
        '
        Me.mnuServizioCompleanni_Configurazione.Name = "mnuServizioCompleanni_Configurazione"
        Me.mnuServizioCompleanni_Configurazione.Text = "Configurazione"
        '
        'ToolStripMenuItem86
        '
        Me.ToolStripMenuItem86.Name = "ToolStripMenuItem86"
        '
        'mnuServizioVMeet
        '
        Me.mnuServizioVMeet.Name = "mnuServizioVMeet"
        Me.mnuServizioVMeet.Text = "Servizio VMeet"
        '
        'ToolStripMenuItem20
        '
        Me.ToolStripMenuItem20.Name = "ToolStripMenuItem20"
        '
        'mnuServizioTBoard
        '
        Me.mnuServizioTBoard.Name = "mnuServizioTBoard"
        Me.mnuServizioTBoard.Text = "Servizio TBoard"
        '
        'mnuServizioCondominio360
        '
        Me.mnuServizioCondominio360.Name = "mnuServizioCondominio360"
        Me.mnuServizioCondominio360.Text = "Servizio Condominio 360"
        '
        'mnuServizioCondominio360NQT
        '
        Me.mnuServizioCondominio360NQT.Name = "mnuServizioCondominio360NQT"
        Me.mnuServizioCondominio360NQT.Text = "Servizio Condominio 360 NQT"
        '
        'mnuServizioPrivacyPlus
        '
        Me.mnuServizioPrivacyPlus.Name = "mnuServizioPrivacyPlus"
        Me.mnuServizioPrivacyPlus.Text = "Servizio Privacy Plus"
        '
        'mnuConfigurazione
        '
        Me.mnuConfigurazione.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpzioniProgramma, Me.mnuUtenti, Me.mnuGruppi, Me.mnuUtenteCorrente, Me.mnuAgenda_ImpostazioniUtente, Me.mnuAgendaImpostazioniScadenze, Me.mnuSmartcard, Me.mnuEccezioni, Me.mnuConfigurazione_Sep1, Me.mnuBackupDati, Me.mnuBackupDati_FileTesto, Me.mnuRipristinoDati, Me.mnuRipristinoDati_FileTesto, Me.mnuBackup_Impostazioni, Me.ToolStripSeparator9, Me.mnuServizioBackupOnline, Me.mnuConfigurazione_Sep2, Me.mnuDatabase, Me.mnuCSV, Me.mnuImportaDati, Me.mnuConfigurazione_Sep3, Me.mnuCodiceLicenza, Me.mnuAnagraficaLicenza, Me.ToolStripMenuItem66, Me.mnuServiziAggiuntivi})
        Me.mnuConfigurazione.Name = "mnuConfigurazione"
        Me.mnuConfigurazione.Text = "C&onfigurazione"
        '
        'mnuOpzioniProgramma
        '
        Me.mnuOpzioniProgramma.Name = "mnuOpzioniProgramma"
        Me.mnuOpzioniProgramma.Text = "Opzioni programma"
        '
        'mnuUtenti
        '
        Me.mnuUtenti.Name = "mnuUtenti"
        Me.mnuUtenti.Text = "Utenti"
        '
        'mnuGruppi
        '
        Me.mnuGruppi.Name = "mnuGruppi"
        Me.mnuGruppi.Text = "Gruppi"
        '
        'mnuUtenteCorrente
        '
        Me.mnuUtenteCorrente.Name = "mnuUtenteCorrente"
        Me.mnuUtenteCorrente.Text = "Utente corrente"
        '
        'mnuAgenda_ImpostazioniUtente
        '
        Me.mnuAgenda_ImpostazioniUtente.Name = "mnuAgenda_ImpostazioniUtente"
        Me.mnuAgenda_ImpostazioniUtente.Text = "Agenda: impostazioni utente"
        '
        'mnuAgendaImpostazioniScadenze
        '
        Me.mnuAgendaImpostazioniScadenze.Name = "mnuAgendaImpostazioniScadenze"
        Me.mnuAgendaImpostazioniScadenze.Text = "Agenda: impostazioni scadenze"
        '
        'mnuSmartcard
        '
        Me.mnuSmartcard.Name = "mnuSmartcard"
        Me.mnuSmartcard.Text = "Smartcard"
        '
        'mnuEccezioni
        '
        Me.mnuEccezioni.Name = "mnuEccezioni"
        Me.mnuEccezioni.Text = "Eccezioni"
        '
        'mnuConfigurazione_Sep1
        '
        Me.mnuConfigurazione_Sep1.Name = "mnuConfigurazione_Sep1"
        '
        'mnuBackupDati
        '
        Me.mnuBackupDati.Name = "mnuBackupDati"
        Me.mnuBackupDati.Text = "Backup dati"
        '
        'mnuBackupDati_FileTesto
        '
        Me.mnuBackupDati_FileTesto.Name = "mnuBackupDati_FileTesto"
        Me.mnuBackupDati_FileTesto.Text = "Backup dati su file di testo"
        Me.mnuBackupDati_FileTesto.Visible = False
        '
        'mnuRipristinoDati
        '
        Me.mnuRipristinoDati.Name = "mnuRipristinoDati"
        Me.mnuRipristinoDati.Text = "Ripristino dati"
        '
        'mnuRipristinoDati_FileTesto
        '
        Me.mnuRipristinoDati_FileTesto.Name = "mnuRipristinoDati_FileTesto"
        Me.mnuRipristinoDati_FileTesto.Text = "Ripristino dati da file di testo"
        '
        'mnuBackup_Impostazioni
        '
        Me.mnuBackup_Impostazioni.Name = "mnuBackup_Impostazioni"
        Me.mnuBackup_Impostazioni.Text = "Impostazioni backup"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        '
        'mnuServizioBackupOnline
        '
        Me.mnuServizioBackupOnline.Name = "mnuServizioBackupOnline"
        Me.mnuServizioBackupOnline.Text = "Servizio backup online"
        '
        'mnuConfigurazione_Sep2
        '
        Me.mnuConfigurazione_Sep2.Name = "mnuConfigurazione_Sep2"
        '
        'mnuDatabase
        '
        Me.mnuDatabase.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDatabase_Parametri, Me.mnuDatabase_AbilitaConnessioni, Me.mnuDatabase_Sep1, Me.mnuDB_EsportaXML, Me.mnuDB_ImportaXML})
        Me.mnuDatabase.Name = "mnuDatabase"
        Me.mnuDatabase.Text = "Database"
        '
        'mnuDatabase_Parametri
        '
        Me.mnuDatabase_Parametri.Name = "mnuDatabase_Parametri"
        Me.mnuDatabase_Parametri.Text = "Parametri"
        '
        'mnuDatabase_AbilitaConnessioni
        '
        Me.mnuDatabase_AbilitaConnessioni.Name = "mnuDatabase_AbilitaConnessioni"
        Me.mnuDatabase_AbilitaConnessioni.Text = "Abilita connessioni"
        '
        'mnuDatabase_Sep1
        '
        Me.mnuDatabase_Sep1.Name = "mnuDatabase_Sep1"
        '
        'mnuDB_EsportaXML
        '
        Me.mnuDB_EsportaXML.Name = "mnuDB_EsportaXML"
        Me.mnuDB_EsportaXML.Text = "Esporta XML"
        '
        'mnuDB_ImportaXML
        '
        Me.mnuDB_ImportaXML.Name = "mnuDB_ImportaXML"
        Me.mnuDB_ImportaXML.Text = "Importa XML"
        '
        'mnuCSV
        '
        Me.mnuCSV.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCSV_InformazioniImportazione, Me.mnuCSV_Sep1, Me.mnuCSV_ImportaCondomini, Me.mnuCSV_ImportaFatture, Me.mnuCVS_ImportaAnagraficheGeneriche})
        Me.mnuCSV.Name = "mnuCSV"
        Me.mnuCSV.Text = "CSV"
        '
        'mnuCSV_InformazioniImportazione
        '
        Me.mnuCSV_InformazioniImportazione.Name = "mnuCSV_InformazioniImportazione"
        Me.mnuCSV_InformazioniImportazione.Text = "Informazioni importazione"
        '
        'mnuCSV_Sep1
        '
        Me.mnuCSV_Sep1.Name = "mnuCSV_Sep1"
        '
        'mnuCSV_ImportaCondomini
        '
        Me.mnuCSV_ImportaCondomini.Name = "mnuCSV_ImportaCondomini"
        Me.mnuCSV_ImportaCondomini.Text = "Importa condomini"
        '
        'mnuCSV_ImportaFatture
        '
        Me.mnuCSV_ImportaFatture.Name = "mnuCSV_ImportaFatture"
        Me.mnuCSV_ImportaFatture.Text = "Importa fatture"
        '
        'mnuCVS_ImportaAnagraficheGeneriche
        '
        Me.mnuCVS_ImportaAnagraficheGeneriche.Name = "mnuCVS_ImportaAnagraficheGeneriche"
        Me.mnuCVS_ImportaAnagraficheGeneriche.Text = "Importa anagrafiche generiche"
        '
        'mnuImportaDati
        '
        Me.mnuImportaDati.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuImportaPIGC, Me.mnuImportaMunifex, Me.mnuImportaSfera, Me.ToolStripMenuItem33, Me.cmdImportaCityUp, Me.cmdImportaCityCloud, Me.ToolStripMenuItem22, Me.mnuImportaBuffetti_ElaboraSQL, Me.mnuImportaBuffetti_DaCSV, Me.ToolStripMenuItem74, Me.mnuImportaBuffetti_EsportaSQL, Me.mnuImportaGestionaleCondominioCloud, Me.ToolStripMenuItem75, Me.mnuImportaCSV_CondominioSicuro})
        Me.mnuImportaDati.Name = "mnuImportaDati"
        Me.mnuImportaDati.Text = "Importa dati"
        '
        'mnuImportaPIGC
        '
        Me.mnuImportaPIGC.Name = "mnuImportaPIGC"
        Me.mnuImportaPIGC.Text = "Importa PIGC"
        Me.mnuImportaPIGC.Visible = False
        '
        'mnuImportaMunifex
        '
        Me.mnuImportaMunifex.Name = "mnuImportaMunifex"
        Me.mnuImportaMunifex.Text = "Importa Munifex"
        Me.mnuImportaMunifex.Visible = False
        '
        'mnuImportaSfera
        '
        Me.mnuImportaSfera.Name = "mnuImportaSfera"
        Me.mnuImportaSfera.Text = "Importa Sfera"
        '
        'ToolStripMenuItem33
        '
        Me.ToolStripMenuItem33.Name = "ToolStripMenuItem33"
        '
        'cmdImportaCityUp
        '
        Me.cmdImportaCityUp.Name = "cmdImportaCityUp"
        Me.cmdImportaCityUp.Text = "Importa CityUp"
        '
        'cmdImportaCityCloud
        '
        Me.cmdImportaCityCloud.Name = "cmdImportaCityCloud"
        Me.cmdImportaCityCloud.Text = "Importa CityCloud"
        '
        'ToolStripMenuItem22
        '
        Me.ToolStripMenuItem22.Name = "ToolStripMenuItem22"
        '
        'mnuImportaBuffetti_ElaboraSQL
        '
        Me.mnuImportaBuffetti_ElaboraSQL.Name = "mnuImportaBuffetti_ElaboraSQL"
        Me.mnuImportaBuffetti_ElaboraSQL.Text = "Importa Buffetti: elabora SQL"
        '
        'mnuImportaBuffetti_DaCSV
        '
        Me.mnuImportaBuffetti_DaCSV.Name = "mnuImportaBuffetti_DaCSV"
        Me.mnuImportaBuffetti_DaCSV.Text = "Importa Buffetti: da CSV"
        Me.mnuImportaBuffetti_DaCSV.Visible = False
        '
        'ToolStripMenuItem74
        '
        Me.ToolStripMenuItem74.Name = "ToolStripMenuItem74"
        '
        'mnuImportaBuffetti_EsportaSQL
        '
        Me.mnuImportaBuffetti_EsportaSQL.Name = "mnuImportaBuffetti_EsportaSQL"
        Me.mnuImportaBuffetti_EsportaSQL.Text = "Importa Buffetti: esporta SQL"
        '
        'mnuImportaGestionaleCondominioCloud
        '
        Me.mnuImportaGestionaleCondominioCloud.Name = "mnuImportaGestionaleCondominioCloud"
        Me.mnuImportaGestionaleCondominioCloud.Text = "Importa Gestionale Condominio Cloud"
        '
        'ToolStripMenuItem75
        '
        Me.ToolStripMenuItem75.Name = "ToolStripMenuItem75"
        '
        'mnuImportaCSV_CondominioSicuro
        '
        Me.mnuImportaCSV_CondominioSicuro.Name = "mnuImportaCSV_CondominioSicuro"
        Me.mnuImportaCSV_CondominioSicuro.Text = "Importa CSV Condominio Sicuro"
        '
        'mnuConfigurazione_Sep3
        '
        Me.mnuConfigurazione_Sep3.Name = "mnuConfigurazione_Sep3"
        '
        'mnuCodiceLicenza
        '
        Me.mnuCodiceLicenza.Name = "mnuCodiceLicenza"
        Me.mnuCodiceLicenza.Text = "Codice licenza"
        '
        'mnuAnagraficaLicenza
        '
        Me.mnuAnagraficaLicenza.Name = "mnuAnagraficaLicenza"
        Me.mnuAnagraficaLicenza.Text = "Anagrafica licenza"
        '
        'ToolStripMenuItem66
        '
        Me.ToolStripMenuItem66.Name = "ToolStripMenuItem66"
        '
        'mnuServiziAggiuntivi
        '
        Me.mnuServiziAggiuntivi.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDeblattizzazione, Me.mnuDeformicazione, Me.mnuDerattizzazione, Me.mnuDisinfestazioneZanzare, Me.mnuServiziAggiuntivi_Sep1, Me.mnuServiziAggiuntivi_Listino})
        Me.mnuServiziAggiuntivi.Name = "mnuServiziAggiuntivi"
        Me.mnuServiziAggiuntivi.Text = "Servizi aggiuntivi"
        '
        'mnuDeblattizzazione
        '
        Me.mnuDeblattizzazione.Name = "mnuDeblattizzazione"
        Me.mnuDeblattizzazione.Text = "Deblattizzazione"
        '
        'mnuDeformicazione
        '
        Me.mnuDeformicazione.Name = "mnuDeformicazione"
        Me.mnuDeformicazione.Text = "Deformicazione"
        '
        'mnuDerattizzazione
        '
        Me.mnuDerattizzazione.Name = "mnuDerattizzazione"
        Me.mnuDerattizzazione.Text = "Derattizzazione"
        '
        'mnuDisinfestazioneZanzare
        '
        Me.mnuDisinfestazioneZanzare.Name = "mnuDisinfestazioneZanzare"
        Me.mnuDisinfestazioneZanzare.Text = "Disinfestazione zanzare"
        '
        'mnuServiziAggiuntivi_Sep1
        '
        Me.mnuServiziAggiuntivi_Sep1.Name = "mnuServiziAggiuntivi_Sep1"
        '
        'mnuServiziAggiuntivi_Listino
        '
        Me.mnuServiziAggiuntivi_Listino.Name = "mnuServiziAggiuntivi_Listino"
        Me.mnuServiziAggiuntivi_Listino.Text = "Listino"
        '
        'WindowsMenu
        '
        Me.WindowsMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuChiudiTutteFinestre, Me.mnuFinestre_Sep1})
        Me.WindowsMenu.Name = "WindowsMenu"
        Me.WindowsMenu.Text = "F&inestre"
        '
        'mnuChiudiTutteFinestre
        '
        Me.mnuChiudiTutteFinestre.Name = "mnuChiudiTutteFinestre"
        Me.mnuChiudiTutteFinestre.Text = "Chiudi tutte le finestre"
        '
        'mnuFinestre_Sep1
        '
        Me.mnuFinestre_Sep1.Name = "mnuFinestre_Sep1"
        '
        'mnuGuida
        '
        Me.mnuGuida.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAssistenza, Me.mnuDebug})
        Me.mnuGuida.Name = "mnuGuida"
        Me.mnuGuida.Text = "&Guida"
        '
        'mnuAssistenza
        '
        Me.mnuAssistenza.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSchermataAssistenza, Me.mnuTicket, Me.mnuSmartSupportDylog_MenuAssistenza, Me.mnuAssistenzaSep1, Me.ToolStripMenuItem81, Me.mnuYouTube, Me.mnuSitoBignamino, Me.mnuBignaminoSpotify, Me.ToolStripMenuItem10, Me.mnuManualiDiConfigurazione})
        Me.mnuAssistenza.Name = "mnuAssistenza"
        Me.mnuAssistenza.Text = "Assistenza"
        '
        'mnuSchermataAssistenza
        '
        Me.mnuSchermataAssistenza.Name = "mnuSchermataAssistenza"
        Me.mnuSchermataAssistenza.Text = "Schermata assistenza"
        '
        'mnuTicket
        '
        Me.mnuTicket.Name = "mnuTicket"
        Me.mnuTicket.Text = "Ticket"
        '
        'mnuSmartSupportDylog_MenuAssistenza
        '
        Me.mnuSmartSupportDylog_MenuAssistenza.Name = "mnuSmartSupportDylog_MenuAssistenza"
        Me.mnuSmartSupportDylog_MenuAssistenza.Text = "Smart support"
        Me.mnuSmartSupportDylog_MenuAssistenza.Visible = False
        '
        'mnuAssistenzaSep1
        '
        Me.mnuAssistenzaSep1.Name = "mnuAssistenzaSep1"
        Me.mnuAssistenzaSep1.Visible = False
        '
        'ToolStripMenuItem81
        '
        Me.ToolStripMenuItem81.Name = "ToolStripMenuItem81"
        '
        'mnuYouTube
        '
        Me.mnuYouTube.Name = "mnuYouTube"
        Me.mnuYouTube.Text = "YouTube"
        '
        'mnuSitoBignamino
        '
        Me.mnuSitoBignamino.Name = "mnuSitoBignamino"
        Me.mnuSitoBignamino.Text = "Sito Bignamino"
        '
        'mnuBignaminoSpotify
        '
        Me.mnuBignaminoSpotify.Name = "mnuBignaminoSpotify"
        Me.mnuBignaminoSpotify.Text = "Bignamino su Spotify"
        '
        'ToolStripMenuItem10
        '
        Me.ToolStripMenuItem10.Name = "ToolStripMenuItem10"
        '
        'mnuManualiDiConfigurazione
        '
        Me.mnuManualiDiConfigurazione.Name = "mnuManualiDiConfigurazione"
        Me.mnuManualiDiConfigurazione.Text = "Manuali di configurazione"
        '
        'mnuDebug
        '
        Me.mnuDebug.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStatoDebug, Me.mnuStatoLogCache, Me.mnuScriviLogCache, Me.ToolStripMenuItem77, Me.mnuPulisciLog, Me.mnuCaricaOggetto, Me.mnuLogDB, Me.mnuDebug_Sep1, Me.mnuFix_PannelloControllo, Me.mnuFixStruttura_TutteLeClassi, Me.mnuFixStruttura_SingolaClasse, Me.mnuFixPatch})
        Me.mnuDebug.Name = "mnuDebug"
        Me.mnuDebug.Text = "Debug"
        '
        'mnuStatoDebug
        '
        Me.mnuStatoDebug.Name = "mnuStatoDebug"
        Me.mnuStatoDebug.Text = "Stato debug"
        '
        'mnuStatoLogCache
        '
        Me.mnuStatoLogCache.Name = "mnuStatoLogCache"
        Me.mnuStatoLogCache.Text = "Stato log cache"
        '
        'mnuScriviLogCache
        '
        Me.mnuScriviLogCache.Name = "mnuScriviLogCache"
        Me.mnuScriviLogCache.Text = "Scrivi log cache"
        '
        'ToolStripMenuItem77
        '
        Me.ToolStripMenuItem77.Name = "ToolStripMenuItem77"
        '
        'mnuPulisciLog
        '
        Me.mnuPulisciLog.Name = "mnuPulisciLog"
        Me.mnuPulisciLog.Text = "Pulisci log"
        '
        'mnuCaricaOggetto
        '
        Me.mnuCaricaOggetto.Name = "mnuCaricaOggetto"
        Me.mnuCaricaOggetto.Text = "Carica oggetto"
        '
        'mnuLogDB
        '
        Me.mnuLogDB.Name = "mnuLogDB"
        Me.mnuLogDB.Text = "Log DB"
        '
        'mnuDebug_Sep1
        '
        Me.mnuDebug_Sep1.Name = "mnuDebug_Sep1"
        '
        'mnuFix_PannelloControllo
        '
        Me.mnuFix_PannelloControllo.Name = "mnuFix_PannelloControllo"
        Me.mnuFix_PannelloControllo.Text = "Fix: pannello di controllo"
        '
        'mnuFixStruttura_TutteLeClassi
        '
        Me.mnuFixStruttura_TutteLeClassi.Name = "mnuFixStruttura_TutteLeClassi"
        Me.mnuFixStruttura_TutteLeClassi.Text = "Fix struttura: tutte le classi"
        '
        'mnuFixStruttura_SingolaClasse
        '
        Me.mnuFixStruttura_SingolaClasse.Name = "mnuFixStruttura_SingolaClasse"
        Me.mnuFixStruttura_SingolaClasse.Text = "Fix struttura: singola classe"
        '
        'mnuFixPatch
        '
        Me.mnuFixPatch.Name = "mnuFixPatch"
        Me.mnuFixPatch.Text = "Fix patch"
        Me.mnuFixPatch.Visible = False
        '
        'tbrCondomini
        '
        Me.tbrCondomini.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbrCondomini.Name = "tbrCondomini"
        Me.tbrCondomini.Text = "Condomini"
        Me.tbrCondomini.ToolTipText = "Condomini"
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton4.Name = "ToolStripButton4"
        Me.ToolStripButton4.Text = "Anagrafiche"
        Me.ToolStripButton4.ToolTipText = "Anagrafiche"
        '
        'ToolStripButton8
        '
        Me.ToolStripButton8.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton8.Name = "ToolStripButton8"
        Me.ToolStripButton8.Text = "Unità immobiliari"
        Me.ToolStripButton8.ToolTipText = "Unità immobiliari"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Text = "Esercizi"
        Me.ToolStripButton1.ToolTipText = "Esercizi"
        '
        'ToolStripButton9
        '
        Me.ToolStripButton9.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton9.Name = "ToolStripButton9"
        Me.ToolStripButton9.Text = "Piano dei conti"
        Me.ToolStripButton9.ToolTipText = "Piano dei conti"
        '
        'ToolStripButton6
        '
        Me.ToolStripButton6.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton6.Name = "ToolStripButton6"
        Me.ToolStripButton6.Text = "Tabelle millesimali"
        Me.ToolStripButton6.ToolTipText = "Tabelle millesimali"
        '
        'tlsMain_Sep1
        '
        Me.tlsMain_Sep1.Name = "tlsMain_Sep1"
        '
        'tbrRegistrazioniContabiliRendiconto
        '
        Me.tbrRegistrazioniContabiliRendiconto.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbrRegistrazioniContabiliRendiconto.Name = "tbrRegistrazioniContabiliRendiconto"
        Me.tbrRegistrazioniContabiliRendiconto.Text = "Registrazioni"
        Me.tbrRegistrazioniContabiliRendiconto.ToolTipText = "Registrazioni"
        '
        'tbrRegistrazioniContabiliIncassi
        '
        Me.tbrRegistrazioniContabiliIncassi.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbrRegistrazioniContabiliIncassi.Name = "tbrRegistrazioniContabiliIncassi"
        Me.tbrRegistrazioniContabiliIncassi.Text = "Incassi"
        Me.tbrRegistrazioniContabiliIncassi.ToolTipText = "Incassi"
        '
        'cmdRegistroContabilità
        '
        Me.cmdRegistroContabilità.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdRegistroContabilità.Name = "cmdRegistroContabilità"
        Me.cmdRegistroContabilità.Text = "Registro"
        Me.cmdRegistroContabilità.ToolTipText = "Registro"
        '
        'cmdConsuntivo
        '
        Me.cmdConsuntivo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdConsuntivo.Name = "cmdConsuntivo"
        Me.cmdConsuntivo.Text = "Consuntivo"
        Me.cmdConsuntivo.ToolTipText = "Consuntivo"
        '
        'cmdGruppiRate
        '
        Me.cmdGruppiRate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdGruppiRate.Name = "cmdGruppiRate"
        Me.cmdGruppiRate.Text = "Rate"
        Me.cmdGruppiRate.ToolTipText = "Rate"
        '
        'cmdSituazionePersonale
        '
        Me.cmdSituazionePersonale.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdSituazionePersonale.Name = "cmdSituazionePersonale"
        Me.cmdSituazionePersonale.Text = "Situazione personale"
        Me.cmdSituazionePersonale.ToolTipText = "Situazione personale"
        '
        'cmdSituazioneMorosi
        '
        Me.cmdSituazioneMorosi.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdSituazioneMorosi.Name = "cmdSituazioneMorosi"
        Me.cmdSituazioneMorosi.Text = "Morosi"
        Me.cmdSituazioneMorosi.ToolTipText = "Morosi"
        '
        'cmdResidui
        '
        Me.cmdResidui.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdResidui.Name = "cmdResidui"
        Me.cmdResidui.Text = "Residui"
        Me.cmdResidui.ToolTipText = "Residui"
        '
        'cmdPatrimoniale
        '
        Me.cmdPatrimoniale.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdPatrimoniale.Name = "cmdPatrimoniale"
        Me.cmdPatrimoniale.Text = "Patrimoniale"
        Me.cmdPatrimoniale.ToolTipText = "Patrimoniale"
        '
        'cmdFattureStudio
        '
        Me.cmdFattureStudio.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdFattureStudio.Name = "cmdFattureStudio"
        Me.cmdFattureStudio.Text = "Fatture di studio"
        Me.cmdFattureStudio.ToolTipText = "Fatture di studio"
        '
        'tlsMain_Sep2
        '
        Me.tlsMain_Sep2.Name = "tlsMain_Sep2"
        '
        'tbrSchedeLavori
        '
        Me.tbrSchedeLavori.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tbrSchedeLavori.Name = "tbrSchedeLavori"
        Me.tbrSchedeLavori.Text = "Schede lavori"
        Me.tbrSchedeLavori.ToolTipText = "Schede lavori"
        '
        'cmdAgenda
        '
        Me.cmdAgenda.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdAgenda.Name = "cmdAgenda"
        Me.cmdAgenda.Text = "Agenda"
        Me.cmdAgenda.ToolTipText = "Agenda"
        '
        'cmdGecoonline_Ricevi
        '
        Me.cmdGecoonline_Ricevi.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdGecoonline_Ricevi.Name = "cmdGecoonline_Ricevi"
        Me.cmdGecoonline_Ricevi.Text = "Ricevi"
        Me.cmdGecoonline_Ricevi.ToolTipText = "Ricevi"
        '
        'cmdGeCoonline_InviaRicevi
        '
        Me.cmdGeCoonline_InviaRicevi.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdGeCoonline_InviaRicevi.Name = "cmdGeCoonline_InviaRicevi"
        Me.cmdGeCoonline_InviaRicevi.Text = "Invia e ricevi"
        Me.cmdGeCoonline_InviaRicevi.ToolTipText = "Invia e ricevi"
        '
        'cmdIAF
        '
        Me.cmdIAF.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdIAF.Name = "cmdIAF"
        Me.cmdIAF.Text = "Scarica fatture"
        Me.cmdIAF.ToolTipText = "Scarica fatture"
        '
        'cmdIAF_ADE
        '
        Me.cmdIAF_ADE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdIAF_ADE.Name = "cmdIAF_ADE"
        Me.cmdIAF_ADE.Text = "Scarica fatture (ADE)"
        Me.cmdIAF_ADE.ToolTipText = "Scarica fatture (ADE)"
        '
        'cmdIAF_DALRINIX
        '
        Me.cmdIAF_DALRINIX.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdIAF_DALRINIX.Name = "cmdIAF_DALRINIX"
        Me.cmdIAF_DALRINIX.Text = "Download automatico fatture (SDI)"
        Me.cmdIAF_DALRINIX.ToolTipText = "Download automatico fatture (SDI)"
        '
        'cmdScaricaEnergrid
        '
        Me.cmdScaricaEnergrid.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdScaricaEnergrid.Name = "cmdScaricaEnergrid"
        Me.cmdScaricaEnergrid.Text = "Scarica Energrid"
        Me.cmdScaricaEnergrid.ToolTipText = "Scarica Energrid"
        '
        'cmdModelliAvvisi
        '
        Me.cmdModelliAvvisi.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdModelliAvvisi.Name = "cmdModelliAvvisi"
        Me.cmdModelliAvvisi.Text = "Modelli avvisi"
        Me.cmdModelliAvvisi.ToolTipText = "Modelli avvisi"
        Me.cmdModelliAvvisi.Visible = False
        '
        'tlsMain_Sep3
        '
        Me.tlsMain_Sep3.Name = "tlsMain_Sep3"
        '
        'lblCondominio
        '
        Me.lblCondominio.Name = "lblCondominio"
        Me.lblCondominio.Text = "Nessun condominio"
        '
        'txtCodiceCondominio
        '
        Me.txtCodiceCondominio.Name = "txtCodiceCondominio"
        Me.txtCodiceCondominio.Size = New System.Drawing.Size(80, 23)
        '
        'cmdCondominioDefault
        '
        Me.cmdCondominioDefault.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdCondominioDefault.Name = "cmdCondominioDefault"
        Me.cmdCondominioDefault.Text = "Condominio default"
        Me.cmdCondominioDefault.ToolTipText = "Condominio default"
        '
        'cmdResetCondominioDefault
        '
        Me.cmdResetCondominioDefault.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdResetCondominioDefault.Name = "cmdResetCondominioDefault"
        Me.cmdResetCondominioDefault.Text = "Annulla condominio"
        Me.cmdResetCondominioDefault.ToolTipText = "Annulla condominio"
        '
        'cmbEsercizi
        '
        Me.cmbEsercizi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEsercizi.Name = "cmbEsercizi"
        Me.cmbEsercizi.Size = New System.Drawing.Size(160, 23)
        '
        'cmdAnnullaEsercizio
        '
        Me.cmdAnnullaEsercizio.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdAnnullaEsercizio.Name = "cmdAnnullaEsercizio"
        Me.cmdAnnullaEsercizio.Text = "Annulla esercizio"
        Me.cmdAnnullaEsercizio.ToolTipText = "Annulla esercizio"
        '
        'cmbRappresentanteFiscale
        '
        Me.cmbRappresentanteFiscale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRappresentanteFiscale.Name = "cmbRappresentanteFiscale"
        Me.cmbRappresentanteFiscale.Size = New System.Drawing.Size(220, 23)
        Me.cmbRappresentanteFiscale.Visible = False
        '
        'cmdAnnullaRappresentanteFiscale
        '
        Me.cmdAnnullaRappresentanteFiscale.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdAnnullaRappresentanteFiscale.Name = "cmdAnnullaRappresentanteFiscale"
        Me.cmdAnnullaRappresentanteFiscale.Text = "Annulla rappresentante fiscale"
        Me.cmdAnnullaRappresentanteFiscale.ToolTipText = "Annulla rappresentante fiscale"
        Me.cmdAnnullaRappresentanteFiscale.Visible = False
        '
        'tlsMain_Sep4
        '
        Me.tlsMain_Sep4.Name = "tlsMain_Sep4"
        '
        'cmdTicket
        '
        Me.cmdTicket.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdTicket.Name = "cmdTicket"
        Me.cmdTicket.Text = "Ticket"
        Me.cmdTicket.ToolTipText = "Ticket"
        '
        'cmdHelp
        '
        Me.cmdHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Text = "Assistenza"
        Me.cmdHelp.ToolTipText = "Assistenza"
        '
        'cmdCatalogo
        '
        Me.cmdCatalogo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdCatalogo.Name = "cmdCatalogo"
        Me.cmdCatalogo.Text = "Catalogo"
        Me.cmdCatalogo.ToolTipText = "Catalogo"
        Me.cmdCatalogo.Visible = False
        '
        'cmdCatalogoTesti
        '
        Me.cmdCatalogoTesti.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdCatalogoTesti.Name = "cmdCatalogoTesti"
        Me.cmdCatalogoTesti.Text = "Catalogo testi"
        Me.cmdCatalogoTesti.ToolTipText = "Catalogo testi"
        Me.cmdCatalogoTesti.Visible = False
        '
        'cmdTest
        '
        Me.cmdTest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Text = "Test"
        Me.cmdTest.ToolTipText = "Test"
        Me.cmdTest.Visible = False
        '
        'cmdTest2
        '
        Me.cmdTest2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdTest2.Name = "cmdTest2"
        Me.cmdTest2.Text = "Test 2"
        Me.cmdTest2.ToolTipText = "Test 2"
        Me.cmdTest2.Visible = False
        '
        'cmdImporta
        '
        Me.cmdImporta.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdImporta.Name = "cmdImporta"
        Me.cmdImporta.Text = "Importa"
        Me.cmdImporta.ToolTipText = "Importa"
        Me.cmdImporta.Visible = False
        '
        'cmdSinteg
        '
        Me.cmdSinteg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdSinteg.Name = "cmdSinteg"
        Me.cmdSinteg.Text = "Sinteg"
        Me.cmdSinteg.ToolTipText = "Sinteg"
        Me.cmdSinteg.Visible = False
        '
        'cmdVotazioni
        '
        Me.cmdVotazioni.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdVotazioni.Name = "cmdVotazioni"
        Me.cmdVotazioni.Text = "Votazioni"
        Me.cmdVotazioni.ToolTipText = "Votazioni"
        Me.cmdVotazioni.Visible = False
        '
        'lblVersione
        '
        Me.lblVersione.Name = "lblVersione"
        Me.lblVersione.Text = "Versione"
        '
        'lblStatoLicenza
        '
        Me.lblStatoLicenza.Name = "lblStatoLicenza"
        Me.lblStatoLicenza.Text = "Stato licenza"
        '
        'lblCondominioDefaultInferiore
        '
        Me.lblCondominioDefaultInferiore.Name = "lblCondominioDefaultInferiore"
        Me.lblCondominioDefaultInferiore.Text = "Nessun condominio default impostato"
        '
        'lblGestoreServizi
        '
        Me.lblGestoreServizi.Name = "lblGestoreServizi"
        Me.lblGestoreServizi.Text = "Servizi"
        Me.lblGestoreServizi.Visible = False
        '
        'lblBackupOnline
        '
        Me.lblBackupOnline.Name = "lblBackupOnline"
        Me.lblBackupOnline.Text = "Backup online"
        Me.lblBackupOnline.Visible = False
        '
        'lblAvvisi
        '
        Me.lblAvvisi.Name = "lblAvvisi"
        Me.lblAvvisi.Text = "Nessun nuovo avviso"
        Me.lblAvvisi.Visible = False
        '
        'lblPromemoriaAgenda
        '
        Me.lblPromemoriaAgenda.Name = "lblPromemoriaAgenda"
        Me.lblPromemoriaAgenda.Text = "Promemoria agenda"
        '
        'lblInformazioni
        '
        Me.lblInformazioni.Name = "lblInformazioni"
        Me.lblInformazioni.Spring = True
        Me.lblInformazioni.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrAvvisi
        '
        Me.tmrAvvisi.Interval = 500
        '
        'lblTest
        '
        Me.lblTest.AutoSize = True
        Me.lblTest.Location = New System.Drawing.Point(12, 80)
        Me.lblTest.Name = "lblTest"
        Me.lblTest.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1024, 700)
        Me.Controls.Add(Me.lblTest)
        Me.Controls.Add(Me.tlsMain)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.IsMdiContainer = True
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "frmMain"
        Me.Text = "TalleRio"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.tlsMain.ResumeLayout(False)
        Me.tlsMain.PerformLayout()
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ' The strips and the controls that the code uses but no other file declares.
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    ''' <summary>
    ''' Both tlsMain and MenuStrip use Flow layout, so their items wrap onto further rows rather
    ''' than overflowing when the window narrows. Docking follows the reverse order of addition:
    ''' MenuStrip, added to Controls last, claims the top edge first, and tlsMain, also docked Top,
    ''' lands beneath it.
    ''' </summary>
    Friend WithEvents tlsMain As System.Windows.Forms.ToolStrip
    ''' <summary>
    ''' This is the first of thirteen top-level menus and has thirteen drop-down entries; its
    ''' caption, like Fatturazione elettronica's, has no ampersand, so neither menu gets an Alt
    ''' access key.
    ''' </summary>
    Friend WithEvents mnuProdotto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProdotto_www As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProdotto_Online As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProdotto_Facebook As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVerificaAggiornamenti As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Separates the ADE update entry from Informativa privacy. A ToolStrip does not hide
    ''' separators by itself, so this line stays drawn whatever the state of its neighbours unless
    ''' its own Visible is set.
    ''' </summary>
    Friend WithEvents mnuSeparatorDopoVerificaADLLAde As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuInformativaPrivacy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProdotto_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuProdotto_Esci As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' &amp;Archivi holds nineteen entries in five groups split by four separators;
    ''' SegnalazioniESchedeLavoriToolStripMenuItem is the one entry that opens a further submenu.
    ''' </summary>
    Friend WithEvents mnuArchivi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCondomini As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnagrafiche As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBanche As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The à is a valid Unicode letter in a VB identifier; Handles clauses and code must repeat it
    ''' exactly, as with mnuContabilità and cmdRegistroContabilità.
    ''' </summary>
    Friend WithEvents mnuUnitàImmobiliari As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArchivi_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEsercizi As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The toolbar's ToolStripButton9 shows the same caption, Piano dei conti, but is a separate
    ''' object with its own Click, so a handler wired to one does not fire for the other.
    ''' </summary>
    Friend WithEvents PianoDeiContiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBeniComuni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArchivi_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTabelleMillesimali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RegoleDiRipartizioneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRipartizioniGeneriche As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArchivi_Sep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAssemblee As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LetturaContatoriToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SegnalazioniESchedeLavoriToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAgenda As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArchivi_Sep4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDatiMancanti As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This is the largest menu, with thirty entries and five separators; mnuAnticipi and
    ''' mnuAllegati are its two submenus.
    ''' </summary>
    Friend WithEvents mnuContabilità As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRegistroContabilità As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOperazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MovimentiFondiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRiepilogoFondi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRiepilogoIstitutiFondi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddebitaUtenza As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContabilità_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFattureFornitori As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Shares its caption with the toolbar's cmdFattureStudio; as with the other duplicated
    ''' commands, the two items are wired separately.
    ''' </summary>
    Friend WithEvents FattureDiStudioToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContabilità_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IncassiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIncassoRateBarcode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMAV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPagamentiFuoriEsercizio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnticipi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnticipiLista As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuInteressiDiMora As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContabilità_Sep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSituazionePersonale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSituazionePersonale_Riepilogo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EstrattiContoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuElencoMorosi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRegistroSolleciti As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContabilità_Sep4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPatrimoniale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRiepilogoPreventiviRendiconti As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContabilità_Sep5 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' The separator after MisterDoc is followed by mnuAllegati_SeparatoreArxivar and mnuArxivar,
    ''' both created hidden. At start the submenu therefore ends in a line under MisterDoc, and the
    ''' Arxivar group appears only when code sets their Visible.
    ''' </summary>
    Friend WithEvents mnuAllegati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllegati_ElencoCompleto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMisterDoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSeparatorDopoMRDoc As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' This is the only child of mnuArxivar, so it cannot be reached while that parent keeps the
    ''' Visible False given in InitializeComponent.
    ''' </summary>
    Friend WithEvents mnuArxivar_Impostazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRitenuteDaContabilizzare As System.Windows.Forms.ToolStripMenuItem
    ' (mnuF24 and mnuRitenuteDaVersare are read late-bound through MainController.MainForm: public.)
    Public WithEvents mnuF24 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Late binding looks members up by name at run time and finds only public ones. Renaming
    ''' either field, or narrowing it to Friend, therefore still compiles but fails when that code
    ''' runs.
    ''' </summary>
    Public WithEvents mnuRitenuteDaVersare As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuListaF24 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_GestisciF24 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRitenuteVersate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCertificazioneRitenutaAcconto As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Splits Modello 770 telematico between its two service entries and the checks below; that
    ''' submenu's mnuRiepilogoInviiCU starts hidden.
    ''' </summary>
    Friend WithEvents mnuModello770_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCLPC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCertificazioneSpeseStraordinarie As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCertificazioneSpeseStraordinarie_Verifica As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCLPC_Sep1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Starts hidden, like mnuRiepilogoInviiCLPC, mnuCLPC_SeparatoreStatistiche and
    ''' mnuCLPC_StatisticheFileTelematici, so the CLPC submenu first shows six of its ten entries.
    ''' </summary>
    Friend WithEvents mnuCLPC_ImportaFileCSV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCIR As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVariazioneDatiCondomini As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuQuadroAC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStudiDiSettore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuComuniStatiPersonalizzati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuComuniStatiUfficiali As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' In &amp;Stampe the Modelli avvisi entry starts hidden, and so does the matching
    ''' cmdModelliAvvisi toolbar button.
    ''' </summary>
    Friend WithEvents mnuStampe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModelliStampaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModelliDiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStampe_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCircolariPostali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStampeRegistroAnagrafeCondominiale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDuvri As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The caption Impostazioni PC is shared with mnuIAF_ImpostazioniPC in the IAF submenu, and
    ''' Impostazioni generali appears three times, so comparing Text cannot tell these entries
    ''' apart; the field can.
    ''' </summary>
    Friend WithEvents mnuIAF_FattureElettroniche_ImpostazioniPC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_ScaricaTutti As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Informazioni As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Last entry of the Fatture elettroniche submenu; it and the separator ToolStripMenuItem62
    ''' above it are both created hidden.
    ''' </summary>
    Friend WithEvents mnuIAF_CAFGECO_F24 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_ImpostazioniGenerali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_ImpostazioniPC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_TMAX_Lab_ImpostazioniGenerali As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Energrid is reached from three places: this submenu, mnuImportaEnergrid under Flussi utenze
    ''' and the cmdScaricaEnergrid toolbar button, each a separate item.
    ''' </summary>
    Friend WithEvents mnuIAF_Energrid As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Energrid_ImpostazioniGenerali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Energrid_Scarica As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Energrid_ImportaFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFatturazioneElettronica_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFatturazioneElettronica_Sep2 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' &amp;Fiscali owns Alt+F, so Fl&amp;ussi and F&amp;inestre take U and I; two top-level
    ''' captions with the same access letter would make Alt cycle between them instead of opening
    ''' one.
    ''' </summary>
    Friend WithEvents mnuFlussi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFlussiUtenze As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' First of thirteen supplier imports in mnuFlussiUtenze; a separator then sets off the generic
    ''' flow and the flow settings.
    ''' </summary>
    Friend WithEvents mnuImportaENEL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaEON As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaUnogas As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaERRECI As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaDolomitiEnergia As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaDuferco As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaEnergrid As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaSIMECOM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFlussoFattureGenerico As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImpostazioniFlussiUtenze As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFlussiTelematici As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFreccia As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRendicontazioneRH As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' &amp;Postalizzazione can keep Alt+P because Prodotto has no access key.
    ''' </summary>
    Friend WithEvents mnuPostalizzazione As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultidialogo_FlussiWeb_Flussi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Multidialogo_Scarica As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Multidialogo_Impostazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPostalizzazione_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMultidialogo_Licenza As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStrumentiProfessionali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCassettoFiscale As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Ser&amp;vizi and C&amp;onfigurazione skip S and C, which &amp;Stampe and &amp;Contabilità
    ''' already take; Strumenti p&amp;rofessionali likewise uses R.
    ''' </summary>
    Friend WithEvents mnuServizi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLicenzaPannelloOnline As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatoServiziTalleRio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResettaStatoServiziTalleRio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuServizi_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGecoonline As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGecoonline_AccountOnline As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_EntraComeAmministratore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Notizie As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Documenti As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGecoonline_ImportaDocumentiDaVecchioSito As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Sep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGecoonline_OpzioniProgramma As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Informazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGecoonline_Licenza As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Despite its name this field is a ToolStripSeparator, the line between Servizio VMeet and
    ''' Servizio TBoard.
    ''' </summary>
    Friend WithEvents ToolStripMenuItem20 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' This menu has twenty-five entries, and Database, CSV, Importa dati and Servizi aggiuntivi
    ''' are its submenus.
    ''' </summary>
    Friend WithEvents mnuConfigurazione As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpzioniProgramma As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUtenti As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGruppi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAgenda_ImpostazioniUtente As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSmartcard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEccezioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigurazione_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRipristinoDati_FileTesto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBackup_Impostazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuServizioBackupOnline As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigurazione_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDatabase_Parametri As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDatabase_AbilitaConnessioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDatabase_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDB_EsportaXML As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDB_ImportaXML As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCSV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCSV_InformazioniImportazione As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCSV_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCVS_ImportaAnagraficheGeneriche As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaDati As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigurazione_Sep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCodiceLicenza As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnagraficaLicenza As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuServiziAggiuntivi_Sep1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' As MenuStrip.MdiWindowListItem, this menu gets one entry for each open MDI child, appended
    ''' after its own items; that is why mnuFinestre_Sep1 follows Chiudi tutte le finestre.
    ''' </summary>
    Friend WithEvents WindowsMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChiudiTutteFinestre As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFinestre_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGuida As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Created visible with twelve entries; among them only mnuFixPatch starts hidden.
    ''' </summary>
    Friend WithEvents mnuDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDebug_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFix_PannelloControllo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFixStruttura_TutteLeClassi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFixStruttura_SingolaClasse As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Each button on tlsMain is set to show text only, with a tooltip repeating its caption, and
    ''' InitializeComponent assigns no image to any of them.
    ''' </summary>
    Friend WithEvents tbrCondomini As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' ToolStripButton4, 8, 1, 9 and 6 each repeat the caption of an Archivi menu entry, yet each
    ''' is a distinct item with its own Click.
    ''' </summary>
    Friend WithEvents ToolStripButton4 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton8 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton9 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton6 As System.Windows.Forms.ToolStripButton
    Friend WithEvents tlsMain_Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tbrRegistrazioniContabiliRendiconto As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbrRegistrazioniContabiliIncassi As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdRegistroContabilità As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdConsuntivo As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdGruppiRate As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdSituazionePersonale As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdSituazioneMorosi As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdPatrimoniale As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdFattureStudio As System.Windows.Forms.ToolStripButton
    Friend WithEvents tlsMain_Sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tbrSchedeLavori As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdAgenda As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' VB names are case-insensitive, so cmdGecoonline_InviaRicevi also refers to this field; it
    ''' differs from cmdGecoonline_Ricevi by its suffix, not by the capital C.
    ''' </summary>
    Friend WithEvents cmdGeCoonline_InviaRicevi As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdIAF As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdScaricaEnergrid As System.Windows.Forms.ToolStripButton
    Friend WithEvents tlsMain_Sep3 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Starts as Nessun condominio and is followed by the 80-pixel txtCodiceCondominio and the
    ''' 160-pixel cmbEsercizi, a DropDownList that accepts only listed values.
    ''' </summary>
    Friend WithEvents lblCondominio As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmdCondominioDefault As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' Captioned Annulla condominio, the counterpart of cmdCondominioDefault just above.
    ''' </summary>
    Friend WithEvents cmdResetCondominioDefault As System.Windows.Forms.ToolStripButton
    Friend WithEvents tlsMain_Sep4 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Captioned Assistenza and placed after tlsMain_Sep4, next to cmdTicket; the catalogue, test,
    ''' import, Sinteg and Votazioni buttons after it all start hidden.
    ''' </summary>
    Friend WithEvents cmdHelp As System.Windows.Forms.ToolStripButton
End Class
