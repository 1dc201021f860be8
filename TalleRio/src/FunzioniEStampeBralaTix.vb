' Holds process-wide state for the application: status flags, constants used by reports, fiscal
' and e-invoicing code, default objects and service holders, and an in-memory list of
' intermediaries that INTERMEDIARI_Inizializza must fill before INTERMEDIARI_Trova can search it.
' The incasso functions take installments (CRata) and an amount collected, spread that amount over
' the person's quotas, and return a new CRegistrazioneContabile. The print helpers turn quotas and
' bank accounts into rows and text for Crystal Reports. MasterGUID_TrovaDuplicati queries one
' table for rows that share a master_guid.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MessaggiTrayGeco
Imports MSControls
Imports System.Runtime.InteropServices

Partial Public Module FunzioniEStampeBralaTix

  Public Const cTAG_GIROCONTOCONGUAGLIO As String = "GIR_CONG" 'La metto così visto che è anche stata usata come parametro di un report

  Public Const cPWD_RELEASE_DEBUG As String = "<PASSWORD_DEBUG>" ' Password valida per accedere a tutte le funzioni, in ogni istante.
  ''' <summary>
  ''' Public module fields, so any code in the project can read or write them without qualification;
  ''' all of these flags start False.
  ''' </summary>
  Public gLauncherConnesso As Boolean = False
  Public gEsecuzionePatchInCorso As Boolean = False
  Public gConfigurazioneDBInCorso As Boolean = False
  Public gScaricoRHBancoPostaInCorso As Boolean = False
  Public gDatabaseInizializzato As Boolean = False

  Public gConnessioneLauncherInCorso As Boolean
  Public gOnlineInvioInCorso As Boolean



  Public Const CODICE_ImportaERP = "ERP"

  Public Const SM_TAG_START_TEMPLATE = "<SP_StartTemplate>"
  Public Const SM_TAG_END_TEMPLATE = "<SP_EndTemplate>"

  Public Const LUNGHEZZA_BARCODE_ANAGRAFICA As Integer = 8
  Public Const CR_RAPPORTO_MARGINI_OLD As Double = 0.001764 'Nei reports di Crystal tutto viene moltiplicato per nuovo/vecchio rapporto.
  Public Const CR_RAPPORTO_MARGINI As Double = 0.00176 'Nei reports di Crystal tutto viene moltiplicato per nuovo/vecchio rapporto.

  Public Const cSEPARATORE_COMUNI_770 = ";"
  Public Const cSEPARATORE_SQL = "<|>" 'usato per il where dgli importi
  Public Const cSEPARATORE_SYSUTILS = "|"

  Public Const CR_DicituraEmailRegistroAnagrafe = "Autorizzo l'invio di qualsiasi comunicazione agli indirizzi email sopra indicati in sostituzione dell'invio in formato cartaceo"

  Public Const RIFERIMENTO_LEGGE_SANZIONI_F24 As String = "Legge di Stabilità 2016 (n. 208 28/12/2015, G.U. 30/12/2015)"
  Public Const RIFERIMENTO_LEGGE_INTERESSI_F24 As String = "Decreto Ministero dell'Economia e delle Finanze - 11/12/15"

  Public Const cSDI_QuiCondominio = "5D6C7RC"

  ''' <summary>
  ''' Production and test SDI codes; GetSDI can fall back to the production one but never to the
  ''' test one.
  ''' </summary>
  Public Const cSDI_DALRINIX_REALE = "5D6C7RC"
  Public Const cSDI_DALRINIX_TEST = "5VE5ZW9"

  Public Const gPasswordDBDefault As String = "<PASSWORD_DB>"

  Public Const cCLPC_DECIMALI_VALUTA As Integer = 0
  Public Const cCLPC_PROMPT_GENERICO_VERIFICA As String = "_______________________________________________________________________________"
  Public Const cCLPC_CF_MANCANTE As String = " *** C.F. mancante *** "
  Public Const cCLPC_CF_ERRATO As String = " *** C.F. errato *** "

  Public Const cTESTOVALORE_SostitutoSeparatore As String = "<!*_>" 'Stringa che sostituisce il carattere separatore quando converto "da e a" in stringa e c'è il carattere separatore.

  ''' <summary>
  ''' Service objects are held privately, so other code can reach them only through members of this
  ''' module.
  ''' </summary>
  Private mMainGecoonline As CGecoonline
  Private mMainGestoreServizi As CGestoreServizi
  Private mMainGestoreMisterDoc As CGestoreMisterDoc
  Private mMainSmartcard As CGestoreSmartcard
  Private mMainGestoreEccezioni As CGestoreEccezioni
  Private mMainAgenda As CMSGestoreAgenda
  Private mMainArxivar As CArxivar
  Private mMainCompleanniImpostazioni As CCompleanni_Impostazioni
  Private mMainMultidialogo As CMultidialogo
  Private mMainGestoreBollettinTelematici As CGestoreFlussiTelematici
  Public gMainNamedPipes As DalriNixNamedPipes.CNamedPipesClient

#Region "Oggetto Singleton"

#Region " Condominio default "

  ''' <summary>
  ''' Default objects shared by every caller in the process; they stay Nothing until something
  ''' assigns them.
  ''' </summary>
  Public gCondominioDefault As CCondominio

#End Region

#Region " Esercizio default "

  Public gEsercizioDefault As CEsercizio

#End Region

  Public gRappresentanteFiscaleDefault As CAmministratore

#End Region

#Region "Intermediari"

  ''' <summary>
  ''' Stays Nothing until INTERMEDIARI_Inizializza runs, and INTERMEDIARI_Trova loops over it, so
  ''' initialization must come first or the loop fails on a null list.
  ''' </summary>
  Public gIntermediari As List(Of CAnagrafica)

  Public CF_BAIO As String = "RSSMRA80A01F205X"

  ''' <summary>
  ''' Does a linear scan and returns the first intermediary whose Codice equals "CAF_" joined with
  ''' pTipo, or Nothing when none matches.
  ''' </summary>
  Public Function INTERMEDIARI_Trova(pTipo As eCAF_FiscaliOnline) As CAnagrafica
    For Each lCaf As CAnagrafica In gIntermediari
      ' The key is built with the same "CAF_" & enum concatenation used in
      ' INTERMEDIARI_Inizializza, so both sides produce identical strings for the same enum value.
      If lCaf.Codice = "CAF_" & pTipo Then
        Return lCaf
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Replaces gIntermediari with a new list on each call, so calling it again discards earlier
  ''' entries and any references held to the old list no longer see changes.
  ''' </summary>
  Public Sub INTERMEDIARI_Inizializza()
    gIntermediari = New List(Of CAnagrafica)

    Dim lCaf As CAnagrafica

    lCaf = New CAnagrafica
    lCaf.Codice = "CAF_" & eCAF_FiscaliOnline.CAF_Principe
    ' A fixed negative id is written through the generic field accessor instead of a typed
    ' property.
    lCaf.getCampo("id").AsInteger = -2
    lCaf.Nome = "Mario"
    lCaf.Cognome = "Rossi"
    lCaf.RagioneSociale = "Rossi Mario"
    lCaf.CodiceFiscale = "RSSMRA80A01F205X"
    lCaf.LuogoNascita = "Milano"
    lCaf.ProvinciaNascita = "MI"
    lCaf.DataNascita = "01/01/1980"
    ' Links the first entry of the sex catalog whose Valore field equals eSesso.Maschio.
    lCaf.LinkSesso = Catalogo_GetCollSesso().TrovaIlPrimoDalValoreDelCampo("Valore", eSesso.Maschio, False, "", False, "")
    gIntermediari.Add(lCaf)

  End Sub

#End Region

#Region " Accesso "

  Public Const NomePaginaFacebook As String = "https://www.facebook.com/paginaprodotto"

  ''' <summary>
  ''' Hands the URL to Process.Start, so the operating system opens it with its default handler.
  ''' </summary>
  Public Sub ApriPaginaFacebook()
    Process.Start(NomePaginaFacebook)
  End Sub

  ''' <summary>
  ''' Prefers the SDI code stored in the version configuration and falls back to a brand-based
  ''' constant only when that value is empty.
  ''' </summary>
  Public Function GetSDI() As String
    Dim lRit As String

    lRit = FunzioniGlobali.gConfigurazioneVersione.File.Sdi_Efatt
    If lRit = "" Then
      ' The QuiCondominio brand gets its own constant, and every other brand gets
      ' cSDI_DALRINIX_REALE.
      If FunzioniGlobali.gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio Then
        lRit = cSDI_QuiCondominio
      Else
        lRit = cSDI_DALRINIX_REALE
      End If
    End If

    Return lRit
  End Function

  Public Function Applicazione_GetIndirizzoServerTest() As String
    Dim oPars As CParametroSistema

    ' Reads the Debug/IndirizzoServerTest program parameter through
    ' FunzioniFrameWorkMS.GetParametroProgramma.
    oPars = FunzioniFrameWorkMS.GetParametroProgramma("Debug", "IndirizzoServerTest", True, "", "")
    ' An empty value is replaced with a default host on the returned parameter object, so callers
    ' always receive a non-empty address.
    If oPars.ValoreStringa = "" Then
      oPars.ValoreStringa = "server-test.example"
    End If

    Return oPars.ValoreStringa
  End Function

#End Region

#Region " Variabili private "

  'I seguenti dati sono inizializzati alla partenza del programma, poi non cambiano piu
  Private fMSDb As CGestoreDB
  Private fMainDb As CGestoreDB
  Private fMainGarbage As CPerGarbage
  Private fMainController As CBaseController
  Private fMainInstaller As CMSInstaller
  Private fMainElaboratoreDati As CGecoElaboratoreDati
  Private fPostgresBaseDB As CGestoreDB
  Private oTipo As eGecoonline_TipoDatoParser
  Private mMainPassaggioConsegne As CPassaggioConsegne
  Private mMainGestoreEquivalenze As CGestoreEquivalenze
  Private mMainFiscali_ImpostazioniGlobali As CFiscali_ImpostazioniGlobali
  Private mMainGestoreFiscali As CGestoreFiscali
  Private mMainGestoreGeCoWebScaping As CGestoreGeCoWebScaping
  Private fGlobInteressiRitardoF24 As List(Of CRangeDateInteresseF24)

#End Region

  ''' <summary>
  ''' The seed mixes parts of the current time, for example minute 7, second 30, millisecond 250
  ''' gives 700000 + 30 + 1000 + 250 = 701280. Seeds repeat whenever those three parts repeat.
  ''' </summary>
  Public Glob_Randomizer As New Random(Now.Minute * 100000 + Now.Second + 1000 + Now.Millisecond)

  Public gErroreMSDB As Boolean = False
  Public gProgrammaInizializzato As Boolean = False

  ''' <summary>
  ''' Starts as an empty list, not Nothing, when the module is loaded.
  ''' </summary>
  Public gListaCAP As List(Of DatiCapMultidialogo) = New List(Of DatiCapMultidialogo)
  Public gMostraPagoPA As Boolean = False

  Public gUltimaDataStampa As Date = Date.MinValue

  Public gQueryDaLoggare_1 As String = "".ToLower
  Public gQueryDaLoggare_2 As String = "".ToLower

  Public gFileLogSQL As String = ""
  Public gFileLogCache As String = ""


  ''' <summary>
  ''' Private and created empty at module load.
  ''' </summary>
  Private gListaBancheFilialiCSV As New List(Of Struct_CSV_BancaFiliale)

  ''' <summary>
  ''' Every value of eGecoonline_TipoDatoParser, read once when the module is initialized.
  ''' </summary>
  Private oElenco As Array = [Enum].GetValues(GetType(eGecoonline_TipoDatoParser))
  Private mAnnullaInvioEmail As Object = False

#Region " Incassi da rate "

  ''' <summary>
  ''' Builds an incasso in four steps: it keeps installments with non-negative amounts, takes the
  ''' ratio of the amount paid to their total, gives each quota one detail of its unpaid residue
  ''' times that ratio, then moves any difference onto the first detail.
  ''' </summary>
  Public Function CreaIncassoDaRate_eliminare(Sender As Object, pEsercizio As CEsercizio, pAnagrafica As CAnagrafica, pQuotePersona As CPerCollection, pRateDaIncassare As CPerCollection, pData As Date, pDescrizione As String, pImportoIncassato As Double) As Object
    Dim lRateValide As New CPerCollection(True, Sender, MainDB())
    Dim lIncasso As CRegistrazioneContabile
    Dim lQuota As CQuotaPersona
    Dim lTotaleRate, lTotaleVersato As Double
    Dim lRata As CRata
    Dim lVersamento As CRegistrazioneContabile_Dettaglio
    Dim lResiduo, lRapporto, lImporto, lTotaleDaIncassare As Double
    Dim lDescrizione As String = ""
    Dim lNomeRata As String = ""

    ' The filter is "Importo >= 0", so zero-amount installments are kept and still add their names
    ' to the description.
    lRateValide = pRateDaIncassare.TrovaDalValoreDeiCampi("Importo >= 0", True, True, True)
    lTotaleDaIncassare = lRateValide.SommaDiCampo("Importo", False)
    ' Example: installments worth 300 and 150 paid gives a ratio of 0.5, which scales each quota's
    ' residue.
    lRapporto = pImportoIncassato / lTotaleDaIncassare

    ' When no description is passed, it is made from the distinct installment names in the order
    ' they are first met, joined with ", ".
    If pDescrizione = "" Then
      Dim lNomiRate As New List(Of String)
      For Each lRata In lRateValide
        lRata.CalcolaNumeroNome(lNomeRata)
        If Not lNomiRate.Contains(lNomeRata) Then
          lNomiRate.Add(lNomeRata)
        End If
      Next
      For Each lNomeRata In lNomiRate
        lDescrizione = FunzioniGlobali.Txt_ConcatenaStringa(lDescrizione, lNomeRata, ", ", False)
      Next
    Else
      lDescrizione = pDescrizione
    End If

    lIncasso = New CRegistrazioneContabile
    lIncasso.Data = pData
    lIncasso.LinkEsercizio = pEsercizio
    lIncasso.LinkTipo = MainDB().TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False, "", False, "")
    lIncasso.LinkAnagraficaIncasso = pAnagrafica
    lIncasso.Descrizione = lDescrizione

    ' Per-quota totals are summed over the full pRateDaIncassare, not over the filtered
    ' lRateValide, so negative installments still lower a quota's total here.
    For Each lQuota In pQuotePersona
      lTotaleRate = 0
      lTotaleVersato = 0
      For Each lRata In pRateDaIncassare
        ' This compares references with Is, so an installment counts only when its linked quota is
        ' the very same object found in pQuotePersona.
        If lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona Is lQuota Then
          lTotaleRate += lRata.Importo
        End If
      Next
      ' Payments already recorded are summed only for quotas that have installments in this set.
      If lTotaleRate <> 0 Then
        For Each lVersamento In lQuota.GetVersamenti(True)
          lTotaleVersato += lVersamento.Importo
        Next
      End If
      lResiduo = lTotaleRate - lTotaleVersato
      ' A quota whose payments cover its installments, with a residue of zero or less, gets no
      ' detail.
      If lResiduo > 0 Then
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lDettaglio.LinkQuota = lQuota
        ' Example: quota A has residue 100 and quota B has 200 minus 50 paid, so 150. At ratio 0.5
        ' they get 50 and 75, totalling 125; with 150 collected, the first detail is then raised
        ' by 25 to 75.
        lImporto = FormattaValuta(lResiduo * lRapporto, False, 0, " ")
        lDettaglio.Importo = lImporto
      End If
    Next

    lImporto = lIncasso.Dettagli.Validi(True).SommaDiCampo("Importo", False)
    ' Rounded per-quota shares need not add up exactly, so the difference is moved onto the first
    ' detail. When every quota was already paid no detail was added, and none is adjusted.
    If lImporto <> pImportoIncassato AndAlso lIncasso.Dettagli.Count > 0 Then
      Dim lPrimoDettaglio As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli(0)
      lPrimoDettaglio.Importo = lPrimoDettaglio.Importo + (pImportoIncassato - lImporto)
    End If

    Return lIncasso
  End Function

  ''' <summary>
  ''' Follows the same steps as CreaIncassoDaRate_eliminare, line for line, including the scaling by
  ''' the paid-to-total ratio and the correction placed on the first detail.
  ''' </summary>
  Public Function CreaIncassoDaRate_old(Sender As Object, pEsercizio As CEsercizio, pAnagrafica As CAnagrafica, pQuotePersona As CPerCollection, pRateDaIncassare As CPerCollection, pData As Date, pDescrizione As String, pImportoIncassato As Double) As Object
    Dim lRateValide As New CPerCollection(True, Sender, MainDB())
    Dim lIncasso As CRegistrazioneContabile
    Dim lQuota As CQuotaPersona
    Dim lTotaleRate, lTotaleVersato As Double
    Dim lRata As CRata
    Dim lVersamento As CRegistrazioneContabile_Dettaglio
    Dim lResiduo, lRapporto, lImporto, lTotaleDaIncassare As Double
    Dim lDescrizione As String = ""
    Dim lNomeRata As String = ""

    lRateValide = pRateDaIncassare.TrovaDalValoreDeiCampi("Importo >= 0", True, True, True)
    lTotaleDaIncassare = lRateValide.SommaDiCampo("Importo", False)
    lRapporto = pImportoIncassato / lTotaleDaIncassare

    If pDescrizione = "" Then
      Dim lNomiRate As New List(Of String)
      For Each lRata In lRateValide
        lRata.CalcolaNumeroNome(lNomeRata)
        If Not lNomiRate.Contains(lNomeRata) Then
          lNomiRate.Add(lNomeRata)
        End If
      Next
      For Each lNomeRata In lNomiRate
        lDescrizione = FunzioniGlobali.Txt_ConcatenaStringa(lDescrizione, lNomeRata, ", ", False)
      Next
    Else
      lDescrizione = pDescrizione
    End If

    lIncasso = New CRegistrazioneContabile
    lIncasso.Data = pData
    lIncasso.LinkEsercizio = pEsercizio
    lIncasso.LinkTipo = MainDB().TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False, "", False, "")
    lIncasso.LinkAnagraficaIncasso = pAnagrafica
    lIncasso.Descrizione = lDescrizione

    For Each lQuota In pQuotePersona
      lTotaleRate = 0
      lTotaleVersato = 0
      For Each lRata In pRateDaIncassare
        If lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona Is lQuota Then
          lTotaleRate += lRata.Importo
        End If
      Next
      If lTotaleRate <> 0 Then
        For Each lVersamento In lQuota.GetVersamenti(True)
          lTotaleVersato += lVersamento.Importo
        Next
      End If
      lResiduo = lTotaleRate - lTotaleVersato
      If lResiduo > 0 Then
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lDettaglio.LinkQuota = lQuota
        lImporto = FormattaValuta(lResiduo * lRapporto, False, 0, " ")
        lDettaglio.Importo = lImporto
      End If
    Next

    lImporto = lIncasso.Dettagli.Validi(True).SommaDiCampo("Importo", False)
    If lImporto <> pImportoIncassato AndAlso lIncasso.Dettagli.Count > 0 Then
      Dim lPrimoDettaglio As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli(0)
      lPrimoDettaglio.Importo = lPrimoDettaglio.Importo + (pImportoIncassato - lImporto)
    End If

    Return lIncasso
  End Function

  ''' <summary>
  ''' Dates the incasso today and collects the person's installments carrying pCodiceScadenza from
  ''' every quota group. Each installment is scaled by the collected-to-due percentage and added
  ''' into one detail per quota, and the leftover difference is put on the first detail.
  ''' </summary>
  Public Function CreaIncassoDaRate_ConCodice_eliminare(Sender As Object, pEsercizio As CEsercizio, pAnagrafica As CAnagrafica, pGruppoRate As CGruppoRate, pCodiceScadenza As String, pDescrizione As String, pImportoDaIncassare As Double, pImportoIncassato As Double) As Object
    Dim lTrovati As CPerCollection
    Dim lRate As New CPerCollection(True, Sender, MainDB())
    Dim lIncasso As New CRegistrazioneContabile
    lIncasso.Data = Date.Today
    lIncasso.LinkEsercizio = pEsercizio
    lIncasso.LinkTipo = MainDB().TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False, "", False, "")
    lIncasso.LinkAnagraficaIncasso = pAnagrafica
    lIncasso.Descrizione = pDescrizione
    Dim lDettaglio As CRegistrazioneContabile_Dettaglio
    ' Uses the first group entry whose Id_Anagrafica matches the person, so pGruppoRate must
    ' contain an entry for pAnagrafica, or indexing (0) fails.
    Dim lGruppoAnagrafica As CGruppoRate_Anagrafica = pGruppoRate.Anagrafiche.TrovaDalValoreDelCampo("Id_Anagrafica", pAnagrafica.Id, "", False)(0)
    Dim lGruppoQuota As CGruppoRate_QuotaPersona
    Dim lRata As CRata
    Dim lImporto, lPercentuale As Double

    For Each lGruppoQuota In lGruppoAnagrafica.QuotePersona
      ' Only installments whose Codice equals pCodiceScadenza are added, across all of the
      ' person's quota groups.
      For Each lRata In lGruppoQuota.Rate.TrovaDalValoreDelCampo("Codice", pCodiceScadenza, "", False)
        lRate.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
      Next
    Next

    ' Example: 400 due and 300 collected gives 75, so an installment of 100 contributes 75 and one
    ' of 300 contributes 225.
    lPercentuale = pImportoIncassato * 100 / pImportoDaIncassare

    For Each lRata In lRate
      ' Details are looked up by quota id among the valid ones, so several installments of the
      ' same quota add up into a single detail instead of creating one each.
      lTrovati = lIncasso.Dettagli.Validi(True).TrovaDalValoreDelCampo("Id_Quota_Persona", lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id, "", False)
      If lTrovati.Count > 0 Then
        lDettaglio = lTrovati(0)
      Else
        lDettaglio = lIncasso.Dettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lDettaglio.LinkQuota = lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona
      End If
      lImporto = FormattaValuta(lRata.Importo * lPercentuale / 100, False, 0, " ")
      lDettaglio.Importo = lDettaglio.Importo + lImporto
    Next

    lImporto = lIncasso.Dettagli.Validi(True).SommaDiCampo("Importo", False)
    ' Here the sum of the details is checked against the amount collected.
    If lImporto <> pImportoIncassato Then
      lDettaglio = lIncasso.Dettagli(0)
      lDettaglio.Importo = lDettaglio.Importo + (pImportoIncassato - lImporto)
    End If

    Return lIncasso
  End Function

  ''' <summary>
  ''' Follows the same steps as CreaIncassoDaRate_ConCodice_eliminare. It scales the person's
  ''' installments with the given code by the collected-to-due percentage and merges them into one
  ''' detail per quota.
  ''' </summary>
  Public Function CreaIncassoDaRate_EstrattoConto(Sender As Object, pEsercizio As CEsercizio, pAnagrafica As CAnagrafica, pGruppoRate As CGruppoRate, pCodiceScadenza As String, pDescrizione As String, pImportoDaIncassare As Double, pImportoIncassato As Double) As Object
    Dim lTrovati As CPerCollection
    Dim lRate As New CPerCollection(True, Sender, MainDB())
    Dim lIncasso As New CRegistrazioneContabile
    lIncasso.Data = Date.Today
    lIncasso.LinkEsercizio = pEsercizio
    lIncasso.LinkTipo = MainDB().TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False, "", False, "")
    lIncasso.LinkAnagraficaIncasso = pAnagrafica
    lIncasso.Descrizione = pDescrizione
    Dim lDettaglio As CRegistrazioneContabile_Dettaglio
    Dim lGruppoAnagrafica As CGruppoRate_Anagrafica = pGruppoRate.Anagrafiche.TrovaDalValoreDelCampo("Id_Anagrafica", pAnagrafica.Id, "", False)(0)
    Dim lGruppoQuota As CGruppoRate_QuotaPersona
    Dim lRata As CRata
    Dim lImporto, lPercentuale As Double

    For Each lGruppoQuota In lGruppoAnagrafica.QuotePersona
      For Each lRata In lGruppoQuota.Rate.TrovaDalValoreDelCampo("Codice", pCodiceScadenza, "", False)
        lRate.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
      Next
    Next

    ' The percentage depends only on the two amounts passed in, not on the installments found, so
    ' pImportoDaIncassare is expected to be the total of those installments.
    lPercentuale = pImportoIncassato * 100 / pImportoDaIncassare

    For Each lRata In lRate
      lTrovati = lIncasso.Dettagli.Validi(True).TrovaDalValoreDelCampo("Id_Quota_Persona", lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id, "", False)
      If lTrovati.Count > 0 Then
        lDettaglio = lTrovati(0)
      Else
        lDettaglio = lIncasso.Dettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lDettaglio.LinkQuota = lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona
      End If
      lImporto = FormattaValuta(lRata.Importo * lPercentuale / 100, False, 0, " ")
      lDettaglio.Importo = lDettaglio.Importo + lImporto
    Next

    lImporto = lIncasso.Dettagli.Validi(True).SommaDiCampo("Importo", False)
    ' The sum is checked against the amount collected.
    If lImporto <> pImportoIncassato Then
      lDettaglio = lIncasso.Dettagli(0)
      lDettaglio.Importo = lDettaglio.Importo + (pImportoIncassato - lImporto)
    End If

    Return lIncasso
  End Function

#End Region

#Region " Stampe "

  ''' <summary>
  ''' Builds two row lists for a report: one row per person, with the sum of their quotas' opening
  ''' balances, and one row per quota, linked back to its person through Intero1.
  ''' </summary>
  Public Sub CR_CreaCollAnagraficheQuote(ByRef pCollQuotePersona As CPerCollection, ByRef pAnagraficheRestituite As List(Of CStampaGenerica_Dettaglio), ByRef pQuotePersoneRestituite As List(Of CStampaGenerica_Dettaglio))
    Dim lQuota As CQuotaPersona
    Dim lAnagrafica As CStampaGenerica_Dettaglio
    Dim lTrovata As Boolean
    Dim lAnagrafiche As New List(Of CStampaGenerica_Dettaglio)
    Dim lQuote As New List(Of CStampaGenerica_Dettaglio)

    For Each lQuota In pCollQuotePersona
      Dim lDettaglioQuota As CStampaGenerica_Dettaglio
      With lQuota
        lTrovata = False
        ' A linear search keeps person rows in order of first appearance. Example: two quotas of
        ' one person with balances 100 and -30 give one person row of 70 and two quota rows.
        For Each lAnagrafica In lAnagrafiche
          If lAnagrafica.Intero1 = .LinkAnagrafica.Id Then
            lAnagrafica.Importo1 = lAnagrafica.Importo1 + .SaldoIniziale
            lTrovata = True
            Exit For
          End If
        Next
        If Not lTrovata Then
          lAnagrafica = New CStampaGenerica_Dettaglio
          lAnagrafica.Testo1 = .LinkAnagrafica.RagioneSociale
          lAnagrafica.Intero1 = .LinkAnagrafica.Id
          lAnagrafica.Importo1 = .SaldoIniziale
          lAnagrafiche.Add(lAnagrafica)
        End If
        lDettaglioQuota = New CStampaGenerica_Dettaglio
        ' Each quota row carries its unit position text, the person's id in Intero1, the quota's
        ' own id in Intero2, and Testo1 passed to the building, stair and unit code routine.
        lDettaglioQuota.PosizioneC1 = lQuota.LinkUI.StringaPosizione(True, True, True, True, True)
        lDettaglioQuota.Intero1 = .LinkAnagrafica.Id
        lDettaglioQuota.Intero2 = .Id
        .LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lDettaglioQuota.Testo1)
        lQuote.Add(lDettaglioQuota)
      End With
    Next

    ' Both ByRef outputs are replaced with new lists, not appended to, while the input collection
    ' is only read.
    pAnagraficheRestituite = lAnagrafiche
    pQuotePersoneRestituite = lQuote
  End Sub

  ''' <summary>
  ''' Produces one line per account, such as "IBAN x  BIC y intestato a z presso bank - branch",
  ''' each added with vbCrLf, and puts the payment heading in front. An unassigned or empty
  ''' collection gives an empty string.
  ''' </summary>
  Public Function CR_CreaTestoContiCorrenti(pConti As CPerCollection, Optional pMostraIntestatoA As Boolean = False, Optional pMostraBancaFiliale As Boolean = True, Optional pDicituraPerVersamento As String = "I versamenti vanno effettuati su:") As String
    Dim lConto As CContoCorrente
    Dim lTesto As String = ""
    Dim lRiga As String

    If FunzioniGlobali.Assigned(pConti) AndAlso pConti.Count > 0 Then
      ' The type of the first element picks the branch for the whole collection. Any type other
      ' than CContoCorrente or CPonteEsercizioConto gives empty text.
      If TypeOf pConti(0) Is CContoCorrente Then
        For Each lConto In pConti
          lRiga = "IBAN " & lConto.IBAN
          If lConto.BIC_Swift <> "" Then
            lRiga = lRiga & "  BIC " & lConto.BIC_Swift
          End If
          If pMostraIntestatoA Then
            lRiga = lRiga & " intestato a " & lConto.IntestatoA
          End If
          If pMostraBancaFiliale Then
            lRiga = lRiga & " presso " & lConto.LinkFiliale.LinkBanca.Nome
            lRiga = FunzioniGlobali.Txt_ConcatenaStringa(lRiga, lConto.LinkFiliale.Nome, " - ", False)
          End If
          lTesto = FunzioniGlobali.Txt_ConcatenaStringa(lTesto, lRiga, vbCrLf, False)
        Next
      ElseIf TypeOf pConti(0) Is CPonteEsercizioConto Then
        ' Bridge entries are unwrapped through LinkContoCondominio.LinkConto, and then each line
        ' is built exactly as in the direct-account branch.
        For Each lPonte As CPonteEsercizioConto In pConti
          lConto = lPonte.LinkContoCondominio.LinkConto
          lRiga = "IBAN " & lConto.IBAN
          If lConto.BIC_Swift <> "" Then
            lRiga = lRiga & "  BIC " & lConto.BIC_Swift
          End If
          If pMostraIntestatoA Then
            lRiga = lRiga & " intestato a " & lConto.IntestatoA
          End If
          If pMostraBancaFiliale Then
            lRiga = lRiga & " presso " & lConto.LinkFiliale.LinkBanca.Nome
            lRiga = FunzioniGlobali.Txt_ConcatenaStringa(lRiga, lConto.LinkFiliale.Nome, " - ", False)
          End If
          lTesto = FunzioniGlobali.Txt_ConcatenaStringa(lTesto, lRiga, vbCrLf, False)
        Next
      Else
        lTesto = ""
      End If
      ' The heading is added only when at least one line was produced and the heading text is not
      ' empty.
      If lTesto <> "" AndAlso pDicituraPerVersamento <> "" Then
        lTesto = pDicituraPerVersamento & vbCrLf & lTesto
      End If
    End If

    Return lTesto
  End Function

#End Region

#Region " Master GUID "

  ''' <summary>
  ''' Instantiates pType only to read its table name, then loads every row of that table whose
  ''' master_guid appears more than once.
  ''' </summary>
  Public Function MasterGUID_TrovaDuplicati(pType As Type) As CPerCollection
    Dim lOggetto As CPerElement = FunzioniNetFrameWork.IstanziaNuovoOggetto(pType)
    ' master_guid is returned under the alias descrizione, which lets the CIdOggetto collection
    ' show and sort by it.
    Dim lSql As String = "Select id as id_oggetto, master_guid as descrizione, sys_long_desc From " & lOggetto.NomeTabella
    lSql &= " Where master_guid In "
    lSql = lSql & " (select master_guid from " & lOggetto.NomeTabella
    ' COUNT(master_guid) ignores NULLs, and IN never matches NULL, so rows with no GUID are never
    ' reported as duplicates.
    lSql &= " Group by master_guid having count(master_guid) > 1)"
    Dim lColl As New CPerCollection(GetType(CIdOggetto), Nothing, Nothing)
    lColl.CaricaDaQuery(lSql, False, MainDB(), GetType(CIdOggetto), "", True)
    ' The filter repeats the duplicate condition on id, so the later Carica call applies the same
    ' selection as the initial query.
    lColl.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(select id from " & lOggetto.NomeTabella & " where master_guid in (select master_guid from " & lOggetto.NomeTabella & " group by master_guid having count(master_guid) > 1))", "", True, " AND ", "", "", Nothing, Nothing)
    ' Sorting by descrizione, which is the GUID, puts rows that share a GUID next to each other.
    lColl.ListaOrdinamenti.Add("descrizione")
    lColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
    Return lColl
  End Function

#End Region

End Module
