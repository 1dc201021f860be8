/*
 * Drives an embedded WebView2 browser through the Italian tax portal to log in, switch to each
 * fiscal subject in turn, search its invoices by date window and download every matching invoice
 * file; a second flow submits delegation requests. OttieniFattureXML and
 * InviaRichiesteDelegheAsync store their inputs in _parametriLancio and in the base-class login
 * and run state, then hand NavigazioneFatture or NavigazioneRichiesteDelega to
 * StartOperazioneAnnullabile. Each subject goes down either the administrator path
 * (SelezionaTipoUtenza, NavigazioneAmministratori) or the intermediary path
 * (SelezionaTipoUtenzaCommercialisti, NavigazioneCommercialisti). Each path sets
 * _tipoProfiloAccesso, which the shared pagination helpers read to choose their selectors. Page
 * facts are read with injected JavaScript, while files are fetched with HttpClient using cookies
 * copied from the browser and header tokens captured from its traffic; outcomes collect in
 * esitoOperazione and listaFatture.
 */
using GecoWebScraping.Classi.Dati;
using Microsoft.Web.WebView2.Core;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Net.Http;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using static System.Net.Mime.MediaTypeNames;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// State for a run lives in instance fields that each entry point overwrites, and every
    /// navigation method reads and updates those same fields.
    /// </summary>
    public class CGestoreFatture : CGestoreBase
    {
        /// <summary>
        /// One row of the invoice list as read by EstraiCampiRiga or EstraiCampiRigaCommercialisti.
        /// The page script builds an object with these exact property names and System.Text.Json
        /// fills them by name, with case-sensitive matching by default, so renaming a property
        /// breaks the mapping. Every value is the raw cell text; Link is the row's detail href,
        /// which getUrlDownloadFattura trims later.
        /// </summary>
        private class CRigaElencoFatture
        {
            public string TipoDocumento { get; set; }
            public string NumeroFattura { get; set; }
            public string DataEmissione { get; set; }
            public string IdentificativoFornitore { get; set; }
            public string NomeFornitore { get; set; }
            public string Imponibile { get; set; }
            public string Imposta { get; set; }
            /// <summary>
            /// Starts as the list cell text. PrelievoCodiceSDI overwrites it with the code read
            /// from the preview dialog, and getNomeFileFattura then uses that value for the SDI_
            /// folder.
            /// </summary>
            public string Sdi { get; set; }
            public string FattureConsegnate { get; set; }
            public string Link { get; set; }

            /// <summary>
            /// Key compared with listaFattureDaEscludere on the administrator path. Missing parts
            /// become "N/A", so number "12", date text D and a null supplier give "12" + D + "N/A",
            /// with no separators. Entries in the exclusion list must be built the same way to
            /// match.
            /// </summary>
            public string ChiaveFattura
            {
                get => (NumeroFattura ?? "N/A") + (DataEmissione ?? "N/A") + (IdentificativoFornitore ?? "N/A");
            }
            /// <summary>
            /// Same three parts joined with " - ", used only in log and error messages and never
            /// for matching.
            /// </summary>
            public string ChiaveFatturaPerLog
            {
                get => (NumeroFattura ?? "N/A") + " - " + (DataEmissione ?? "N/A") + " - " + (IdentificativoFornitore ?? "N/A");
            }
        }
        /// <summary>
        /// Options for one run, rebuilt by each entry point and read by the navigation methods
        /// through _parametriLancio. Lists default to empty, except listaSoggettiFiscali, whose
        /// null marks a run driven by listaCondomini (see EsecuzioneDaGeco).
        /// </summary>
        private class CParametriLancio
        {
            public DateTime pDataDa { get; set; }
            public DateTime pDataA { get; set; }
            public List<string> listaSdiEsclusi { get; set; } = new List<string>();
            public List<string> listaPIVAFornitori { get; set; } = new List<string>();
            public List<string> listaFattureDaEscludere { get; set; } = new List<string>();
            /// <summary>
            /// Chooses the intermediary path over the administrator path for a subject.
            /// NavigazioneFatture resets it to false, and ElaborazioneDiUnSingoloCondominioCaronte
            /// sets it from tipologiaUtente.
            /// </summary>
            public bool accessoCommercialista { get; set; } = false;
            public bool verificaCondomini { get; set; } = false;
            public bool separaPerSDI { get; set; } = false;
            public bool verificaDurc { get; set; } = false;
            public bool salvaPdfFattura { get; set; } = false;
            public bool convertiP7mInXml { get; set; } = false;
            public bool fattureAcquisto { get; set; } = false;
            public string tipologiaUtente { get; set; }
            /// <summary>
            /// Filled by SuddividiIntervalliDate during Validazione. It stays empty when
            /// verificaCondomini is set, so in that mode the period loops in both navigation paths
            /// run zero times.
            /// </summary>
            public List<CDateInterval> listaPeriodi { get; set; } = new List<CDateInterval> { };
            public List<CSoggettoFiscale> listaSoggettiFiscali { get; set; } = null;
            public List<CRichiestaDelega> listaRichiesteDelega { get; set; } = new List<CRichiestaDelega>();
        }

        /// <summary>
        /// Creates its own CGestoreLogin on the same form, so login, logout and page-load checks
        /// act on the same browser as this class.
        /// </summary>
        public CGestoreFatture(FrmEdge pformRef) : base(pformRef)
        {
            _gestoreLogin = new CGestoreLogin(pformRef);
        }

        public bool aderisciAutomaticamenteServizio { get; set; } = false;
        /// <summary>
        /// On by default, so every row about to be downloaded first goes through PrelievoCodiceSDI.
        /// A row is then skipped when its code is in CIstanzaScraping.ElencoSDITMax.
        /// </summary>
        public bool escludiSDITMax { get; set; } = true;
        /// <summary>
        /// When set and listaCondomini was empty at the start, NavigazioneFatture stops right after
        /// filling listaCondomini from the portal and processes no subject.
        /// </summary>
        public bool estraiSoloCondominiAmministrati { get; set; } = false;
        /// <summary>
        /// Subjects for runs without listaSoggettiFiscali. OttieniFattureXML replaces it with the
        /// caller's list, and EstrazioneElencoCondomini replaces it when that list is empty. It is
        /// also the denominator of progress percentages when listaSoggettiFiscali is null.
        /// </summary>
        public List<string> listaCondomini { get; set; } = new List<string>();
        /// <summary>
        /// AggiuntiFatturaAdElencoScaricate appends one entry for each downloaded file. Nothing in
        /// this class clears the list, so repeated runs on one instance add to earlier entries.
        /// </summary>
        public List<CDatiFattura> listaFatture { get; set; } = new List<CDatiFattura> { };

        /// <summary>
        /// 1-based position of the subject being processed. NavigazioneFatture raises it before
        /// each subject, and the per-row progress reports in both navigation paths reuse it.
        /// </summary>
        private int _counter = 0;
        private bool _lavoroFattureCS = false;
        private List<string> _listaFattureCSDaScaricare = new List<string>();
        /// <summary>
        /// True when no listaSoggettiFiscali was passed. NavigazioneFatture adds its "no invoices"
        /// warning only when this is false.
        /// </summary>
        private bool EsecuzioneDaGeco { get => (_parametriLancio.listaSoggettiFiscali == null); }

        /// <summary>
        /// Entry point for downloading, with steps in a fixed order: browser visibility, general
        /// and login data, _parametriLancio, authorization, then Validazione. Validazione needs
        /// _parametriLancio and fills listaPeriodi, and only after it does NavigazioneFatture start
        /// under StartOperazioneAnnullabile. A failed authorization or validation returns before
        /// any navigation, and any exception becomes an error result instead of propagating.
        /// </summary>
        public async Task<CEsitoOperazione> OttieniFattureXML(string pUserName, string pPassword, string pCodPin, DateTime pDataDa, DateTime pDataA, List<string> pCondomini, List<string> pFiltroPivaFornitore, List<string> pFattureDaEscludere, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, List<string> plistaSdiEsclusi = null, bool pMostraBrowser = false, bool pVerificaCondomini = false, IProgress<CProgressoElaborazione> pProgress = null, string pTipologiaUtente = "", List<CSoggettoFiscale> pListaSoggettiFiscali = null, bool pSeparaPerSDI = false, bool pVerificaDurc = false, bool pSalvaPdfFattura = false, bool pFattureAcquisto = false, bool pConvertiP7mInXml = false)
        {
            try
            {
                if (_lavoroFattureCS)
                {
                    pSalvaPdfFattura = false;
                    pConvertiP7mInXml = true;
                    pMostraBrowser = true;
                }
                if (pMostraBrowser) formRef.MostraFinestraBrowser(false);
                InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, pProgress);
                InizializzaDatiLogin(pUserName, pPassword, pCodPin);
                // A null plistaSdiEsclusi becomes an empty list, because the row filter reads its
                // Count. The supplier and exclusion lists are stored exactly as passed.
                _parametriLancio = new CParametriLancio
                {
                    pDataDa = pDataDa,
                    pDataA = pDataA,
                    verificaCondomini = pVerificaCondomini,
                    tipologiaUtente = pTipologiaUtente,
                    listaSoggettiFiscali = pListaSoggettiFiscali,
                    separaPerSDI = pSeparaPerSDI,
                    verificaDurc = pVerificaDurc,
                    salvaPdfFattura = pSalvaPdfFattura,
					convertiP7mInXml = pConvertiP7mInXml,
                    fattureAcquisto = pFattureAcquisto,

					listaSdiEsclusi = plistaSdiEsclusi ?? new List<string>(),
                    listaPIVAFornitori = pFiltroPivaFornitore,
                    listaFattureDaEscludere = pFattureDaEscludere,
                };
                listaCondomini = pCondomini;
                // Authorization runs before esitoOperazione is marked ok, so a refusal returns the
                // authorization result unchanged and starts no work.
                CEsitoOperazione esitoAuth = formRef.Autorizzazione();
                if (esitoAuth.esito != EsitoOperazioneEnum.ok)
                {
                    return esitoAuth;
                }

                esitoOperazione.esito = EsitoOperazioneEnum.ok;

                formRef.InizioLavoro();

                CEsitoOperazione esitoValidazioneInput = Validazione();
                if (esitoValidazioneInput.esito != EsitoOperazioneEnum.ok)
                {
                    return AssegnaEsitoErrore(
                        TipoErroreEnum.erroreparametriLogin,
                        string.Format("Errore nei parametri di lancio {0}", esitoValidazioneInput));
                }

				// The awaited result replaces esitoOperazione, so the caller gets the object that
				// the navigation methods filled with per-subject outcomes.
				return esitoOperazione = await StartOperazioneAnnullabile(NavigazioneFatture);
            }
            catch (Exception ex)
            {
                return AssegnaEsitoDaEccezione(ex, $"CGestoreFatture - OttieniFattureXML ");
            }
        }

		/// <summary>
		/// Entry point for submitting delegation requests. It sets up general and login data,
		/// including pCOD_SEG, stores only the request list in _parametriLancio and runs
		/// NavigazioneRichiesteDelega. It never calls Validazione, so no date checks run and no
		/// default credentials are loaded.
		/// </summary>
		public async Task<CEsitoOperazione> InviaRichiesteDelegheAsync(string pUserName, string pPassword, string pCodPin, string pPIVA, string pCOD_SEG, List<CRichiestaDelega> pListaRichieste, CancellationToken pCancellationToken, bool pMostraBrowser = false, string pUtenteLicenza = "", string pPasswordLicenza = "", bool pAttivaGestioneLicenze = false, IProgress<CProgressoElaborazione> pProgress = null)
		{
			try
			{
				if (pMostraBrowser) formRef.MostraFinestraBrowser(false);

				InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, pProgress);
                InizializzaDatiLogin(pUserName, pPassword, pCodPin, pCOD_SEG);

                _parametriLancio = new CParametriLancio
				{
					listaRichiesteDelega = pListaRichieste
				};
				esitoOperazione.esito = EsitoOperazioneEnum.ok;

                _parametriLancio.listaRichiesteDelega = pListaRichieste;
                formRef.InizioLavoro();

				bool checkParametriIngresso = true;
				// Credentials are trimmed only when all three are non-empty. Otherwise the values
				// already passed to InizializzaDatiLogin are kept as they are.
				if (!string.IsNullOrEmpty(pUserName) && !string.IsNullOrEmpty(pPassword) && !string.IsNullOrEmpty(pCodPin))
				{
					loginData.UserName = pUserName.Trim();
					loginData.Password = pPassword.Trim();
					loginData.CodicePin = pCodPin.Trim();
				}
				if (!checkParametriIngresso)
				{
					esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreparametriLogin, "Errore nei parametri d'ingresso. Login, password, codice pin");
					SegnalaAnomalia(esitoOperazione.descrizione);
					return esitoOperazione;
				}

				return esitoOperazione = await StartOperazioneAnnullabile(NavigazioneRichiesteDelega);
			}
			catch (Exception ex)
			{
				return AssegnaEsitoDaEccezione(ex, $"CGestoreFatture - InviaRichiesteDelegheAsync ");
			}
		}

		/// <summary>
		/// Extends the base checks. Date rules apply only outside verificaCondomini mode, where
		/// listaPeriodi is also built. Next, with no SPID and no credentials, the default user data
		/// is loaded when the form allows it. Finally a missing user name fails. Each failing check
		/// returns at once, so the checks after it don't run.
		/// </summary>
		protected override CEsitoOperazione Validazione()
		{
			CEsitoOperazione esitoControlliInput = base.Validazione();

			if (!_parametriLancio.verificaCondomini)
			{
				if (_parametriLancio.pDataDa == default || _parametriLancio.pDataA == default)
				{
					return esitoControlliInput.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, "Non fornita data iniziale e/o data finale");
				}
				if (_parametriLancio.pDataDa > _parametriLancio.pDataA)
				{
					return esitoControlliInput.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, "La data iniziale è successiva alla data finale");
				}
				// An end date after today is cut back to today only when the range starts before
				// today. A range from ten days ago to five days ahead becomes ten days ago to
				// today, while a range that starts tomorrow stays as given.
				if (_parametriLancio.pDataA > DateTime.Today && _parametriLancio.pDataDa < DateTime.Today)
				{
					_parametriLancio.pDataA = DateTime.Today;
				}
				SuddividiIntervalliDate(_parametriLancio.pDataDa, _parametriLancio.pDataA);
				Logga("periodi ottenuti:", LogGravitaEnum.dettagliato);
				foreach (CDateInterval periodo in _parametriLancio.listaPeriodi)
				{
					Logga("periodo: " + periodo.Inizio.ToString("dd/MM/yyyy") + " - " + periodo.Fine.ToString("dd/MM/yyyy"), LogGravitaEnum.dettagliato);
				}
			}

			// Applies only when SPID is off and user name, password and PIN are all empty. If any
			// one field is filled, the given values are kept and reach the user-name check below.
			if ((!formRef.AutenticazioneConSPID) && (string.IsNullOrEmpty(loginData.UserName) && string.IsNullOrEmpty(loginData.Password) && string.IsNullOrEmpty(loginData.CodicePin)))
			{
				if (formRef.AbilitatoUsoCaf())
				{
					// GestioneCafInterno is computed from the current user name before the next
					// line overwrites it with the decoded default.
					formRef.GestioneCafInterno = loginData.UserName != CUtility.Base64Decode(CDefaultUserData.UserName);
					loginData.UserName = CUtility.Base64Decode(CDefaultUserData.UserName);
					loginData.Password = CUtility.Base64Decode(CDefaultUserData.Password);
					loginData.CodicePin = CUtility.Base64Decode(CDefaultUserData.CodPin);
					loginData.CodiceSegreto = CUtility.Base64Decode(CDefaultUserData.COD_SEG);
				}
			}

			if (string.IsNullOrEmpty(loginData.UserName))
			{
				return esitoControlliInput.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, "Non fornito parametro in ingresso 'Nome Utente'");
			}
			else return esitoControlliInput;
		}

		/// <summary>
		/// Splits the range into consecutive blocks of three calendar months, with no gaps or
		/// overlaps, and cuts the last block at pFine. For example, 1 January to 15 July gives 1
		/// Jan–31 Mar, 1 Apr–30 Jun and 1 Jul–15 Jul. The navigation methods search each block
		/// separately. The list is cleared first, so a second call replaces the earlier periods.
		/// </summary>
		public void SuddividiIntervalliDate(DateTime pInizio, DateTime pFine)
		{
			_parametriLancio.listaPeriodi.Clear();

			DateTime pFineIntervallo = pInizio;
			DateTime inizioIntervallo = pInizio;

			// The loop runs while the next block starts on or before pFine, so a one-day range
			// gives a single period.
			while (inizioIntervallo <= pFine)
			{
				// Ends the block on the day before the same day three months later. From 31
				// January, AddMonths(3) gives 30 April because April has no 31st, so the block
				// ends 29 April and the next one starts 30 April.
				pFineIntervallo = inizioIntervallo.AddMonths(3).AddDays(-1);
				if (pFineIntervallo > pFine) { pFineIntervallo = pFine; }
				_parametriLancio.listaPeriodi.Add(new CDateInterval(inizioIntervallo, pFineIntervallo));
				inizioIntervallo = pFineIntervallo.AddDays(1);
			}
		}

		/// <summary>
		/// Tells the navigation loops whether a search produced a list to walk. It returns false
		/// when the over-limit notice is shown, when the page says no documents were found, or when
		/// any other alert text appears, which is recorded as a site error. It returns true only
		/// when all three alert queries yield nothing.
		/// </summary>
		public async Task<bool> VerificaEsitoRicercaFatture(string cfCondominio, CDateInterval periodo)
		{
			// The limit check must come first. Its notice is a p.alert with ng-binding, so it
			// would also match the '.alert.ng-binding' query below and be recorded as a generic
			// site error.
			bool presenzaLimite8000 = await VerificaPresenzaAvvisoLimiteNumeroFatture(cfCondominio);
			if (presenzaLimite8000)
			{
				return false;
			}

			await Task.Delay(800);

			string javascript = @"
				   var risultato = '';
				   var elems = document.querySelectorAll('.alert.ng-binding');
				   if (elems.length > 0) {
						risultato += elems[0].textContent;
				   }
				   elems = document.querySelectorAll('li.ng-binding');
				   if (elems.length > 0) {
						risultato += elems[0].textContent;
				   }
				   elems = document.querySelectorAll('p.alert-content');
				   if (elems.length > 0) {
						risultato += elems[0].textContent;
				   }
				   risultato;
				";
			// The value of the script's last expression is the result, and WebView2 returns it
			// JSON-encoded. An empty string therefore arrives as two quote characters, and a
			// missing value as null.
			string strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

			if (strResult == "null" || strResult == @"""""") return true;

			// The match runs on the lowered raw JSON text, so it is case-insensitive and the
			// surrounding quotes don't matter.
			if (strResult.ToLower().Contains("documenti non trovati"))
			{
				//non ci sono pagine da scaricare
				return false;
			}

			AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante la ricerca delle fatture per il soggetto fiscale " + cfCondominio + ", Errore sito AdE: '" + strResult + "'");
			return false;
		}

		/// <summary>
		/// Reads the total from a phrase of the form "su N totali"; for "... su 9500 totali" the
		/// result is 9500. int.Parse throws when the digits exceed the Int32 range.
		/// </summary>
		private int EstraiNumeroFattureTotaliOltre8000(string input)
		{
			// Define the regular expression pattern
			var pattern = @"su (\d+) totali";

			// Create a Regex object
			var regex = System.Text.RegularExpressions.Regex.Match(input, pattern);

			// Check if we found a match
			if (regex.Success)
			{
				// Extract the number from the matched group
				string numberPart = regex.Groups[1].Value;

				// Parse the string to an integer
				int result = int.Parse(numberPart);

				// Return the extracted number
				return result;
			}
			else
			{
				// Return something in case of no match
				return -1;
			}
		}

		/// <summary>
		/// Counts detail links on the page shown, one per invoice row. Administrator pages link
		/// with a relative ../fatture/dettaglio path and intermediary pages with a
		/// #/fatture/dettaglio route, chosen by _tipoProfiloAccesso. A non-numeric result is
		/// recorded and returned as -1, which makes both callers stop walking pages.
		/// </summary>
		private async Task<int> determinaQuanteFattureInPaginaCorrente(string cfCondominio, int pPagina)
		{
			string javascript = "debugger;";
			if (_tipoProfiloAccesso == EnumTipoProfiloAccesso.Amministratori)
			{
				javascript = @"document.querySelectorAll('[href*=""../fatture/dettaglio\""]').length;";
			}
			else
			{
				javascript = @"document.querySelectorAll('[href*=""#/fatture/dettaglio\""]').length;";
			}
			// A JSON number comes back as plain digits, so int.TryParse reads it directly without
			// deserialising.
			string strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			bool isNumeric = int.TryParse(strResult, out int quanteFattureInPagina);
			// Parse the string as an integer
			if (!isNumeric)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, string.Format("Impossibile ottenere il numero di fatture presenti nella pagina {0} dell'elenco fatture", pPagina));
				return -1;
			}

			return quanteFattureInPagina;
		}

		/// <summary>
		/// Looks through every info alert for the text saying that only the first results are
		/// shown, which marks a search above the portal's limit. The script returns a tag string so
		/// the JSON result deserialises to a plain string. Finding the notice records a sub-error
		/// before returning true.
		/// </summary>
		private async Task<bool> VerificaPresenzaAvvisoLimiteNumeroFatture(string cfCondominio)
		{
			var javascript = @"
                var trovaAvvisoPaginazione = function() {
                  var risultato = false;
                  var domEl = ""p.alert.alert-info.ng-binding"";
                  var quanti = document.querySelectorAll(domEl).length;
                  for (let i = 0; i < quanti; i++) {
                    var elemento = document.querySelectorAll(domEl)[i];
                    risultato = elemento.textContent.includes(""sono visualizzate le prime"");
                    if (risultato)
                      break;
                  }
                  return risultato;
                }
                trovaAvvisoPaginazione() ? 'TROVATO' : 'NONTROVATO';
            ";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			strResult = JsonSerializer.Deserialize<string>(strResult);
			bool limiteTrovato = strResult == "TROVATO";
			if (limiteTrovato)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Il numero di fatture in questo intervallo di date è troppo elevato ( maggiore di 8000) limitarsi ad un periodo più breve.", true);
			}
			return limiteTrovato;
		}

		/// <summary>
		/// Moves the list to its last page so that EstrazioneNumeroTotalePaginePaginazione can read
		/// the highest page number. The intermediary page has a setPage(totalPages) link, clicked
		/// only if it becomes visible. The administrator page is scanned for the page-link whose
		/// text is exactly 'Ultima pagina'.
		/// </summary>
		private async Task<bool> VaiAllUltimaPagina(string cfCondominio)
		{
			if (_tipoProfiloAccesso == EnumTipoProfiloAccesso.Commercialisti)
			{
				var domEl = "a[data-ng-click='vm.setPage(vm.pager.totalPages)']";
				var okEl = await formRef.WaitForVisibility(domEl, 10);
				if (okEl)
				{
					await formRef.querySelectorAllClick(domEl);
				}
				return true;
			}

			var javascript = @"
                    var trovaBottoneUltimaPagina = function() {
                      var risultato = false;
                      var quanti = document.querySelectorAll(""a.page-link"").length;
                      for (let i = 0; i < quanti; i++) {
                        var elemento = document.querySelectorAll(""a.page-link"")[i];
                        risultato = elemento.textContent === 'Ultima pagina';
                        if (risultato) {
                          elemento.click();
                          break;
                        }   
                      }
                      return risultato;
                    }

                    trovaBottoneUltimaPagina() ? 'TROVATO' : 'NONTROVATO';
                ";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			strResult = JsonSerializer.Deserialize<string>(strResult);
			{
				bool okEl = strResult == "TROVATO";
			}

			return true;
		}

		/// <summary>
		/// Returns (pages, invoices) for the current search, or (-1, -1) after recording the
		/// reason. It depends on _tipoProfiloAccesso and _idElementoPaginazionePagina, which only
		/// NavigazioneAmministratori and NavigazioneCommercialisti set, so one of them must already
		/// have started. The list is left on its first page, which is where the callers' page loops
		/// begin.
		/// </summary>
		private async Task<(int, int)> EstrazioneNumeroTotalePaginePaginazione(string cfCondominio)
		{
			bool okEl = await VaiAllUltimaPagina(cfCondominio);
			if (!okEl)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile determinare numero totale pagine dell'elenco fatture. Non trovato pulsante che rimanda all'ultima pagina");
				return (-1, -1);
			}

			if (_tipoProfiloAccesso == EnumTipoProfiloAccesso.Commercialisti)
			{
				okEl = await AttesaCheSpinnerSparisca();
				if (!okEl)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante l'attesa della conclusione del caricamento dell'elenco fatture.");
					return (-1, -1);
				}
			}

			// Counts the page-number elements after the jump; the last of them carries the highest
			// page's label.
			string javascript = "document.querySelectorAll(\"" + _idElementoPaginazionePagina + "\").length";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

			bool isNumerico = int.TryParse(strResult, out int numeroPagine);
			if (!isNumerico)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante la determinazione del numero totale di pagine dell'elenco fatture");
				return (-1, -1);
			}
			// Index numeroPagine - 1 picks the last page element. Its text, such as "pagina 3", is
			// matched by the pattern below.
			javascript = string.Format("document.querySelectorAll(\"{0}\")[{1}].textContent", _idElementoPaginazionePagina, numeroPagine - 1);
			strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			strResult = JsonSerializer.Deserialize<string>(strResult);
			string pattern = "";
			// The two layouts differ in the capitalisation of the label, and the pattern is
			// case-sensitive: "Pagina 3" matches on the administrator page, "pagina 3" on the
			// other.
			if (_tipoProfiloAccesso == EnumTipoProfiloAccesso.Amministratori)
			{
				pattern = @"Pagina (\d+)";
			}
			else
			{
				pattern = @"pagina (\d+)";
			}
			var match = System.Text.RegularExpressions.Regex.Match(strResult, pattern);
			if (!match.Success)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore nel parsing del testo dell'ultima pagina presente in elenco.");
				return (-1, -1);
			}
			string result = match.Groups[1].Value;

			isNumerico = int.TryParse(result, out int numeroTotalePagine);
			if (!isNumerico)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante la determinazione del numero totale di pagine dell'elenco fatture");
				return (-1, -1);
			}

			int quanteFatture = await determinaQuanteFattureInPaginaCorrente(cfCondominio, numeroTotalePagine);
			if (quanteFatture == -1)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, $"Errore nel conteggio delle fatture presenti nella pagina {numeroTotalePagine}.");
				return (-1, -1);
			}
			// Assumes full pages of 50 rows before the last one. With 3 pages and 12 rows on the
			// last page, the total is (3 - 1) * 50 + 12 = 112.
			quanteFatture = (numeroTotalePagine - 1) * 50 + quanteFatture;

			// Goes back to page one because both callers start their page loop at index 0 and then
			// only move forward.
			okEl = await VaiAllaPrimaPagina();

			return (numeroTotalePagine, quanteFatture);
		}

		/// <summary>
		/// Waits until the element with id spinner has inline display 'none', passing a timeout
		/// argument of 30. The intermediary path waits this way after searches, page changes and
		/// navigation.
		/// </summary>
		private async Task<bool> AttesaCheSpinnerSparisca()
		{
			return await formRef.WaitForCondition("document.getElementById(\"spinner\").style.display", pTesto => pTesto == "none", 30);
		}

		/// <summary>
		/// Uses three probes of the home page to decide whether the subject has joined the invoice
		/// service, and joins it when needed. In verificaCondomini mode it only records the join
		/// state and returns true. Otherwise, a join link with no success message starts the join
		/// dialog: open it, tick the checkbox, submit, then wait for the acceptance text. It
		/// returns false when a dialog step is missing or when neither the list link nor the join
		/// link is found, and NavigazioneCommercialisti then stops for this subject.
		/// </summary>
		private async Task<bool> RisolviRichiestaAdesione(string cfCondominio, string idElencoFatture)
		{
			string javascript = "";
			string strResult = "";

			//verifica se presente link elenco fatture
			bool presenzaLinkElencoFatture = await formRef.WaitForVisibility(idElencoFatture, 4);
			//verifica se presente link aderisci
			bool presenzaAdesione = await formRef.querySelectorAll("[href='#/home/adesione'].ng-scope");
			//verifica se presente messaggio di richiesta di adesione effettuata
			bool presenzaAdesioneEffettuata = await formRef.querySelectorAllWithText(".alert.alert-success.ng-binding.ng-scope", "textContent", "Hai aderito", false);
			Logga("presenzaLinkElencoFatture=" + presenzaLinkElencoFatture, LogGravitaEnum.dettagliato);
			Logga("presenzaAdesioneEffettuata=" + presenzaAdesioneEffettuata, LogGravitaEnum.dettagliato);
			Logga("presenzaAdesione=" + presenzaAdesione, LogGravitaEnum.dettagliato);
			if (!presenzaAdesione) await formRef.WaitForVisibility("[href='#/home/adesione'].ng-scope", 2);
			if (_parametriLancio.verificaCondomini)
			{
				if (presenzaLinkElencoFatture || presenzaAdesione)
				{
					// A join link without the list link means the subject has not joined. This is
					// recorded as the subject's state, and the method still returns true.
					bool mancaAdesione = presenzaAdesione && !presenzaLinkElencoFatture;
					if (mancaAdesione)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.adesioneFattureNonEffettuata, "Non è stata effettuata l'adesione al servizio di consultazione e acquisizione delle fatture elettroniche");
						return true;
					}
					bool okMessaggioAdesione = await formRef.querySelectorAll("p.alert.ng-binding");
					if (!okMessaggioAdesione)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.adesioneFattureNonEffettuata, "Non è possibile determinare lo stato dell'adesione al servizio di consultazione e acquisizione delle fatture elettroniche.");
						return true;
					}
					await GestioneMessaggioAdesione(cfCondominio, true);
					return true;
				}
			}
			if (presenzaAdesione && !presenzaAdesioneEffettuata)
			{
				//adesione servizi fattura
				Logga("l'elaborazione del soggetto fiscale '" + cfCondominio + "' richiede adesione al servizio", LogGravitaEnum.per_utente);
				javascript = @"document.querySelectorAll(""[href='#/home/adesione'].ng-scope"")[0].click();";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
				bool bOkFormAdesione = await formRef.WaitForVisibility("[data-target='#modale-adesione']", 30);
				if (!bOkFormAdesione)
				{
					formRef.MostraFinestraBrowser(false);
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non è stato possibile trovare il bottone per aderire al servizio fatturazione");
					return false;
				}
				bool okAdesione = false;
				javascript = @"document.querySelectorAll(""[data-target='#modale-adesione']"")[0].click();";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
				bool okHoLetto = await formRef.WaitForVisibility("[data-ng-model='vm.checkboxAdesione']", 30);
				if (!okHoLetto)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non è stato possibile trovare il flag 'ho letto' in accettazione adesione");
					return false;
				}

				javascript = @"document.querySelectorAll(""[data-ng-model='vm.checkboxAdesione']"")[0].click();";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

				// Replacing window.confirm makes any confirmation prompt raised by the submit
				// button answer yes without showing a dialog.
				javascript = @"                              
							window.confirm = function(){ return true; };     
							document.querySelectorAll(""#button-adesione"")[0].click();";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

				// Success is detected only by this text. If it never appears, okAdesione stays
				// false and the false return stops processing of the subject.
				okAdesione = await formRef.WaitForVisibilityText("p.alert-success.ng-binding", "textContent", "La richiesta di adesione è stata presa in carico in data", 30);
				if (okAdesione)
				{
					Logga("L'adesione al servizio di fatturazione elettronica per il soggetto fiscale " + cfCondominio + " è avvenuta con successo", LogGravitaEnum.successo);
					await GestioneMessaggioAdesione(cfCondominio, true);
					return true;
				}
				return okAdesione;
			}
			if (!presenzaLinkElencoFatture && !presenzaAdesione)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non è stato possibile trovare il link all'elenco delle fatture e nemmeno il link per aderire al servizio fatturazione");
				return false;
			}
			return true;
		}

		/// <summary>
		/// Dispatches on _tipoProfiloAccesso. Any value other than Commercialisti, including the
		/// unset default, uses the administrator version.
		/// </summary>
		private async Task<bool> VaiAllaPrimaPagina()
		{
			if (_tipoProfiloAccesso == EnumTipoProfiloAccesso.Commercialisti) return await VaiAllaPrimaPaginaCommercialisti();
			return await VaiAllaPrimaPaginaAmministratori();
		}

		private async Task<bool> VaiAllaProssimaPagina()
		{
			if (_tipoProfiloAccesso == EnumTipoProfiloAccesso.Commercialisti) return await VaiAllaProssimaPaginaCommercialisti();
			return await VaiAllaProssimaPaginaAmministratori();
		}

		/// <summary>
		/// Clicks the setPage(1) link and waits for the spinner. It returns false when the link is
		/// not visible in time or the spinner doesn't clear.
		/// </summary>
		private async Task<bool> VaiAllaPrimaPaginaCommercialisti()
		{
			//non usare URL precisi, l'elenco inizialmente di 10 elementi potrebbe diventaro 5 o 100
			var domId = "a[data-ng-click='vm.setPage(1)']";
			var idPresente = await formRef.WaitForVisibility(domId, 30);
			if (!idPresente)
			{
				return false;
			}
			string javascript = "document.querySelectorAll(\"" + domId + "\")[0].click();";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			var okSpinner = await AttesaCheSpinnerSparisca();
			if (!okSpinner)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Scans page-link anchors for the exact text 'Prima Pagina', with both words capitalised,
		/// and clicks the first match.
		/// </summary>
		private async Task<bool> VaiAllaPrimaPaginaAmministratori()
		{
			var javascript = @"
                    var trovaBottonePrimaPagina = function() {
                      var risultato = false;
                      var quanti = document.querySelectorAll(""a.page-link"").length;
                      for (let i = 0; i < quanti; i++) {
                        var elemento = document.querySelectorAll(""a.page-link"")[i];
                        risultato = elemento.textContent === 'Prima Pagina';
                        if (risultato) {
                          elemento.click();
                          break;
                        }   
                      }
                      return risultato;
                    }

                    trovaBottonePrimaPagina() ? 'TROVATO' : 'NONTROVATO';
                ";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			strResult = JsonSerializer.Deserialize<string>(strResult);
			bool okEl = strResult == "TROVATO";
			return true;
		}

		/// <summary>
		/// Clicks the setPage(currentPage + 1) link, so the move is relative to the page currently
		/// shown. Callers must be on the previous page for their page index to match the page
		/// displayed.
		/// </summary>
		private async Task<bool> VaiAllaProssimaPaginaCommercialisti()
		{
			//non usare URL precisi, l'elenco inizialmente di 10 elementi potrebbe diventaro 5 o 100
			var domId = "a[data-ng-click='vm.setPage(vm.pager.currentPage + 1)']";
			var idPresente = await formRef.WaitForVisibility(domId, 30);
			if (!idPresente)
			{
				return false;
			}
			string javascript = "document.querySelectorAll(\"" + domId + "\")[0].click();";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			var okSpinner = await AttesaCheSpinnerSparisca();
			if (!okSpinner)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Uses the same selector and spinner wait as VaiAllaProssimaPaginaCommercialisti.
		/// </summary>
		private async Task<bool> VaiAllaProssimaPaginaAmministratori()
		{
			var domId = "a[data-ng-click='vm.setPage(vm.pager.currentPage + 1)']";
			var idPresente = await formRef.WaitForVisibility(domId, 30);
			if (!idPresente)
			{
				return false;
			}
			string javascript = "document.querySelectorAll(\"" + domId + "\")[0].click();";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			var okSpinner = await AttesaCheSpinnerSparisca();
			if (!okSpinner)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Runs the intermediary-profile search for one subject. It opens the consultation home,
		/// handles a session error and service joining, and opens received invoices (or issued ones
		/// with fattureAcquisto). Then, for each period, it sets the dates, searches, counts pages
		/// and processes every row. It returns false for failures before the period loop and on
		/// cancellation. Most failures inside the period loop are recorded and break out of it, and
		/// the method still returns true. Each kept row is opened, optionally checked for its SDI
		/// code, fetched over HTTP and added to listaFatture.
		/// </summary>
		private async Task<bool> NavigazioneCommercialisti(string cfCondominio)
		{
			// Sets the profile and the page-number selector read by the shared pagination helpers;
			// both must be set before any of those helpers runs.
			_tipoProfiloAccesso = EnumTipoProfiloAccesso.Commercialisti;
			_idElementoPaginazionePagina = "a[data-ng-click='vm.setPage(page)']";

			string javascript = "";
			string strResult = "";

			// The v parameter carries the current Unix time, so each visit uses a different URL.
			string urlFatture = string.Format("https://ivaservizi.agenziaentrate.gov.it/cons/cons-web/?v={0}/home", CIstanzaScraping.GetUnixTime());
			await formRef.NavigaEAttendiPagina(urlFatture, 30);

			// fattureAcquisto selects the issued-invoices link, otherwise the received-invoices
			// link is used. The same selector is clicked below and is passed to
			// RisolviRichiestaAdesione.
			string idElencoFatture = _parametriLancio.fattureAcquisto == true ? "a.show[href='#/fatture/emesse']" : "a.show[href='#/fatture/ricevute']";

			bool okElencoFatture = await formRef.WaitForVisibility(idElencoFatture, 30) && await formRef.WaitForVisibility("#homepage", 30);
			if (!okElencoFatture)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile raggiungere pagina 'Home Consultazione' fatture. (non trovato link con dicitura 'le tue fatture ricevute' )");
				return false;
			}
			// When the portal lands on its login-error page, the code clicks that page's first
			// link. Finding the consultation heading afterwards counts as a recovered session.
			if (formRef.getCurrentUrl() == "https://ivaservizi.agenziaentrate.gov.it/common/fc-static-web/error-login.html")
			{
				javascript = "document.querySelectorAll(\"a\")[0].click();";
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				bool okRecuperataNavigazione = await formRef.WaitForVisibilityText("h1.ng-scope", "textContent", "Home Consultazione", 30);
				if (!okRecuperataNavigazione)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Sessione scaduta");
					return false;
				}
			}
			await AttesaCheSpinnerSparisca();
			bool okAdesione = await RisolviRichiestaAdesione(cfCondominio, idElencoFatture);
			if (!okAdesione)
			{
				return false;
			}
			Logga("click su fatture ricevute", LogGravitaEnum.dettagliato);
			javascript = "document.querySelectorAll(\"" + idElencoFatture + "\")[0].click();";
			strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			await AttesaCheSpinnerSparisca();
			bool okDataDal = await formRef.WaitForVisibility("#dal", 30);
			if (!okDataDal)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile raggiungere pagina elenco fatture. (non trovato id '#dal' )");
				return false;
			}
			// altro controllo per verificare se siamo in una pagina di errore di login
			if (formRef.getCurrentUrl() == "https://ivaservizi.agenziaentrate.gov.it/common/fc-static-web/error-login.html")
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Sessione scaduta");
				return false;
			}
			await AttesaCheSpinnerSparisca();
			Logga("dopo click su fatture ricevute o emesse", LogGravitaEnum.dettagliato);

			// qui gestione se non appare il pulsante di fatture ricevute
			okDataDal = await formRef.WaitForVisibility("#dal", 30);
			// If the date field is still missing after the second wait, one more click on the
			// received-invoices link is tried before giving up on this subject.
			if (!okDataDal)
			{
				okElencoFatture = await formRef.WaitForVisibility("a.show[href='#/fatture/ricevute']" , 10);
				if (okElencoFatture)
				{
					await formRef.querySelectorAllClick("a.show[href='#/fatture/ricevute']");
					await Task.Delay(600);
					okDataDal = await formRef.WaitForVisibility("#dal", 10);
				}
                if (!okDataDal)
                {
                    AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile trovare #dal (data inizio estrazione dati)");
                    return false;
                }
			}

            // One search per period from SuddividiIntervalliDate. A period whose search shows no
            // results, an alert or a limit notice is skipped with continue.
            foreach (CDateInterval periodo in _parametriLancio.listaPeriodi)
			{
				bool okImpostazioneDate = await ImpostazioneIntervalloDate(periodo, "dal", "al");
				if (!okImpostazioneDate)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante l'impostazione delle date");
					break;
				}
				await formRef.querySelectorAllClick("button[type='submit']");
				await AttesaCheSpinnerSparisca();
				// Either the pagination bar or an alert counts as a finished search.
				// VerificaEsitoRicercaFatture then works out which one appeared.
				bool okPaginazioneOErrore = await formRef.WaitForVisibilityAlternativeValues("nav[aria-label='Paginazione elenco fatture']", ".alert.ng-binding", 30);
				if (!okPaginazioneOErrore)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante l'estrazione dell'elenco fatture");
					break;
				}
				await Task.Delay(1000);
				Logga("dopo click su cerca", LogGravitaEnum.dettagliato);
				bool esitoRicerca = await VerificaEsitoRicercaFatture(cfCondominio, periodo);
				if (!esitoRicerca)
				{
					continue;
				}
				else
				{
					//oltre alla non presenza del div con classe nofatture, da verificare anche di aver trovato il div della paginazione
					bool okPaginazione = await formRef.WaitForVisibility("nav[aria-label='Paginazione elenco fatture']", 10);
					if (!okPaginazione)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non trovato elemento paginazione in elenco fatture");
						break;
					}
					Logga("prima di loop fatture...", LogGravitaEnum.dettagliato);
					Logga("paginazione: determino quante pagine di fatture ci sono", LogGravitaEnum.dettagliato);

					var (quantePagine, quanteFattureTotali) = await EstrazioneNumeroTotalePaginePaginazione(cfCondominio);
					Logga($"paginazione: determino quante pagine di fatture ci sono.... pagine: {quantePagine} fatture totali: " + (quanteFattureTotali).ToString(), LogGravitaEnum.dettagliato);

					if (quantePagine == -1)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile determinare il numero di pagine dell'elenco fatture");
						break;
					}

					Logga(string.Format("Numero fatture trovate: {0} nel periodo ", quanteFattureTotali) + periodo.Inizio.ToString("dd/MM/yyyy") + " - " + periodo.Fine.ToString("dd/MM/yyyy"), LogGravitaEnum.per_utente);
					bool bOltre8000 = await VerificaPresenzaAvvisoLimiteNumeroFatture(cfCondominio);
					if (bOltre8000)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Il numero di fatture in questo intervallo di date è troppo elevato ( maggiore di 8000) limitarsi ad un periodo più breve.");
						break;
					}
					Logga("Elaborazione delle pagine della paginazione...", LogGravitaEnum.dettagliato);

					// Page 0 is the page left by EstrazioneNumeroTotalePaginePaginazione, and each
					// later index first moves one page forward. A failed move stops the page loop
					// but not the period loop.
					for (int indicePagina = 0; indicePagina < quantePagine; indicePagina++)
					{
						Logga("tratto le pagine della paginazione...pagina: " + indicePagina.ToString(), LogGravitaEnum.dettagliato);

						// se non sono su pagina 0, vado alla prossima					
						if (indicePagina > 0)
						{
							bool okPagina = await VaiAllaProssimaPagina();
							if (!okPagina)
							{
                                AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile passare alla pagina successiva");
								break;
							}
						}

						Logga("determino quante fatture ci sono nella pagina: " + indicePagina.ToString(), LogGravitaEnum.dettagliato);
						int quanteFattureInPagina = await determinaQuanteFattureInPaginaCorrente(cfCondominio, indicePagina);
						if (quanteFattureInPagina == -1)
						{
							break;

						}
						Logga(string.Format("Numero fatture trovate nella pagina {0}: {1}", indicePagina, quanteFattureInPagina), LogGravitaEnum.dettagliato);
						for (int indiceFattura = 0; indiceFattura < quanteFattureInPagina; indiceFattura++)
						{
							// Cancellation is checked before every row. It records the subject as
							// interrupted and returns false, and the calling method then adds its
							// own generic site error too.
							if ((cancellationToken != null) && (cancellationToken.IsCancellationRequested))
							{
								CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "procedura interrotta dall'utente");
								SegnalaAnomalia(subEsito.descrizione);
								return false;
							}
							// 0-based position across pages, assuming 50 rows per page: row 4 of
							// page 2 gives 2 * 50 + 4 = 104. It is used only in the progress text.
							int indiceFatturaAssoluto = (indicePagina * 50) + indiceFattura;
							if (progress != null)
							{
								// The percentage comes from the subject counter, not the invoice
								// index. With _counter 2 and 3 subjects, the integer result is 2 *
								// 100 / 3 = 66.
								int totaleSoggetti = _parametriLancio.listaSoggettiFiscali?.Count ?? listaCondomini.Count;
								progress.Report(new CProgressoElaborazione
								{
									NumeroElemento = _counter,
									PercentualeAvanzamento = _counter * 100 / totaleSoggetti,
									TotaleElementi = totaleSoggetti,
									MessaggioPersonalizzato = "Elaborazione soggetto fiscale " + cfCondominio + " " + string.Format("({0} di {1}) ", _counter, totaleSoggetti) + string.Format("Fattura {0} di {1}", indiceFatturaAssoluto, quanteFattureTotali)
								});
							}
							// Reads the row at the same 0-based index that is used below to click
							// its detail link, so both must refer to the same row.
							var riga = await EstraiCampiRigaCommercialisti(indiceFattura);
							if (riga == null)
							{
								Logga("Errore in 'EstraiCampiRigaCommercialisti', lettura dati della fattura non riusciti.", LogGravitaEnum.dettagliato);
								AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile leggere i dati della fattura, riprovare in un altro momento");
							}
							else
							{

								if (_lavoroFattureCS)
								{
									if (!riga.NumeroFattura.StartsWith("CS"))
									{
										Logga("scarto la fattura perché il numero non inizia con 'CS'", LogGravitaEnum.dettagliato);
										continue;
									}
									if (_listaFattureCSDaScaricare.Count > 0)
									{
										if (!_listaFattureCSDaScaricare.Contains(riga.NumeroFattura))
										{
											Logga("Fattura non elaborata perché non è nell'elenco delle fatture CS da scaricare", LogGravitaEnum.dettagliato);
											continue;
										}
									}
								}

								// The SDI exclusion list applies only when files are not split by
								// SDI. A row is skipped when any excluded entry contains the row's
								// Sdi text, so an empty Sdi matches every entry.
								if (!_parametriLancio.separaPerSDI)
								{
									if (_parametriLancio.listaSdiEsclusi.Count > 0)
									{
										if (_parametriLancio.listaSdiEsclusi.Any(e => e.Contains(riga.Sdi)))
										{
											Logga("Fattura non elaborata perché lo Sdi '" + riga.Sdi + "' è da escludere", LogGravitaEnum.dettagliato);
											continue;
										}
									}
								}

								Logga("Filtro fatture da escludere, count = " + _parametriLancio.listaFattureDaEscludere.Count, LogGravitaEnum.dettagliato);
								if (_parametriLancio.listaFattureDaEscludere.Count > 0)
								{
									// Builds the exclusion key from the raw values without the
									// "N/A" replacement that ChiaveFattura uses, so a null part
									// adds nothing to the key here.
									string chiaveFattura = riga.NumeroFattura + riga.DataEmissione + riga.IdentificativoFornitore;
									if (_parametriLancio.listaFattureDaEscludere.Contains(chiaveFattura))
									{
										Logga("Fattura non elaborata perché in elenco fatture da non scaricare", LogGravitaEnum.dettagliato);
										continue;
									}
								}
								// A non-empty supplier list keeps only rows whose supplier
								// identifier contains one of its entries; every other row is
								// skipped.
								if (_parametriLancio.listaPIVAFornitori.Count > 0)
								{
									//escludi se non è presente in lista
									if (!_parametriLancio.listaPIVAFornitori.Any(e => riga.IdentificativoFornitore.Contains(e)))
									{
										Logga("Fattura non elaborata perché la partiva iva del fornitore (" + riga.IdentificativoFornitore + ") non è da includere", LogGravitaEnum.dettagliato);
										continue;
									}
								}
								// Opens the row's detail view. The index counts detail links on
								// the current page, which lines up with the row index when each
								// row has exactly one such link.
								javascript = @"document.querySelectorAll('[href*=""#/fatture/dettaglio""]')
                                        [<<indice>>].click();".Replace("<<indice>>", indiceFattura.ToString());
								strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

								// Waits for the download link on the detail page. Without it the
								// browser goes back to the list and the next row is tried.
								bool okFileFattura = await CercaDiAccedereADownloadFattura(cfCondominio, riga);
								if (!okFileFattura)
								{
									await TornaAElencoFattureCommercialisti(cfCondominio);
									continue;
								}
								// The SDI code is read from the preview only when SDI-based
								// exclusion or SDI folders are in use. A failed read records a
								// notice, and the download still goes ahead with the Sdi value the
								// row already has.
								if (escludiSDITMax || _parametriLancio.separaPerSDI)
								{
									string SDIFattura = string.Empty;
									var esitoLetturaSDI = await PrelievoCodiceSDI(cfCondominio, riga);
									if (!esitoLetturaSDI.IsOk)
									{
										Logga(esitoLetturaSDI.descrizione, LogGravitaEnum.warning);
										CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.avviso, TipoErroreEnum.licenzaCondominioNonPresente, esitoLetturaSDI.descrizione);
									}
									else
									{
										SDIFattura = esitoLetturaSDI.datoAggiuntivo as string;
										if (escludiSDITMax && CIstanzaScraping.ElencoSDITMax.Contains(SDIFattura))
										{
											Logga("Scarto la fattura '" + riga.NumeroFattura + " - " + riga.DataEmissione + "' perché si tratta di una fattura già archiviata/gestita da GeCo. Sdi Fattura: " + SDIFattura, LogGravitaEnum.dettagliato);
											await TornaAElencoFattureCommercialisti(cfCondominio);
											continue;
										}
									}
								}
								// On success the saved path comes back in datoAggiuntivo and is
								// handed to AggiuntiFatturaAdElencoScaricate.
								var esitoDownloadFattura = await ScaricaFileFatturaCommercialisti(cfCondominio, riga);
								if (esitoDownloadFattura.esito != EsitoOperazioneEnum.ok)
								{
									Logga("Errore download fattura " + riga.NumeroFattura + " - " + riga.DataEmissione + " : " + strResult + " " + esitoDownloadFattura.descrizione, LogGravitaEnum.errore);
									await TornaAElencoFattureCommercialisti(cfCondominio);
									continue;
								}
								else
								{
									// This counter decides whether NavigazioneFatture adds its
									// final "no invoices" warning.
									_numeroFattureScaricate += 1;
									await AggiuntiFatturaAdElencoScaricate(riga, esitoDownloadFattura.datoAggiuntivo as string, cfCondominio);									
									Logga("fine download fattura", LogGravitaEnum.dettagliato);
									await TornaAElencoFattureCommercialisti(cfCondominio);
									Logga("torno indietro a elenco fatture", LogGravitaEnum.dettagliato);
									javascript = @"document.querySelectorAll('[data-ng-click=""vm.backtoLista()""]')[0].click();";
									strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
								}
							}
						}
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Turns a downloaded row into a CDatiFattura and appends it to listaFatture.
		/// salvaPdfFattura runs the file through ConvertXMLtoPdf; otherwise convertiP7mInXml runs
		/// it through convertiP7mToXml. The two are exclusive, so setting both skips the p7m step.
		/// A successful converter supplies the XML path used afterwards, and a failed one is
		/// recorded while the downloaded path is kept. Only a .xml path is parsed for structured
		/// data, and the entry is added even when parsing fails.
		/// </summary>
		private async Task<bool> AggiuntiFatturaAdElencoScaricate(CRigaElencoFatture pRiga, string pPercorsoFileXml, string pCfSoggetto)
		{

			CDatiFattura datiFattura = new CDatiFattura();
			datiFattura.CodiceSoggettoFiscale = pCfSoggetto;
			datiFattura.TipoFattura = pRiga.TipoDocumento;
			datiFattura.TipoDocumento = pRiga.TipoDocumento;
			datiFattura.NumeroFattura = pRiga.NumeroFattura;
			datiFattura.DataEmissione = pRiga.DataEmissione;
			datiFattura.IdentificativoFornitore = pRiga.IdentificativoFornitore;
			datiFattura.NomeFornitore = pRiga.NomeFornitore;
			datiFattura.Imponibile = pRiga.Imponibile;
			datiFattura.Imposta = pRiga.Imposta;
			datiFattura.FattureConsegnate = pRiga.FattureConsegnate;
			datiFattura.SdiFile = pRiga.Sdi;
			string percorsoXml = pPercorsoFileXml;
			string percorsoPdf = "";
			if (_parametriLancio.salvaPdfFattura)
			{
				CStampaPdfFatture stampantePdf = new CStampaPdfFatture();
				var esitoConvertiPdf = await stampantePdf.ConvertXMLtoPdf(pPercorsoFileXml);
				if (!esitoConvertiPdf.IsOk)
				{
					CEsitoSoggetto sottoEsito = AggiungiSottoEsitoErrore(pCfSoggetto, TipoErroreEnum.nonDefinito, "errore durante la conversione in pdf del file xml: " + pPercorsoFileXml + " " + esitoConvertiPdf.descrizione);
					Logga(sottoEsito.descrizione, LogGravitaEnum.errore);
				}
				else
				{
					// esistono documenti non pdf che possono essere convertiti eg: fatture gestore energia .RM
					var pPercorsoPdf = esitoConvertiPdf.datoAggiuntivo;
					percorsoXml = stampantePdf.nomeFileXml;
					percorsoPdf = stampantePdf.nomeFilePdf;
					Logga("ok conversione in pdf del file xml " + pPercorsoFileXml, LogGravitaEnum.successo);
				}
			}
            else if (_parametriLancio.convertiP7mInXml)
            {
                CStampaPdfFatture stampantePdf = new CStampaPdfFatture();

                var esitoConvertiP7mToXml = await stampantePdf.convertiP7mToXml(pPercorsoFileXml, "", true);

                if (esitoConvertiP7mToXml.IsOk)
                {
                    percorsoXml = stampantePdf.nomeFileXml;
                    Logga("ok conversione in xml del file p7m " + pPercorsoFileXml, LogGravitaEnum.successo);
                }
                else
                {
                    CEsitoSoggetto sottoEsito = AggiungiSottoEsitoErrore(pCfSoggetto, TipoErroreEnum.nonDefinito, "errore durante la conversione in xml del file p7m: " + pPercorsoFileXml + " " + esitoConvertiP7mToXml.descrizione);
                    Logga(sottoEsito.descrizione, LogGravitaEnum.errore);
                }
            }
			// The extension is lowered before the comparison, so .XML and .xml both qualify. A
			// .p7m or any other file leaves datiFatturaADE unset.
			if (Path.GetExtension(percorsoXml).ToLower() == ".xml".ToLower())
			{
				var (esitoDeserializza, fattura) = CDatiFatturaADE.LeggiDatiFatturaDaFileXML(percorsoXml);
				if (esitoDeserializza.esito == EsitoOperazioneEnum.ok)
				{
					datiFattura.datiFatturaADE = fattura;
					string nomeParlante = "ok parsing Fattura numero " + fattura.numero + " del " + fattura.data + " CedentePrestatore " + fattura.denominazioneCedentePrestatore + "  " + fattura.denominazioneCessionarioCommittente;
					Logga(nomeParlante, LogGravitaEnum.successo);
					// NomeCliente is filled only from parsed XML data, so it stays unset for files
					// that were not parsed.
					datiFattura.NomeCliente = datiFattura.datiFatturaADE.denominazioneCessionarioCommittente;
				}
			}
			datiFattura.PercorsoFileXmlScaricato = percorsoXml;
			datiFattura.PercorsoFilePdfScaricato = percorsoPdf;
			listaFatture.Add(datiFattura);
			return true;
		}

		/// <summary>
		/// Returns from the detail view on the administrator page. It clicks #tornaIndietro, waits
		/// for the pagination element, then pauses 500 ms. It returns false, with a recorded error,
		/// when the button or the pagination never shows.
		/// </summary>
		private async Task<bool> TornaAElencoFatture(string cfCondominio)
		{
			string elemButton = "#tornaIndietro";
			bool oklinkIndietro = await formRef.WaitForVisibility(elemButton, 30);
			if (oklinkIndietro)
			{
				Logga("torno indietro a elenco fatture", LogGravitaEnum.dettagliato);
				await formRef.querySelectorAllClick(elemButton);
				bool okPaginazione = await formRef.WaitForVisibility(_idElementoPaginazione, 30);
				if (!okPaginazione)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non trovato elemento paginazione in elenco fatture, dopo ritorno a elenco fatture");
					return false;
				}
				await Task.Delay(500);
				return true;
			}
			AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non trovato link per ritorno a elenco fatture");
			return false;
		}

		/// <summary>
		/// Returns from the detail view on the intermediary page. It clicks the backtoLista
		/// control, pauses 300 ms and waits for the pagination bar.
		/// </summary>
		private async Task<bool> TornaAElencoFattureCommercialisti(string cfCondominio)
		{
			bool oklinkIndietro = await formRef.WaitForVisibility("[data-ng-click='vm.backtoLista()']", 30);
			if (oklinkIndietro)
			{
				Logga("torno indietro a elenco fatture", LogGravitaEnum.dettagliato);
				string javascript = @"document.querySelectorAll('[data-ng-click=""vm.backtoLista()""]')[0].click();";
				string strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await Task.Delay(300);
				bool okPaginazione = await formRef.WaitForVisibility("nav[aria-label='Paginazione elenco fatture']", 30);
				if (!okPaginazione)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non trovato elemento paginazione in elenco fatture, dopo ritorno a elenco fatture");
					return false;
				}
				return true;
			}
			AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non trovato link per ritorno a elenco fatture");
			return false;
		}

		/// <summary>
		/// Collects the inner text of up to the first two message elements shown by msgCtrl. It
		/// returns false when any text was found and true when none was.
		/// </summary>
		private async Task<bool> VerificaErroriFattura()
		{
			string javascript = @"
								var result = '';
								var arr = document.querySelectorAll(""[data-ng-if='msgCtrl.messages'].ng-show"");
								const[alert1,alert2] = arr;
								if (arr.length > 0) {
									if (alert1) {
										result += alert1.innerText;
									}
									if (alert2) {
										result += alert2.innerText;
									}                                                            
								}
								result;
							";
			string strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			strResult = JsonSerializer.Deserialize<string>(strResult);
			if (!string.IsNullOrEmpty(strResult))
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Reads the first alert paragraph, with the selector chosen by pCommercialisti, removes
		/// newlines and tabs, and records an outcome from it. In verificaCondomini mode the text
		/// before "Vai all'adesione" becomes the subject's state: avviso for 'in corso di
		/// elaborazione', ok with adesioneFattureEffettuata for 'Hai aderito in data', and ok with
		/// nonDefinito otherwise. Outside that mode only a message containing "Lo stato sarà
		/// aggiornato" is recorded, as a warning.
		/// </summary>
		private async Task<bool> GestioneMessaggioAdesione(string cfCondominio, bool pCommercialisti = false)
		{
			Logga("Inizio GestioneMessaggioAdesione per il soggetto fiscale " + cfCondominio, LogGravitaEnum.dettagliato);
			string serializedMsg = "";
			if (pCommercialisti)
				serializedMsg = await formRef.getBrowser().ExecuteScriptAsync("document.querySelectorAll('p.alert.ng-binding')[0].textContent;");
			else
				serializedMsg = await formRef.getBrowser().ExecuteScriptAsync("document.querySelectorAll('p.alert-content.ng-binding')[0].textContent;");

			// A JSON null, for example when no alert exists, becomes an empty string so that the
			// string operations below never receive null.
			var messaggioWarningAdesione = JsonSerializer.Deserialize<string>(serializedMsg);
			if (messaggioWarningAdesione == null) messaggioWarningAdesione = "";
			messaggioWarningAdesione = messaggioWarningAdesione.Replace("\n", "").Replace("\t", "");
			if (_parametriLancio.verificaCondomini)
			{
				int indiceSubstring = messaggioWarningAdesione.IndexOf("Vai all'adesione");
				// Only a marker found after the first character cuts the text. A marker at index 0
				// leaves the whole message.
				if (indiceSubstring > 0)
				{
					messaggioWarningAdesione = messaggioWarningAdesione.Substring(0, indiceSubstring);
				}
				EsitoOperazioneEnum tipoErrore = EsitoOperazioneEnum.ok;
				TipoErroreEnum codiceErrore = TipoErroreEnum.nonDefinito;
				if (messaggioWarningAdesione.ToLower().Contains("in corso di elaborazione".ToLower()))
				{
					tipoErrore = EsitoOperazioneEnum.avviso;
					codiceErrore = TipoErroreEnum.adesioneFattureInElaborazioneAde;
				}
				else if (messaggioWarningAdesione.ToLower().Contains("Hai aderito in data".ToLower()))
				{
					tipoErrore = EsitoOperazioneEnum.ok;
					codiceErrore = TipoErroreEnum.adesioneFattureEffettuata;
				}
				CEsitoSoggetto esitoSoggetto = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, tipoErrore, codiceErrore, messaggioWarningAdesione);
				Logga("Fine GestioneMessaggioAdesione per il soggetto fiscale " + cfCondominio + " messaggio = " + messaggioWarningAdesione, LogGravitaEnum.dettagliato);
			}
			else
			{
				int indiceSubstring = messaggioWarningAdesione.IndexOf("Lo stato sarà aggiornato");
				if (indiceSubstring > 0)
				{
					messaggioWarningAdesione = messaggioWarningAdesione.Substring(0, indiceSubstring);
					AggiungiSottoEsitoWarning(cfCondominio, TipoErroreEnum.adesioneFattureInElaborazioneAde, messaggioWarningAdesione);
					Logga("Fine GestioneMessaggioAdesione per il soggetto fiscale '" + cfCondominio + "' messaggio: '" + messaggioWarningAdesione + "'", LogGravitaEnum.dettagliato);
				}
			}
			return true;
		}

		/// <summary>
		/// Writes both dates into the inputs with the given ids and reads them back. It retries
		/// until both read back exactly or 60 seconds pass. Each value goes through the
		/// HTMLInputElement value setter and is followed by a bubbling input event, so listeners
		/// bound to the field see the change. It returns false on timeout or on any exception, and
		/// the callers then end their period loop.
		/// </summary>
		private async Task<bool> ImpostazioneIntervalloDate(CDateInterval periodo, string elDataDa, string elDataA)
		{
			string javascript = "";
			string strResult = "";
			try
			{
				bool bOkDate = false;
				DateTime startTime = DateTime.Now;
				TimeSpan maxDuration = TimeSpan.FromSeconds(60);

				while (!bOkDate && DateTime.Now - startTime < maxDuration)
				{
					Logga("ciclo while per impostare data '" + elDataDa + "' e data '" + elDataA + "'", LogGravitaEnum.dettagliato);
					javascript = @"
						var element = document.getElementById('<<ELDATADA>>');
						var nativeInputValueSetter = 
                            Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, ""value"").set;
						nativeInputValueSetter.call(element, '<<dataInizio>>');
						var ev2 = new Event('input', { bubbles: true});
						element.dispatchEvent(ev2);
					"
					.Replace("<<dataInizio>>", periodo.Inizio.ToString("dd/MM/yyyy"))
					.Replace("<<ELDATADA>>", elDataDa);
					strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
					Logga("impostata data '" + elDataDa + "' : " + periodo.Inizio.ToString("dd/MM/yyyy"), LogGravitaEnum.dettagliato);
					// Each attempt pauses 500 ms after each field, so one turn of the retry loop
					// takes at least a second plus script time.
					await Task.Delay(500);
					javascript = @"
								var element = document.getElementById('<<ELDATAA>>');
								var nativeInputValueSetter = 
                                    Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, ""value"").set;
								nativeInputValueSetter.call(element, '<<dataFine>>');
								var ev2 = new Event('input', { bubbles: true});
								element.dispatchEvent(ev2);
							"
					.Replace("<<dataFine>>", periodo.Fine.ToString("dd/MM/yyyy"))
					.Replace("<<ELDATAA>>", elDataA);
					strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
					Logga("impostata data '" + elDataA + "' : " + periodo.Fine.ToString("dd/MM/yyyy"), LogGravitaEnum.dettagliato);
					await Task.Delay(500);
					javascript = @"document.querySelectorAll('#<<ELDATADA>>')[0].value;"
					.Replace("<<ELDATADA>>", elDataDa);
					strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
					string sDataDaRiletta = JsonSerializer.Deserialize<string>(strResult);
					javascript = @"document.querySelectorAll('#<<ELDATAA>>')[0].value;"
					.Replace("<<ELDATAA>>", elDataA);
					strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
					string sDataARiletta = JsonSerializer.Deserialize<string>(strResult);
					Logga("rileggo data '" + elDataDa + "' - '" + elDataA + "' : " + sDataDaRiletta + " - " + sDataARiletta, LogGravitaEnum.dettagliato);
					// Both dates are compared as dd/MM/yyyy strings. The '/' in a .NET custom
					// format stands for the current culture's date separator, so the field must
					// show that same separator for the check to pass.
					if ((sDataARiletta == periodo.Fine.ToString("dd/MM/yyyy")) && (sDataDaRiletta == periodo.Inizio.ToString("dd/MM/yyyy")))
					{
						bOkDate = true;
						Logga("ok data 'a' e data 'da' impostata e riletta correttamente", LogGravitaEnum.dettagliato);
					}
					Logga("fine while di impostazione date", LogGravitaEnum.dettagliato);
				}
				return bOkDate;
			}
			catch (Exception ex)
			{
				Logga("Errore imprevisto in impostazione data 'da' e data 'a' : " + ex.ToString() + " Inner: " + ex.InnerException?.ToString(), LogGravitaEnum.errore);
				return false;
			}
		}

		/// <summary>
		/// Types the value into the input one character at a time: it clears the field, then for
		/// each character dispatches keydown, appends the character and dispatches input. Both the
		/// id and the value pass through EscapeJavascript because they are placed inside quoted
		/// script literals.
		/// </summary>
		private async Task<bool> SendValueToInputUsingKeystrokes(string domId, string value)
		{
			string javascript = "";
			string strResult = "";
			javascript = @"
                        var element = document.getElementById('" + EscapeJavascript(domId) + @"');
                        element.focus();
                        element.value = '';
                        var dataInizio = '" + EscapeJavascript(value) + @"';
                        for (var i = 0; i < dataInizio.length; i++) {
                            var event = new KeyboardEvent('keydown', {key: dataInizio[i]});
                            element.dispatchEvent(event);
                            element.value += dataInizio[i];
                            var inputEvent = new Event('input', { bubbles: true });
                            element.dispatchEvent(inputEvent);
                        }
                    ";
			strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			return true;
		}

		/// <summary>
		/// Uses the same retry-and-read-back loop as ImpostazioneIntervalloDate, but fills the
		/// fields keystroke by keystroke through SendValueToInputUsingKeystrokes. On an exception
		/// it logs only the message.
		/// </summary>
		private async Task<bool> ImpostazioneIntervalloDateConKeystrokes(CDateInterval periodo, string elDataDa, string elDataA)
		{
			string javascript = "";
			string strResult = "";
			try
			{
				bool bOkDate = false;
				DateTime startTime = DateTime.Now;
				TimeSpan maxDuration = TimeSpan.FromSeconds(60);

				while (!bOkDate && DateTime.Now - startTime < maxDuration)
				{
					Logga("ciclo while per impostare data '" + elDataDa + "' e data '" + elDataA + "'", LogGravitaEnum.dettagliato);
					await SendValueToInputUsingKeystrokes(elDataDa, periodo.Inizio.ToString("dd/MM/yyyy"));
					Logga("impostata data '" + elDataDa + "' : " + periodo.Inizio.ToString("dd/MM/yyyy"), LogGravitaEnum.dettagliato);
					await Task.Delay(500);
					await SendValueToInputUsingKeystrokes(elDataA, periodo.Fine.ToString("dd/MM/yyyy"));
					Logga("impostata data '" + elDataA + "' : " + periodo.Fine.ToString("dd/MM/yyyy"), LogGravitaEnum.dettagliato);
					await Task.Delay(500);
					javascript = @"document.querySelectorAll('#" + elDataDa + @"')[0].value;";
					strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
					string sDataDaRiletta = JsonSerializer.Deserialize<string>(strResult);
					javascript = @"document.querySelectorAll('#" + elDataA + @"')[0].value;";
					strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
					string sDataARiletta = JsonSerializer.Deserialize<string>(strResult);
					Logga("rileggo data '" + elDataDa + "' - '" + elDataA + "' : " + sDataDaRiletta + " - " + sDataARiletta, LogGravitaEnum.dettagliato);
					if ((sDataARiletta == periodo.Fine.ToString("dd/MM/yyyy")) && (sDataDaRiletta == periodo.Inizio.ToString("dd/MM/yyyy")))
					{
						bOkDate = true;
						Logga("ok data 'a' e data 'da' impostata e riletta correttamente", LogGravitaEnum.dettagliato);
					}
					Logga("fine while di impostazione date", LogGravitaEnum.dettagliato);
				}
				return bOkDate;
			}
			catch (Exception ex)
			{
				Logga("Errore imprevisto in impostazione data 'da' e data 'a' : " + ex.Message, LogGravitaEnum.errore);
				return false;
			}
		}

		/// <summary>
		/// Confirms that the detail page offers the file download link, matched by a title that
		/// includes a trailing space. If the link is missing, any warning alert shown during the
		/// short wait is placed in front of the message, the subject gets an error entry, and the
		/// caller skips the row. Exceptions are recorded the same way and also return false.
		/// </summary>
		private async Task<bool> CercaDiAccedereADownloadFattura(string cfCondominio, CRigaElencoFatture riga)
		{
			try
			{
				Logga("Ricerca di link per il download fattura", LogGravitaEnum.dettagliato);
				bool okFileFattura = await formRef.WaitForVisibility("[title=\"download file fattura \"]", 10);
				if (!okFileFattura)
				{
					string warningMsg = "Impossibile accedere alla pagina del sito AdE in cui è presente il download della fattura. Dettaglio fattura: '" + riga.ChiaveFatturaPerLog + "'";

					string selectorWarningMsg = ".alert.alert-warning.ng-scope";
					okFileFattura = await formRef.WaitForVisibility(selectorWarningMsg, 3);
					if (okFileFattura)
					{
						string warningDetails = await formRef.getTextContent(selectorWarningMsg);
						warningMsg = warningDetails + " - " + warningMsg;
					}

					// Recorded with licenzaCondominioNonPresente, the same type this class uses
					// for the other per-invoice failures.
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.licenzaCondominioNonPresente, warningMsg);
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, $"Errore imprevisto in {CUtility.GetFunzioneChiamante()} : {ex}");
				return false;
			}
		}

		/// <summary>
		/// Runs the administrator-profile search for one subject. In verificaCondomini mode it only
		/// records that the service is joined. Otherwise it opens the invoice list and, for each
		/// period, resets the form, sets the dates, searches, confirms the period heading, counts
		/// pages and processes every row. It resets _numeroFattureScaricate, so the final check in
		/// NavigazioneFatture counts downloads only since the last subject handled here. Failures
		/// after the list opens end the period loop, but the method still returns true.
		/// </summary>
		private async Task<bool> NavigazioneAmministratori(string cfCondominio)
		{
			_tipoProfiloAccesso = EnumTipoProfiloAccesso.Amministratori;
			_idElementoPaginazionePagina = "span.page-link";

			string javascript = "";
			string strResult = "";

			_numeroFattureScaricate = 0;

			if (_parametriLancio.verificaCondomini)
			{
				CEsitoSoggetto esitoSoggetto = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.ok, TipoErroreEnum.adesioneFattureEffettuata, "L'adesione al servizio di archiviazione fatture è stata effettuata");
				return true;
			}

			// Reaches the list directly by URL; the caller has already opened the invoicing-access
			// page for the selected subject.
			await formRef.NavigaEAttendiPagina("https://serviziae.agenziaentrate.gov.it/FattureWeb/fatture/elenco");
			bool okElencoFatture = await formRef.WaitForVisibilityText("h1", "textContent", "Le tue fatture", 10);
			if (!okElencoFatture)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non è stato possibile raggiungere pagina elenco fatture");
				return false;
			}

			bool okDataDal = await formRef.WaitForVisibility("#dataDal", 10);
			if (!okDataDal)
			{
				AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non è stato possibile trovare il campo 'data inizio estrazione'");
				return false;
			}


			foreach (CDateInterval periodo in _parametriLancio.listaPeriodi)
			{
				if (cancellationToken == null) { break; }
				// Cancellation is checked once per period here, not per row. It records the
				// subject as cancelled and stops the period loop.
				if (cancellationToken.IsCancellationRequested)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.operazioneAnnullata, "L'operazione è stata annullata dall'utente");
					SegnalaAnomalia(subEsito.descrizione);
					break;
				}
				Logga("impostazione intervallo date. Da: " + periodo.Inizio.ToString("dd/MM/yyyy") + " A:" + periodo.Fine.ToString("dd/MM/yyyy"), LogGravitaEnum.per_utente);
				await Task.Delay(500);

				// Clicks the form's reset button before the new dates are written, so values from
				// the previous period are cleared first.
				javascript = @"document.querySelectorAll(""button[type='reset']"")[0].click();";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

				bool okImpostazioneDate = await ImpostazioneIntervalloDate(periodo, "dataDal", "dataAl");
				if (!okImpostazioneDate)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante l'impostazione delle date");
					break;
				}
				Logga("click su cerca", LogGravitaEnum.dettagliato);
				// Clicks the first button whose text contains 'cerca', in any case.
				javascript = @"
							var links = document.querySelectorAll('button');
							for ( var i = 0; i < links.length; i++ ) {
								if ( links[i].textContent.toLowerCase().indexOf('cerca') >= 0 ) {
									links[i].click();                                    
									break;
								}
							}";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await Task.Delay(500);

				//se dopo la cerca presente progress della paginazione oppure messaggio di errore
				bool okPaginazioneOErrore = await formRef.WaitForVisibilityAlternativeValues(_idElementoPaginazione, _idElementoErroriRicerca, 60);
				if (!okPaginazioneOErrore)
				{
					AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore dopo la ricerca in elenco fatture");
					break;
				}
				await Task.Delay(500);
				Logga("Dopo click su cerca, verifica eventuali errori durante la ricerca fatture", LogGravitaEnum.dettagliato);

				bool esitoRicerca = await VerificaEsitoRicercaFatture(cfCondominio, periodo);
				if (!esitoRicerca)
				{
					continue;
				}
				else
				{
					// The heading must name exactly this period in dd/MM/yyyy form. If it doesn't,
					// the dates were not applied, and only this period is skipped with a warning.
					string testoDaCercare = "nel periodo " + periodo.Inizio.ToString("dd/MM/yyyy") + " - " + periodo.Fine.ToString("dd/MM/yyyy");
					bool okFattureIndividuate = await formRef.WaitForVisibilityText("h3", "textContent", testoDaCercare, 10);
					if (!okFattureIndividuate)
					{
						AggiungiSottoEsitoWarning(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore nella ricerca in elenco fatture, non riuscita l'impostazione dell'intervallo di date: " + periodo.Inizio.ToString("dd/MM/yyyy") + " - " + periodo.Fine.ToString("dd/MM/yyyy"));
						continue;
					}
					bool okPaginazione = await formRef.WaitForVisibility(_idElementoPaginazione, 10);
					if (!okPaginazione)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile trovare l'elemento paginazione");
						break;
					}
					Logga("Paginazione: determino quante pagine di fatture ci sono", LogGravitaEnum.dettagliato);
					var (quantePagine, quanteFattureTotali) = await EstrazioneNumeroTotalePaginePaginazione(cfCondominio);
					Logga("Paginazione: determino quante pagine di fatture ci sono.... " + $"pagine: {quantePagine} fatture totali: " + (quanteFattureTotali).ToString(), LogGravitaEnum.dettagliato);

					if (quantePagine == -1)
					{
						AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile determinare il numero di pagine dell'elenco fatture");
						break;
					}
					Logga(string.Format("Numero fatture trovate: {0} nel periodo ", quanteFattureTotali) + periodo.Inizio.ToString("dd/MM/yyyy") + " - " + periodo.Fine.ToString("dd/MM/yyyy"), LogGravitaEnum.per_utente);

					Logga("tratto le pagine della paginazione...", LogGravitaEnum.dettagliato);

					// Page 0 is where EstrazioneNumeroTotalePaginePaginazione left the list. For
					// later pages the a.page-link at index indicePagina - 1 is clicked, so page 1
					// clicks the first such anchor, and no wait follows the click.
					for (int indicePagina = 0; indicePagina < quantePagine; indicePagina++)
					{
						Logga(string.Format("**** Navigazione su pagina: {0} di {1}", indicePagina, quantePagine), LogGravitaEnum.per_utente);
						if (indicePagina > 0)
						{
							int numeroIdPagina = indicePagina - 1;
							//WARNING : l'ID è variabile... : fa click su un btn non su un a.
							var elemPagineConLink = "a.page-link";
							Logga(string.Format("**** Click su pagina: {0} di {1}", numeroIdPagina, quantePagine), LogGravitaEnum.per_utente);
							javascript = (@"document.querySelectorAll('"+ elemPagineConLink + "')[<<pagina>>].click();").Replace("<<pagina>>", numeroIdPagina.ToString());
							strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
						}
						Logga("determino quante fatture ci sono nella pagina: " + indicePagina.ToString(), LogGravitaEnum.dettagliato);
						int quanteFattureInPagina = await determinaQuanteFattureInPaginaCorrente(cfCondominio, indicePagina);
						if (quanteFattureInPagina == -1)
						{
							break;

						}
						Logga(string.Format("Numero fatture trovate nella pagina {0}: {1}", indicePagina, quanteFattureInPagina), LogGravitaEnum.dettagliato);
						for (int indiceFattura = 0; indiceFattura < quanteFattureInPagina; indiceFattura++)
						{
							// EstraiCampiRiga reads table row indiceFattura + 1, skipping the
							// first tr.
							CRigaElencoFatture riga = await EstraiCampiRiga(indiceFattura);
							if (riga == null)
							{
								AggiungiSottoEsitoErrore(cfCondominio, TipoErroreEnum.erroreNavigazioneSitoAdE, $"Impossibile leggere i dati della fattura della riga {indiceFattura}," + " riprovare in un altro momento");
							}
							else
							{
								// 1-based here: row 4 of page 2 gives 2 * 50 + 4 + 1 = 105.
								int indiceFatturaAssoluto = (indicePagina * 50) + indiceFattura + 1;
								if (progress != null)
								{
									int totaleSoggetti = _parametriLancio.listaSoggettiFiscali?.Count ?? listaCondomini.Count;
									progress.Report(new CProgressoElaborazione
									{
										NumeroElemento = _counter,
										PercentualeAvanzamento = _counter * 100 / totaleSoggetti,
										TotaleElementi = totaleSoggetti,
										MessaggioPersonalizzato = "Elaborazione soggetto fiscale " + cfCondominio + " " + string.Format("({0} di {1}) ", _counter, totaleSoggetti) + string.Format("Fattura {0} di {1}", indiceFatturaAssoluto, quanteFattureTotali)
									});
								}
								Logga(string.Format("Elaborazione fatture, riga: {0} fattura: {1}", indiceFattura, riga.ChiaveFatturaPerLog), LogGravitaEnum.per_utente);
								Logga("Numero fatture da escludere=" + _parametriLancio.listaFattureDaEscludere.Count, LogGravitaEnum.dettagliato);
								// Exclusions are matched on ChiaveFattura, so entries must be the
								// number, the date text and the supplier identifier concatenated,
								// with "N/A" for missing parts. This path has no listaSdiEsclusi
								// filter; only the intermediary loop applies one.
								if (_parametriLancio.listaFattureDaEscludere.Count > 0)
								{
									if (_parametriLancio.listaFattureDaEscludere.Contains(riga.ChiaveFattura))
									{
										Logga("Fattura '" + riga.ChiaveFatturaPerLog + "' non elaborata perché in elenco fatture da non scaricare", LogGravitaEnum.dettagliato);
										continue;
									}
								}
								if (_parametriLancio.listaPIVAFornitori.Count > 0)
								{
									//escludi se non è presente in lista
									if (!_parametriLancio.listaPIVAFornitori.Any(e => riga.IdentificativoFornitore.Contains(e)))
									{
										Logga("Fattura '" + riga.ChiaveFatturaPerLog + "' non elaborata perché fornitore '" + riga.IdentificativoFornitore + "' è incluso tra i fornitori da escludere", LogGravitaEnum.dettagliato);
										continue;
									}
								}

								// ci potrebbe essere un elemento span.noquote con "Dettaglio Fattura" :(
								string dettaglioElem = "[href*='../fatture/dettaglio']";
								bool okDettaglio = await formRef.WaitForVisibility(dettaglioElem, 3);

								// Clicks the detail link at the row's index among all matching
								// links on the page.
								javascript = (@"document.querySelectorAll(""" + dettaglioElem + @""")[<<indice>>].click();").Replace("<<indice>>", indiceFattura.ToString());
								strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

								bool okFileFattura = await CercaDiAccedereADownloadFattura(cfCondominio, riga);
								if (!okFileFattura)
								{
									await TornaAElencoFatture(cfCondominio);
									continue;
								}
																								
								// A failed read is only logged here. PrelievoCodiceSDI has already
								// recorded a notice when the preview did not open.
								if (escludiSDITMax || _parametriLancio.separaPerSDI)
								{
									string SDIFattura = string.Empty;
									var esitoLetturaSDI = await PrelievoCodiceSDI(cfCondominio, riga);
									if (!esitoLetturaSDI.IsOk)
									{
										Logga(esitoLetturaSDI.descrizione, LogGravitaEnum.warning);
									}
									else
									{
										SDIFattura = esitoLetturaSDI.datoAggiuntivo as string;
										if (escludiSDITMax && CIstanzaScraping.ElencoSDITMax.Contains(SDIFattura))
										{
											Logga("Fattura '" + riga.ChiaveFatturaPerLog + "' non elaborata perché si tratta di una fattura già archiviata/gestita da GeCo. (Sdi Fattura: " + SDIFattura + ")", LogGravitaEnum.dettagliato);
											await TornaAElencoFatture(cfCondominio);
											continue;
										}
									}
								}

								// The download needs the x-appl value, which
								// ScaricaFileFatturaAmministratori reads from localStorage. A
								// failed download is recorded for the subject and the row is
								// skipped.
								var esitoDownloadFattura = await ScaricaFileFatturaAmministratori(cfCondominio, riga);
								if (esitoDownloadFattura.esito != EsitoOperazioneEnum.ok)
								{
									string testoErrore = "Errore download fattura nr. " + riga.ChiaveFatturaPerLog + " : dettaglio errore " + esitoDownloadFattura.descrizione;
									Logga(testoErrore, LogGravitaEnum.errore);
									CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.licenzaCondominioNonPresente, testoErrore);

									await TornaAElencoFatture(cfCondominio);
									continue;
								}
								else
								{
									_numeroFattureScaricate += 1;
									await AggiuntiFatturaAdElencoScaricate(riga, esitoDownloadFattura.datoAggiuntivo as string, cfCondominio);									
									Logga("fine download fattura", LogGravitaEnum.dettagliato);
									await TornaAElencoFatture(cfCondominio);
								}
							}
						}

					}

				}
			}

			// The count covers only this subject, because the counter was reset at the start of
			// this method.
			if (_numeroFattureScaricate > 0)
			{
				Logga("Numero fatture scaricate: " + _numeroFattureScaricate, LogGravitaEnum.successo);
			}


			return true;
		}

		/// <summary>
		/// Opens the invoice preview dialog and reads the SDI code from the span in the fourth li
		/// of #dati-trasmissione. On success the code is written into riga.Sdi, returned in
		/// datoAggiuntivo, and the dialog is closed. A preview that doesn't open records a notice
		/// and returns avviso. An empty code also returns avviso, and exceptions return errore with
		/// an empty datoAggiuntivo.
		/// </summary>
		private async Task<CEsitoOperazione> PrelievoCodiceSDI(string cfSoggettoFiscale, CRigaElencoFatture riga)
		{
			CEsitoOperazione esito = new CEsitoOperazione();
			string strResult = string.Empty;
			string javascript = string.Empty;
			try
			{
				await formRef.querySelectorAllClick("[data-target='#anteprima-modal']");
				bool okPopupCaricato = await formRef.WaitForVisibility("#dati-trasmissione", 5);
				if (!okPopupCaricato)
				{
					strResult = await formRef.getTextContent("p.alert-content");
					string msgErr = "Lettura Sdi fattura - Errore sito AdE per la fattura: " + riga.ChiaveFatturaPerLog;
					if (!string.IsNullOrEmpty(strResult)) msgErr += " Messaggio di errore sito AdE: '" + strResult + "'";
					else msgErr += " Impossibile visualizzare l'anteprima della fattura";
					Logga(msgErr, LogGravitaEnum.dettagliato);
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfSoggettoFiscale, EsitoOperazioneEnum.avviso, TipoErroreEnum.licenzaCondominioNonPresente, msgErr);
					esito.esito = EsitoOperazioneEnum.avviso;
					esito.descrizione = msgErr;
					return esito;
				}

				javascript = @"var testoSDI = 
                           document.querySelectorAll('#dati-trasmissione')[0]
                           .querySelectorAll(""li"")[3].querySelector(""span"").textContent;
					    testoSDI;";
				string SDIFattura = await formRef.getBrowser().ExecuteScriptAsync(javascript);

				// The JSON string is unquoted by removing every double quote rather than by
				// deserialising. Writing riga.Sdi here means getNomeFileFattura builds its SDI_
				// folder from the preview value.
				riga.Sdi = SDIFattura.Replace("\"", "");
				esito.datoAggiuntivo = riga.Sdi;

				// Clicks the dismiss button and deletes every .modal-backdrop element, so no
				// backdrop remains in the page for the next clicks on the list.
				javascript = @"
						    document.querySelectorAll(""a.btn-default[data-dismiss='modal']"")[0].click();
						    var elem_list = document.querySelectorAll('.modal-backdrop');
						    var elem_array = [...elem_list];
						    elem_array.forEach(elem => {
    							elem.remove();
	    					});";
				strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

				if (esito.datoAggiuntivo == null || string.IsNullOrEmpty(esito.datoAggiuntivo as string))
				{
					esito.esito = EsitoOperazioneEnum.avviso;
					esito.descrizione = "Non è stato possibile leggere il codice SDI della fattura '" + riga.ChiaveFatturaPerLog + "'";
					return esito;
				}
				esito.esito = EsitoOperazioneEnum.ok;
				esito.descrizione = "Codice SDI prelevato correttamente";
				return esito;
			}
			catch (Exception ex)
			{
				esito.esito = EsitoOperazioneEnum.errore;
				esito.descrizione = "Errore in PrelievoCodiceSDI: " + ex.Message;
				esito.datoAggiuntivo = string.Empty;
				Logga(esito.descrizione, LogGravitaEnum.errore);
			}
			return esito;
		}

		/// <summary>
		/// Runs for every browser request, because NavigazioneFatture registers it with a '*'
		/// filter, and copies the precom-token, x-token and x-b2bcookie request headers into
		/// fields. A field is overwritten only when its header is present and non-empty, so the
		/// latest non-empty value wins and stays for later downloads. Header names are compared
		/// with ==, so their case must match exactly.
		/// </summary>
		private void CoreWebView2_WebResourceRequested(object sender, CoreWebView2WebResourceRequestedEventArgs e)
		{
			// Access the request headers
			var requestHeaders = e.Request.Headers;
			// Access the request content (if needed)
			string requestContent = null;
			if (e.Request.Content != null)
			{
				using (var reader = new System.IO.MemoryStream())
				{
					e.Request.Content.CopyTo(reader);
					reader.Position = 0;
					requestContent = System.Text.Encoding.UTF8.GetString(reader.ToArray());
				}
			}
			// Process the intercepted request
			var requestUri = e.Request.Uri.ToString();
			var requestInfo = new System.Text.StringBuilder();
			// Log request headers
			foreach (var header in requestHeaders)
			{
				requestInfo.AppendLine($"{header.Key}: {header.Value}");
			}

			// When the header is absent, FirstOrDefault gives a default pair whose Value is null,
			// and IsNullOrEmpty then ignores it.
			var preComToken = requestHeaders.Where(x => x.Key == "precom-token").FirstOrDefault().Value;
			if (!String.IsNullOrEmpty(preComToken)) _preComToken = preComToken;

			var xToken = requestHeaders.Where(x => x.Key == "x-token").FirstOrDefault().Value;
			if (!String.IsNullOrEmpty(xToken)) _xToken = xToken;

			var xB2BToken = requestHeaders.Where(x => x.Key == "x-b2bcookie").FirstOrDefault().Value;
			if (!String.IsNullOrEmpty(xB2BToken)) _xB2BToken = xB2BToken;
		}

		/// <summary>
		/// TryAddWithoutValidation skips header-format checks, and its false result is ignored, so
		/// a header that cannot be added is dropped without notice.
		/// </summary>
		private void AggiungiHeader(HttpClient pClient, string pChiave, string pValore)
		{
			pClient.DefaultRequestHeaders.TryAddWithoutValidation(pChiave, pValore);
		}

		/// <summary>
		/// Prepares a value for a single-quoted JavaScript literal. Backslashes are doubled first,
		/// so the backslashes added later for quotes and line breaks are not doubled again. "a'b"
		/// becomes "a\'b", and null becomes empty.
		/// </summary>
		private static string EscapeJavascript(string pValore)
		{
			return (pValore ?? "").Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
		}

		/// <summary>
		/// Headers for the intermediary file API. x-b2bcookie and x-token use the values captured
		/// by CoreWebView2_WebResourceRequested, so before any such request has been seen those
		/// fields are still null.
		/// </summary>
		private void AggiungiTutteLeHeaderCommercialisti(HttpClient client)
		{
			AggiungiHeader(client, "Accept", "application/json, text/plain, */*");
			AggiungiHeader(client, "Accept-language", "it,it-IT;q=0.9,en;q=0.8,en-GB;q=0.7,en-US;q=0.6");
			AggiungiHeader(client, "Cache-Control", "no-cache");
			AggiungiHeader(client, "sec-ch-ua", "\"Microsoft Edge\";v=\"111\", \"Not(A:Brand\";v=\"8\", \"Chromium\";v=\"111\", \"Microsoft Edge WebView2\";v=\"111\"");
			AggiungiHeader(client, "sec-ch-ua-mobile", "?0");
			AggiungiHeader(client, "sec-ch-ua-platform", "\"Windows\"");
			AggiungiHeader(client, "sec-fetch-dest", "empty");
			AggiungiHeader(client, "sec-fetch-mode", "cors");
			AggiungiHeader(client, "sec-fetch-site", "same-origin");
			AggiungiHeader(client, "strict-transport-security", "max-age=16070400; includeSubDomains");
			AggiungiHeader(client, "x-content-type-options", "nosniff");
			AggiungiHeader(client, "x-frame-options", "deny");
			AggiungiHeader(client, "x-xss-protection", "1; mode=block");
			AggiungiHeader(client, "x-b2bcookie", _xB2BToken);
			AggiungiHeader(client, "x-token", _xToken);
		}

		/// <summary>
		/// Headers for the administrator file API. x-appl comes from _xAppl, which
		/// ScaricaFileFatturaAmministratori reads from localStorage before each download.
		/// </summary>
		private void AggiungiTutteLeHeaderAmministratori(HttpClient client)
		{
			AggiungiHeader(client, "Accept", "application/json, text/plain, */*");
			AggiungiHeader(client, "Accept-language", "it,it-IT;q=0.9,en;q=0.8,en-GB;q=0.7,en-US;q=0.6");
			AggiungiHeader(client, "Cache-Control", "no-cache");
			AggiungiHeader(client, "sec-ch-ua", "\"Microsoft Edge\";v=\"111\", \"Not(A:Brand\";v=\"8\", \"Chromium\";v=\"111\", \"Microsoft Edge WebView2\";v=\"111\"");
			AggiungiHeader(client, "sec-ch-ua-mobile", "?0");
			AggiungiHeader(client, "sec-ch-ua-platform", "\"Windows\"");
			AggiungiHeader(client, "sec-fetch-dest", "empty");
			AggiungiHeader(client, "sec-fetch-mode", "cors");
			AggiungiHeader(client, "sec-fetch-site", "same-origin");
			AggiungiHeader(client, "x-appl", _xAppl);
		}

		/// <summary>
		/// Fetches the invoice file over HTTP with the browser's cookies and the captured tokens.
		/// The id is cut from the row link with window (1, 13). A 304 Not Modified answer repeats
		/// the request with window (1, 14). A 200 response is written to the target path plus
		/// "____" plus the Content-Disposition file name, and that path is returned in
		/// datoAggiuntivo. Any other status, or an exception, gives an error result.
		/// </summary>
		private async Task<CEsitoOperazione> ScaricaFileFatturaCommercialisti(string pPivaCF, CRigaElencoFatture riga)
		{
			CEsitoOperazione esito = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
			string urlDownloadFileFattura = getUrlDownloadFattura(riga, true, 1, 13);

			try
			{
				string nomeFileFattura = getNomeFileFattura(pPivaCF, riga);

				var baseAddress = new Uri(urlDownloadFileFattura);
				System.Net.CookieContainer cookieContainer = await OttieniCookies(urlDownloadFileFattura, baseAddress);

				bool okApiDownload = false;
				HttpStatusCode lastApiStatusCode;
				// Create an HttpClient with the cookie container and header collection
				using (var handler = new HttpClientHandler() { CookieContainer = cookieContainer })
				using (var loggingHandler = new Varie.CLoggingHandler(handler))
				using (var client = new HttpClient(loggingHandler) { BaseAddress = baseAddress })
				{
					AggiungiTutteLeHeaderCommercialisti(client);
					var result = await client.GetAsync(baseAddress);
					lastApiStatusCode = result.StatusCode;
					if (result.StatusCode == HttpStatusCode.OK)
					{
						okApiDownload = true;
						result.EnsureSuccessStatusCode();
						// The saved name is the computed prefix path, four underscores and the
						// server's file name, so the extension comes from the server. A response
						// without Content-Disposition throws here and ends in the catch below.
						nomeFileFattura = nomeFileFattura + "____" + result.Content.Headers.ContentDisposition.FileName;
						using (var file = File.Create(nomeFileFattura))
						{
							var contentStream = await result.Content.ReadAsStreamAsync();
							Logga($"Download file fattura {nomeFileFattura}", LogGravitaEnum.successo);
							await contentStream.CopyToAsync(file);
							esito.datoAggiuntivo = nomeFileFattura;
						}
					}
				}
				// Only a 304 triggers the second attempt; any other non-200 code goes straight to
				// the error below.
				if (!okApiDownload && lastApiStatusCode == HttpStatusCode.NotModified)
				{
					// The window grows by one character: for a trimmed link "xABCDEFGHIJKLMN", (1,
					// 13) gives "ABCDEFGHIJKLM" and (1, 14) gives "ABCDEFGHIJKLMN".
					urlDownloadFileFattura = getUrlDownloadFattura(riga, true, 1, 14);
					baseAddress = new Uri(urlDownloadFileFattura);
					using (var handler = new HttpClientHandler() { CookieContainer = cookieContainer })
					using (var loggingHandler = new Varie.CLoggingHandler(handler))
					using (var client = new HttpClient(loggingHandler) { BaseAddress = baseAddress })
					{
						AggiungiTutteLeHeaderCommercialisti(client);

						var result = await client.GetAsync(baseAddress);
						lastApiStatusCode = result.StatusCode;
						if (result.StatusCode == HttpStatusCode.OK)
						{
							okApiDownload = true;
							result.EnsureSuccessStatusCode();
							nomeFileFattura = nomeFileFattura + "____" + result.Content.Headers.ContentDisposition.FileName;
							using (var file = File.Create(nomeFileFattura))
							{
								var contentStream = await result.Content.ReadAsStreamAsync();
								Logga($"Download file fattura {nomeFileFattura}", LogGravitaEnum.successo);
								await contentStream.CopyToAsync(file);
								esito.datoAggiuntivo = nomeFileFattura;
							}
						}
					}
				}

				// lastApiStatusCode holds the status of the last request sent, and that is the
				// code the error text reports.
				if (!okApiDownload)
				{
					esito.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, $"Errore imprevisto durante ScaricaFileFattura {lastApiStatusCode}");
				}
			}
			catch (Exception ex)
			{
				esito.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, "Errore imprevisto durante ScaricaFileFattura " + ex.Message);
			}
			return esito;
		}

		/// <summary>
		/// Copies the WebView2 cookies for the URL into a CookieContainer. Only name and value are
		/// kept, and each cookie's domain is set to the request host, so the browser's path, expiry
		/// and secure settings are not carried over.
		/// </summary>
		private async Task<System.Net.CookieContainer> OttieniCookies(string urlDownloadFileFattura, Uri baseAddress)
		{
			var cookieManager = formRef.getBrowser().CoreWebView2.CookieManager;
			List<CoreWebView2Cookie> cookieList = await cookieManager.GetCookiesAsync(urlDownloadFileFattura);

			var cc = new System.Net.CookieContainer();
			foreach (var cookie in cookieList)
				cc.Add(new Cookie(cookie.Name, cookie.Value) { Domain = baseAddress.Host });
			return cc;
		}

		/// <summary>
		/// Builds the file-API URL for a row. The API root depends on pCommercialisti, the id comes
		/// from Link with the matching detail prefix removed, and the query asks for the invoice
		/// file with download=1 and the current Unix time as v.
		/// </summary>
		private string getUrlDownloadFattura(CRigaElencoFatture riga, bool pCommercialisti, int posDa, int lunghezza)
		{
			string urlAPIDownloadFattura = "";
			if (pCommercialisti)
			{
				urlAPIDownloadFattura = "https://ivaservizi.agenziaentrate.gov.it/cons/cons-services/rs/fatture/file/";
			}
			else
				urlAPIDownloadFattura = @"https://serviziae.agenziaentrate.gov.it/fatture-rest/rs/fatture/file/";
			string riferimentoAlDettaglio = "";
			string riferimentoAlDettaglioAmministratori = @"../fatture/dettaglio/";
			string riferimentoAlDettaglioCommercialisti = @"#/fatture/dettaglio/";
			if (pCommercialisti) riferimentoAlDettaglio = riferimentoAlDettaglioCommercialisti;
			else riferimentoAlDettaglio = riferimentoAlDettaglioAmministratori;
			// The link comes from the row's href. Removing the detail prefix leaves the invoice
			// identifier, of which only the window posDa..posDa+lunghezza is put into the file API
			// path.
			string link = riga.Link.Replace(riferimentoAlDettaglio, "");
			// Clamps the length so that Substring stays inside the link. For example, with a
			// 12-character link, posDa 1 and lunghezza 13 (1 + 13 > 12), the length becomes 11 and the
			// call takes characters 1 to 11.
			if (posDa + lunghezza > link.Length) lunghezza = link.Length - posDa;
			// If the link is shorter than posDa, the adjusted length is negative and Substring
			// throws ArgumentOutOfRangeException; if the link length equals posDa, the id is
			// empty.
			var idFattura = link.Substring(posDa, lunghezza);
			return String.Format(urlAPIDownloadFattura + "{0}?tipoFile=FILE_FATTURA&download=1&v={1}", idFattura, CIstanzaScraping.GetUnixTime());
		}

		/// <summary>
		/// Builds the full path, without extension, for a downloaded file: the download folder,
		/// then the subject's folder when SeparaInCartellePerCondominio is on, then SDI_ plus the
		/// Sdi when separaPerSDI is on, then the prefix from OttieniPrefissoNomeFileFattura. With
		/// both options on, subject S and Sdi 123, the file goes under &lt;download&gt;/S/SDI_123.
		/// </summary>
		private string getNomeFileFattura(string pPivaCF, CRigaElencoFatture riga)
		{
			string nomeFileFattura = OttieniPrefissoNomeFileFattura(riga.IdentificativoFornitore, riga.NumeroFattura, riga.DataEmissione);
			string cartellaDownloadCondominio = formRef.CartellaDownloadFiles;
			if (formRef.SeparaInCartellePerCondominio)
				cartellaDownloadCondominio = Path.Combine(formRef.CartellaDownloadFiles, pPivaCF);
            if (_parametriLancio.separaPerSDI)
                cartellaDownloadCondominio = Path.Combine(cartellaDownloadCondominio, $"SDI_{riga.Sdi}");
            // Directory.CreateDirectory also creates any missing parent folders, so the subject
            // and SDI levels appear in one call.
            if (!Directory.Exists(cartellaDownloadCondominio)) Directory.CreateDirectory(cartellaDownloadCondominio);
			nomeFileFattura = Path.Combine(cartellaDownloadCondominio, nomeFileFattura);
			return nomeFileFattura;
		}

		/// <summary>
		/// Sends one GET with the given cookies and the administrator headers and returns the
		/// response, or null on any exception. The client is disposed on return, but GetAsync
		/// buffers the whole body by default before completing, so the caller can still read the
		/// content.
		/// </summary>
		private async Task<HttpResponseMessage> DownloadFileDoHttpRequest(string urlDownloadFileFattura, System.Net.CookieContainer cookieContainer)
		{
			try
			{
				var baseAddress = new Uri(urlDownloadFileFattura);
				// Create an HttpClient with the cookie container and header collection
				using (var handler = new HttpClientHandler() { CookieContainer = cookieContainer })
				using (var loggingHandler = new Varie.CLoggingHandler(handler))
				using (var client = new HttpClient(loggingHandler) { BaseAddress = baseAddress })
				{
					AggiungiTutteLeHeaderAmministratori(client);
					// Send a GET request
					return await client.GetAsync(baseAddress);
				}
			}
			catch (Exception)
			{
				return null;
			}

		}

		/// <summary>
		/// Reads localStorage['x-appl'] from the current page. The JSON string becomes a plain
		/// string, or null when the key is absent.
		/// </summary>
		private async Task<string> getXAppl()
		{
			string javascript = "localStorage['x-appl'];";
			var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			return JsonSerializer.Deserialize<string>(strResult);
		}

		/// <summary>
		/// Administrator version of the HTTP download: it uses id window (0, 14), refreshes x-appl
		/// from the page before the request, and makes no retry. A 200 response writes the file as
		/// the target path plus "____" plus the Content-Disposition name and returns that path.
		/// </summary>
		private async Task<CEsitoOperazione> ScaricaFileFatturaAmministratori(string pPivaCF, CRigaElencoFatture riga)
		{
			CEsitoOperazione esito = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
			string urlDownloadFileFattura = getUrlDownloadFattura(riga, false, 0, 14);
			_xAppl = await getXAppl();
			try
			{
				string nomeFileFattura = getNomeFileFattura(pPivaCF, riga);

				var baseAddress = new Uri(urlDownloadFileFattura);
				System.Net.CookieContainer cookieContainer = await OttieniCookies(urlDownloadFileFattura, baseAddress);

				var result = await DownloadFileDoHttpRequest(urlDownloadFileFattura, cookieContainer);
				// A null response means DownloadFileDoHttpRequest caught an exception, so no
				// status code is available for the message.
				if (result == null)
				{
					esito.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, "Errore imprevisto durante ScaricaFileFattura. Impossibile effettuare la chiamata Http Get per il download del file");
					return esito;
				}
				if (result.StatusCode == HttpStatusCode.OK)
				{
					result.EnsureSuccessStatusCode();
					nomeFileFattura = nomeFileFattura + "____" + result.Content.Headers.ContentDisposition.FileName;
					using (var file = File.Create(nomeFileFattura))
					{
						var contentStream = await result.Content.ReadAsStreamAsync();
						Logga($"Download file fattura {nomeFileFattura}", LogGravitaEnum.successo);
						await contentStream.CopyToAsync(file);
						esito.datoAggiuntivo = nomeFileFattura;
					}
				}
				else
				{
					esito.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, $"Errore imprevisto durante ScaricaFileFattura {result.StatusCode}");

				}
			}
			catch (Exception ex)
			{
				esito.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, "Errore imprevisto durante ScaricaFileFattura " + ex.Message);

			}
			return esito;
		}

		/// <summary>
		/// Makes a file-name prefix of the form supplier_number_date. Slashes and backslashes
		/// become underscores, double quotes are removed from the supplier, and slashes in the date
		/// are dropped. "IT1/2", "7/A" and a dd/MM/yyyy date give "IT1_2_7_A_ddMMyyyy". Other
		/// characters pass unchanged, and a null argument throws.
		/// </summary>
		private string OttieniPrefissoNomeFileFattura(string fornitore, string numeroFattura, string dataFattura)
		{
			return fornitore.Replace("/", "_").Replace("\\", "_").Replace("\"", "") + "_" + numeroFattura.Replace("/", "_").Replace("\\", "_") + "_" + dataFattura.Replace("/", "").Replace("\\", "_");
		}

		/// <summary>
		/// Creates the subject's folder under the download folder when folders per subject are
		/// enabled. A failure is recorded for the subject, and processing continues.
		/// </summary>
		private void CreaCartellaPerCondominio(string pCondominio)
		{
			try
			{
				if (formRef.SeparaInCartellePerCondominio)
				{
					string cartellaCondominio = Path.Combine(formRef.CartellaDownloadFiles, pCondominio);
					if (!Directory.Exists(cartellaCondominio)) Directory.CreateDirectory(cartellaCondominio);
				}
			}
			catch (Exception ex)
			{
				esitoOperazione.AggiungiEsitoSoggetto(pCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, "Impossibile creare la cartella per lo scarico delle fatture: " + ex.Message);
			}
		}

		/// <summary>
		/// Fills listaCondomini from the #utenza drop-down on the change-user page, skipping its
		/// first option, and keeps only 11-character entries that start with 8 or 9. Problems are
		/// written to esitoOperazione itself rather than to a subject entry. The method returns
		/// true in every case.
		/// </summary>
		private async Task<bool> EstrazioneElencoCondomini()
		{
			bool bOkTipoUtenza = await formRef.WaitForVisibilityText("label", "textContent", "Incaricato", 10);
			if (!bOkTipoUtenza)
			{
				esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.ok, TipoErroreEnum.nonEsistonoIncaricati, "Non esistono soggetti fiscali associati alle credenziali dell'utente. Verificare di aver associato uno o più soggetti fiscali.");
				Logga("Non trovato 'Incaricato' in form scelta utenza.", LogGravitaEnum.dettagliato);
				SegnalaAnomalia(esitoOperazione.descrizione);
				return true;
			}
			bool bTrovatiCondomini = await formRef.WaitForVisibility("#utenza", 30);
			if (!bTrovatiCondomini)
			{
				esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile leggere l'elenco dei condomini amministrati (id: #utenza)");
				SegnalaAnomalia(esitoOperazione.descrizione);
				return true;
			}
			string javascript = @"var comboOptions = document.querySelectorAll('#utenza')[0].options;        " + Environment.NewLine +
								@"var condomini = [];                                                        " + Environment.NewLine +
								@"for ( var i = 0; i < comboOptions.length; i++ ) {                          " + Environment.NewLine +
								@"   if (i == 0) { continue; }                                               " + Environment.NewLine +
								@"   condomini.push(comboOptions[i].text);                                   " + Environment.NewLine +
								@"};                                                                         " + Environment.NewLine +
								@"condomini;                                                                 " + Environment.NewLine;
			string strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);

			// The script returns an array of option texts, which is deserialised into the list; a
			// JSON null leaves listaCondomini null.
			listaCondomini = JsonSerializer.Deserialize<List<string>>(strResult);
			if (listaCondomini == null)
			{
				esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile leggere l'elenco dei condomini amministrati");
				SegnalaAnomalia(esitoOperazione.descrizione);
				return true;
			}

			// From "80012345678", "12345678901" and "8001234567" only the first stays: the second
			// starts with 1, and the third has 10 characters.
			listaCondomini.RemoveAll(x => x.Length != 11);
			listaCondomini.RemoveAll(x => !x.StartsWith("8") && !x.StartsWith("9"));

			return true;
		}

		/// <summary>
		/// Download run executed by StartOperazioneAnnullabile. It opens the portal, hooks the
		/// request listener that captures API tokens, logs in if needed and checks the change-user
		/// page. When listaSoggettiFiscali is given, its subjects go to
		/// ElaborazioneDiUnSingoloCondominioCaronte; otherwise listaCondomini is used, read from
		/// the portal when empty, and each entry goes to ElaborazioneDiUnSingoloCondominio.
		/// esitoOperazione collects per-subject results and is returned after OnLavoroCompletato.
		/// </summary>
		private async Task<CEsitoOperazione> NavigazioneFatture()
		{
			Logga("inizio NavigazioneFatture", LogGravitaEnum.dettagliato);
			_numeroFattureScaricate = 0;
			await InizializzaWebBrowser("https://portale.agenziaentrate.gov.it/PortaleWeb/home");

            // The '*' filter with all resource contexts makes WebView2 raise WebResourceRequested
            // for every request. The handler needs this to see the API calls that carry the
            // tokens.
            formRef.getBrowser().CoreWebView2.AddWebResourceRequestedFilter("*", CoreWebView2WebResourceContext.All);
			formRef.getBrowser().CoreWebView2.WebResourceRequested += CoreWebView2_WebResourceRequested;

            // Login uses loginData as Validazione left it, including the default credentials it
            // may have loaded.
            CEsitoOperazione esitoLogin = await _gestoreLogin.EseguiLoginSeNecessario(loginData, true);
			if (esitoLogin.esito != EsitoOperazioneEnum.ok)
			{
				esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreparametriLogin, esitoLogin.descrizione);
				SegnalaAnomalia(esitoOperazione.descrizione);
				return esitoOperazione;
			}

			await formRef.NavigaEAttendiPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/cambiautenza");
			bool okCaricata = await _gestoreLogin.VerificaSePaginaCaricata();
			bool bOkPaginaCambioUtenza = await formRef.WaitForVisibilityText("h1", "textContent", "Cambia utenza di lavoro", 30);
			if (!bOkPaginaCambioUtenza)
			{
				esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile raggiungere la pagina di Cambio Utenza");
				SegnalaAnomalia(esitoOperazione.descrizione);
				return esitoOperazione;
			}

			// An empty listaCondomini is filled from the portal. With
			// estraiSoloCondominiAmministrati the run ends here, and the filled list is the
			// result.
			if (listaCondomini.Count == 0)
			{
				await EstrazioneElencoCondomini();
				if (estraiSoloCondominiAmministrati) return esitoOperazione;
			}

			// Reset to false, so ElaborazioneDiUnSingoloCondominio takes the administrator branch;
			// ElaborazioneDiUnSingoloCondominioCaronte sets the flag again for each subject.
			_parametriLancio.accessoCommercialista = false;
			_counter = 0;
			if (_parametriLancio.listaSoggettiFiscali != null)
			{
				foreach (CSoggettoFiscale condominio in _parametriLancio.listaSoggettiFiscali)
				{
					// _counter is raised before the report, so the first of three subjects reports
					// 1 of 3 and 1 * 100 / 3 = 33 percent.
					_counter += 1;
					if (progress != null)
						progress.Report(new CProgressoElaborazione
						{
							NumeroElemento = _counter,
							PercentualeAvanzamento = _counter * 100 / _parametriLancio.listaSoggettiFiscali.Count,
							TotaleElementi = _parametriLancio.listaSoggettiFiscali.Count,
							MessaggioPersonalizzato = string.Format("Elaborazione soggetto fiscale {0} ({1} di ", condominio.cf_piva, _counter) + string.Format("{0})", _parametriLancio.listaSoggettiFiscali.Count)
						});

					bool okCondominio = await ElaborazioneDiUnSingoloCondominioCaronte(condominio);
				}
			}
			else
			{
				foreach (string cfCondominio in listaCondomini)
				{
					_counter += 1;
					if (progress != null)
						progress.Report(new CProgressoElaborazione
						{
							NumeroElemento = _counter,
							PercentualeAvanzamento = _counter * 100 / listaCondomini.Count,
							TotaleElementi = listaCondomini.Count,
							MessaggioPersonalizzato = string.Format("Elaborazione soggetto fiscale {0} ({1} di ", cfCondominio, _counter) + string.Format("{0})", listaCondomini.Count)
						});

					bool okCondominio = await ElaborazioneDiUnSingoloCondominio(cfCondominio);
				}
			}

			// The "no invoices" warning is added only for runs with listaSoggettiFiscali, and only
			// when no download was counted.
			if ((_numeroFattureScaricate == 0) && (!EsecuzioneDaGeco))
			{
				AggiungiSottoEsitoWarning("", TipoErroreEnum.nonDefinito, "Non ci sono fatture per questo periodo: " + _parametriLancio.pDataDa.ToString("dd/MM/yyyy") + " - " + _parametriLancio.pDataA.ToString("dd/MM/yyyy"), true);
			}

			formRef.OnLavoroCompletato(null);
			return esitoOperazione;
		}

		/// <summary>
		/// Processes one CSoggettoFiscale. A tipologiaUtente of "CAF" or "AZDEL" selects the
		/// intermediary path, where SelezionaTipoUtenzaCommercialisti uses the subject's
		/// accedi_comeEnum. Any other value selects the administrator path, which must find the
		/// subject's code in the user info before it opens invoice services. A failure records an
		/// error and returns false; success adds an ok entry for the subject.
		/// </summary>
		private async Task<bool> ElaborazioneDiUnSingoloCondominioCaronte(CSoggettoFiscale pCondominio)
		{
			Logga("Inizio elaborazione per il soggetto fiscale " + pCondominio.cf_piva, LogGravitaEnum.per_utente);

			CreaCartellaPerCondominio(pCondominio.cf_piva);

			// Computed again for each subject, but from tipologiaUtente, which stays the same for
			// the whole run.
			_parametriLancio.accessoCommercialista = (_parametriLancio.tipologiaUtente == "CAF" || _parametriLancio.tipologiaUtente == "AZDEL");
			if (!_parametriLancio.accessoCommercialista)
			{
				bool okSelezionaUtenza = await SelezionaTipoUtenza(pCondominio.cf_piva);
				if (!okSelezionaUtenza) return false;

				// The user-info area must contain the subject code, which confirms the switch;
				// otherwise the subject is recorded as failed.
				bool condominioScelto = await formRef.WaitForVisibilityText("#user-info-data-container", "textContent", pCondominio.cf_piva, 30);
				if (!condominioScelto)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCondominio.cf_piva, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Cambio utenza non riuscito. Verificare funzionamento rete e connettività sito AdE.");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}

				await formRef.NavigaEAttendiPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/servizi/accessoFatturazione");

				bool okNavigazioneAmministratori = await NavigazioneAmministratori(pCondominio.cf_piva);
				if (!okNavigazioneAmministratori)
				{
					return false;
				}
			}
			if (_parametriLancio.accessoCommercialista)
			{
				bool okSelezionaUtenza = await SelezionaTipoUtenzaCommercialisti(pCondominio);
				if (!okSelezionaUtenza)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCondominio.cf_piva, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore durante la selezione del soggetto fiscale", true, "");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}

				bool okNavigazioneCommercialista = await NavigazioneCommercialisti(pCondominio.cf_piva);
				if (!okNavigazioneCommercialista)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCondominio.cf_piva, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore sito Agenzia delle entrate");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
			}
			CEsitoSoggetto esitoOK = esitoOperazione.AggiungiEsitoSoggetto(pCondominio.cf_piva, EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Soggetto elaborato correttamente.");
			Logga(esitoOK.descrizione, LogGravitaEnum.per_utente);
			return true;
		}

		/// <summary>
		/// Processes one subject code along the same two paths as
		/// ElaborazioneDiUnSingoloCondominioCaronte, but uses the string overload of
		/// SelezionaTipoUtenzaCommercialisti and records no ok entry on success.
		/// </summary>
		private async Task<bool> ElaborazioneDiUnSingoloCondominio(string cfCondominio)
		{
			Logga("inizio elaborazione per il soggetto fiscale " + cfCondominio, LogGravitaEnum.per_utente);

			CreaCartellaPerCondominio(cfCondominio);

			if (!_parametriLancio.accessoCommercialista)
			{
				bool okSelezionaUtenza = await SelezionaTipoUtenza(cfCondominio);
				if (!okSelezionaUtenza)
				{
					return false;
				}
				bool condominioScelto = await formRef.WaitForVisibilityText("#user-info-data-container", "textContent", cfCondominio, 30);
				if (!condominioScelto)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Cambio utenza non riuscito. Verificare funzionamento rete e connettività sito AdE.");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}

				await formRef.NavigaEAttendiPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/servizi/accessoFatturazione");

				bool okNavigazioneAmministratori = await NavigazioneAmministratori(cfCondominio);
				if (!okNavigazioneAmministratori)
				{
					return false;
				}
			}
			if (_parametriLancio.accessoCommercialista)
			{
				bool okSelezionaUtenza = await SelezionaTipoUtenzaCommercialisti(cfCondominio);
				if (!okSelezionaUtenza)
				{
					return false;
				}

				bool okNavigazioneCommercialista = await NavigazioneCommercialisti(cfCondominio);
				if (!okNavigazioneCommercialista)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(cfCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore sito Agenzia delle entrate");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Splits a tab-separated supplier cell into at most two parts. Pieces that are blank or
		/// only a newline are skipped, and newlines are removed from the rest. "\nIT123\t\tNAME\n"
		/// gives ["IT123", "NAME"]. Fewer parts leave null slots, and a third non-blank piece
		/// throws IndexOutOfRangeException.
		/// </summary>
		private string[] SplittaFornitore(string pTesto)
		{
			string[] arrRis = new string[2];
			var arrTmp = pTesto.Split('\t');
			int conteggio = 0;
			if (arrTmp.Length > 0)
			{
				foreach (string elem in arrTmp)
				{
					if (elem.Trim() == "\n" || elem.Trim() == "") continue;
					arrRis[conteggio] = elem.Replace("\n", "");
					conteggio++;
				}
			}
			return arrRis;
		}

		/// <summary>
		/// Reads one administrator list row through a script that returns an object with
		/// CRigaElencoFatture's property names. Row pNumeroRiga + 1 is read, so the first tr of
		/// #table-elenco is skipped. A JSON null result makes the method return null. The supplier
		/// cell is then split by splitPartitaIVA into identifier and name.
		/// </summary>
		private async Task<CRigaElencoFatture> EstraiCampiRiga(int pNumeroRiga)
		{
			CRigaElencoFatture riga = new CRigaElencoFatture();
			string javascript = @"
							var riga = {
								TipoDocumento: '',
								NumeroFattura: '',
								DataEmissione: '',
								IdentificativoFornitore: '',
								Imponibile: '',
								Imposta: '',
								Sdi: '',
								FattureConsegnate: '',
								Link:'',
							};
                            //ATTENZIONE!!! AdE deve aver fatto un errore, la prima colonna ha <th> anziché <td>
                            var elementRiga = document.querySelectorAll('#table-elenco tr')[<<numero_riga>>];
							riga.TipoDocumento =  elementRiga.getElementsByTagName('th')[0].textContent;

							riga.NumeroFattura =  elementRiga.getElementsByTagName('td')[0].textContent;
							riga.DataEmissione =  elementRiga.getElementsByTagName('td')[1].textContent;
							riga.IdentificativoFornitore =  elementRiga.getElementsByTagName('td')[2].textContent;
							riga.Imponibile =  elementRiga.getElementsByTagName('td')[3].textContent;
							riga.Imposta =  elementRiga.getElementsByTagName('td')[4].textContent;
							riga.Sdi = elementRiga.getElementsByTagName('td')[5].textContent;
							riga.FattureConsegnate = elementRiga.getElementsByTagName('td')[6].textContent;
							riga.Link = elementRiga.getElementsByTagName('td')[7].getElementsByTagName('a')[0].attributes['href'].textContent;
							riga;
						   ".Replace("<<numero_riga>>", (pNumeroRiga + 1).ToString());
			var risultato = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			if (risultato != null)
			{
				riga = JsonSerializer.Deserialize<CRigaElencoFatture>(risultato);

				if (riga == null) return null;

                (riga.IdentificativoFornitore, riga.NomeFornitore) = splitPartitaIVA(riga.IdentificativoFornitore);
            }
			return riga;
		}

		/// <summary>
		/// Splits "identifier - name" on the exact separator " - ". Any count of parts other than
		/// two returns the input whole with an empty name, so a name that itself contains " - " is
		/// not split. "AB - Name" gives ("AB", "Name").
		/// </summary>
		internal static (string, string) splitPartitaIVA(string input)
		{
			string[] parts = input.Split(new[] { " - " }, StringSplitOptions.None);

			if (parts.Length != 2)
			{
				return (input, "");
			}

			string partitaIVA = parts[0];
			string ragioneSociale = parts[1];

			// A 22-character identifier is cut to its first 11 characters and a 32-character one
			// to its first 16; any other length is kept whole.
			if (partitaIVA.Length == 22)
				partitaIVA = partitaIVA.Substring(0, 11);
			else if (partitaIVA.Length == 32)
				partitaIVA = partitaIVA.Substring(0, 16);
			return (partitaIVA, ragioneSociale);

		}

		/// <summary>
		/// Reads one intermediary list row: cells 0 to 7 give the fields, and cell 10 holds the
		/// detail link. When the script result is JSON null, the empty CRigaElencoFatture created
		/// at the start is returned. The supplier cell is split by SplittaFornitore.
		/// </summary>
		private async Task<CRigaElencoFatture> EstraiCampiRigaCommercialisti(int pNumeroRiga)
		{
			CRigaElencoFatture riga = new CRigaElencoFatture();
			string javascript = @"
									var riga = {
										TipoDocumento: '',
										NumeroFattura: '',
										DataEmissione: '',
										IdentificativoFornitore: '',
										Imponibile: '',
										Imposta: '',
										Sdi: '',
										FattureConsegnate: '',
										Link:'',
									};
									riga.TipoDocumento =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[0].textContent;
									riga.NumeroFattura =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[1].textContent;
									riga.DataEmissione =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[2].textContent;
									riga.IdentificativoFornitore =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[3].textContent;
									riga.Imponibile =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[4].textContent;
									riga.Imposta =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[5].textContent;
									riga.Sdi =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[6].textContent;
									riga.FattureConsegnate =  document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[7].textContent;
									riga.Link = document.querySelectorAll('#table-elenco tr')[<<numero_riga>>].getElementsByTagName('td')[10].getElementsByTagName('a')[0].attributes['href'].textContent;
									riga;
								   ".Replace("<<numero_riga>>", (pNumeroRiga + 1).ToString());
			var risultato = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			if ((risultato != null) && (risultato != "null"))
			{
				riga = JsonSerializer.Deserialize<CRigaElencoFatture>(risultato);
				string[] infoFornitore = SplittaFornitore(riga.IdentificativoFornitore);

				riga.IdentificativoFornitore = infoFornitore[0];
				if (infoFornitore.Length > 1) riga.NomeFornitore = infoFornitore[1];
			}
			return riga;
		}

		/// <summary>
		/// Changes the working user on the administrator page. It ticks the 'Incaricato' choice,
		/// confirms that the subject code is among the #utenza option texts, sets the select's
		/// value to that code with a change event, and clicks the confirm button. Each missing
		/// element is recorded for the subject and returns false. The caller then checks the user
		/// info to confirm the switch.
		/// </summary>
		public async Task<bool> SelezionaTipoUtenza(string pCFCondominio)
		{
			bool risultato = true;
			Logga("Procedura di selezione tipo utenza", LogGravitaEnum.dettagliato);
			await formRef.NavigaEAttendiPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/cambiautenza");
			await _gestoreLogin.VerificaSePaginaCaricata();
			bool bOkPaginaCambioUtenza = await formRef.WaitForVisibilityText("h1", "textContent", "Cambia utenza di lavoro", 30);
			if (!bOkPaginaCambioUtenza)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile raggiungere la pagina 'Cambio Utenza' dove si seleziona il soggetto fiscale");
				SegnalaAnomalia(subEsito.descrizione);
				return risultato;
			}
			bool bOkTipoUtenza = await formRef.WaitForVisibilityText("label", "textContent", "Incaricato", 30);
			if (!bOkTipoUtenza)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.nonEsistonoIncaricati, "Non esistono soggetti fiscali associati alle credenziali dell'utente. Verificare di aver associato uno o più soggetti fiscali.");
				Logga("Non trovato 'Incaricato' in form scelta utenza.", LogGravitaEnum.dettagliato);
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			bool esisteCheckBoxIncaricato = await formRef.WaitForVisibility("input[value='2']", 30);
			if (!esisteCheckBoxIncaricato)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Checkbox 'incaricato' non trovato");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			// Ticks the radio with value 2 directly, without a click or change event.
			string javascript = "document.querySelectorAll('input[value=\"2\"]')[0].checked = true;";
			await formRef.getBrowser().ExecuteScriptAsync(javascript);
			javascript = @"
				var comboEl = document.getElementById('utenza');
				var trovato = false;
				for (var i = 0; i < comboEl.options.length; i++)
				{
					if (comboEl.options[i].text == '<<CFCONDOMINIO>>')
					{                                                  
						   trovato = true;
						   break;                                         
					}                                                  
				};                                                        
				trovato;
			"
			.Replace("<<CFCONDOMINIO>>", EscapeJavascript(pCFCondominio)); ;
			string strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			// The script's boolean comes back as JSON, so a missing subject reads as the text
			// "false".
			if (strResult == "false")
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.soggettoNonCollegato, "Il soggetto fiscale scelto non è presente tra gli incaricati gestiti da questa utenza");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			bool aspettaComboUtenza = await formRef.WaitForVisibility("#utenza", 30);
			Logga("prima di seleziona condominio", LogGravitaEnum.dettagliato);
			// Sets the value through the HTMLSelectElement setter, so the option chosen is the one
			// whose value equals the code; the earlier check compared option text.
			javascript = @"
				var element = document.getElementById('utenza');
				var trigger = Object.getOwnPropertyDescriptor(window.HTMLSelectElement.prototype,'value').set;
				trigger.call(element, '<<CFCONDOMINIO>>');
				var event = new Event('change', { bubbles: true });
				element.dispatchEvent(event);
			"
			.Replace("<<CFCONDOMINIO>>", EscapeJavascript(pCFCondominio));
			await formRef.getBrowser().ExecuteScriptAsync(javascript);
			aspettaComboUtenza = await formRef.WaitForVisibility("#utenza", 30);
			bool esisteConferma = await formRef.WaitForVisibility("button.btn.btn-primary[type='submit']", 10);
			if (!esisteConferma)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato bottone 'Conferma'");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			Logga("click su ok...dopo selezione condominio", LogGravitaEnum.dettagliato);
			javascript = @"document.querySelectorAll('button.btn.btn-primary[type=""submit""]')[0].click();";
			await formRef.getBrowser().ExecuteScriptAsync(javascript);
			return risultato;
		}

		/// <summary>
		/// Changes the working user on the intermediary page for a plain subject code. If the page
		/// already shows the logged user and this subject, only the final navigation runs.
		/// Otherwise it waits for the user-type choice or a login form, logs in again when the form
		/// appears, picks the 'Incaricato' type, selects the subject by option text in #ut2a and
		/// submits. Every missing step is recorded and returns false.
		/// </summary>
		private async Task<bool> SelezionaTipoUtenzaCommercialisti(string pCFCondominio)
		{
			bool risultato = true;
			string javascript = "";
			string urlSceltaUtenza = "https://ivaservizi.agenziaentrate.gov.it/portale/scelta-utenza-lavoro?p_p_id=SceltaUtenzaLavoro_WAR_SceltaUtenzaLavoroportlet&p_p_lifecycle=0&p_p_state=normal&p_p_mode=view";
			Logga("procedura di selezione tipo utenza (Commercialisti)", LogGravitaEnum.dettagliato);
			await Task.Delay(500);

			bool esisteInformativa = await formRef.querySelectorAll("#chiudi_informativa");
			if (esisteInformativa)
			{
				Logga("chiudi eventuali informativa", LogGravitaEnum.dettagliato);
				await formRef.querySelectorAllClick("#chiudi_informativa");
				Logga("chiudi eventuali informativa...chiusa", LogGravitaEnum.dettagliato);
			}
			await formRef.NavigaEAttendiPagina(urlSceltaUtenza, 30);
			bool okUtente = await formRef.querySelectorAllWithText("#utente strong", "textContent", loginData.UserName, false);
			bool okAzienda = await formRef.querySelectorAllWithText("#per-conto strong", "textContent", pCFCondominio, false);
			// Both texts must match for the current session to be reused as it is.
			if (!okUtente || !okAzienda)
			{
				bool esisteBottoneOk = await formRef.WaitForVisibilityAlternativeValues("#utenza-1", "#username.form-control", 30);
				if (!esisteBottoneOk)
				{
					bool esisteAnomalia = await formRef.querySelectorAll(".alert.alert-error");
					if (esisteAnomalia)
					{
						string serializedMsg = await formRef.getBrowser().ExecuteScriptAsync("document.querySelectorAll('.alert.alert-error')[0].textContent;");
						string messaggioErroreAde = JsonSerializer.Deserialize<string>(serializedMsg);
						CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non caricata correttamente la pagina " + urlSceltaUtenza + " , errore sito Agenzia delle Entrate: " + messaggioErroreAde);
						SegnalaAnomalia(subEsito.descrizione);
					}
					else
					{
						CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non caricata correttamente la pagina " + urlSceltaUtenza + " , non trovato bottone di conferma.");
						SegnalaAnomalia(subEsito.descrizione);
					}
					return false;
				}
				bool esisteLogin = await formRef.querySelectorAll("#username.form-control");
				if (esisteLogin)
				{
					await formRef.ImpostaTestoCampoForm("username", loginData.UserName);
					await formRef.ImpostaTestoCampoForm("password", loginData.Password);
					await formRef.ImpostaTestoCampoForm("pin", loginData.CodicePin);
					javascript = @"document.querySelectorAll('#login-button')[0].click();";
					await formRef.getBrowser().ExecuteScriptAsync(javascript);
					await Task.Delay(1000);
					// An unavailable-service message after login triggers a logout and returns
					// false without recording a subject entry.
					bool messaggioServizioNonDisponibile = await formRef.querySelectorAllWithText(".alert.alert-error", "textContent", "servizio momentanemente non disponibile", false);
					if (messaggioServizioNonDisponibile)
					{
						formRef.MostraFinestraBrowser(false);
						await _gestoreLogin.EseguiLogout();
						return false;
					}
					bool okLogin = await formRef.WaitForVisibility("#utenza-1", 30);
					if (!okLogin)
					{
						CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "I dati non sono disponibili, riprovare in un altro momento");
						SegnalaAnomalia(subEsito.descrizione);
						return false;
					}
				}
				bool esisteut1a2 = await formRef.WaitForVisibility("#ut1a2", 10);
				if (!esisteut1a2)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato checkbox #ut1a2");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
				javascript = @"document.querySelectorAll('#ut1a2')[0].checked = true;";
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await Task.Delay(200);
				bool esisteOK = await formRef.WaitForVisibility("#tipo_ut_button", 10);
				if (!esisteOK)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato bottone OK", true);
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
				javascript = @"document.querySelectorAll('#tipo_ut_button')[0].click();";
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await Task.Delay(300);
				bool esisteCombo = await formRef.WaitForVisibility("#ut2a", 10);
				if (!esisteCombo)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato combo con elenco incaricati");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
				Logga("prima di seleziona condominio", LogGravitaEnum.dettagliato);
				javascript = @"
					var comboEl = document.querySelectorAll('#ut2a')[0];
					for ( var i = 0; i < comboEl.options.length; i++ ) {
					   if (comboEl.options[i].text == '<<CFCONDOMINIO>>')
						   {
							   comboEl.options[i].selected = true;
							   break;
						   }
					};
					".Replace("<<CFCONDOMINIO>>", EscapeJavascript(pCFCondominio));
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				esisteOK = await formRef.WaitForVisibility("#tipo_incarico_submit", 10);
				if (!esisteOK)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato pulsante di conferma/submit");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
				Logga("click su ok...dopo selezione condominio", LogGravitaEnum.dettagliato);
				javascript = @"document.querySelectorAll('#tipo_incarico_submit')[0].click();";
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await formRef.NavigaEAttendiPagina("https://ivaservizi.agenziaentrate.gov.it/cons/cons-web/", 30);
				await Task.Delay(600);
			}
			await formRef.NavigaEAttendiPagina("https://ivaservizi.agenziaentrate.gov.it/cons/cons-web/#/fatture/ricevute", 30);
			return risultato;
		}

		/// <summary>
		/// Returns true when some default card's body contains the VAT-holder phrase after its
		/// first character; an indexOf result of 0 counts as not found.
		/// </summary>
		public async Task<bool> CercaBottoneAccediPiva()
		{
			string result = "0";
			var javascript = @"
					var CercaBottoneAccediPiva = function() {
						var divs = document.querySelectorAll("".card.card-default"");
						for (let index = 0; index < divs.length; index++) {
							const element = divs[index];
							if (element.querySelectorAll('.card-body')[0].textContent.indexOf(
                                'riservata a chi è titolare di una partita IVA')>0) {
								return true;
							}
						}
						return false;
					}
					
					CercaBottoneAccediPiva();
				";
			result = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			return result == "true";
		}
		/// <summary>
		/// Clicks the second submit button on the page (index 1); the caller then waits for the
		/// change-user link.
		/// </summary>
		public async Task<bool> ClickBottoneAccediPiva()
		{
			string result = "0";
			var javascript = @"
					var ClickBottoneAccediPiva = function() {
						var btns = document.querySelectorAll(""button[type='submit']"");
                        btns[1].click();
					}
					
					ClickBottoneAccediPiva();
				";
			result = await formRef.getBrowser().ExecuteScriptAsync(javascript);
			return result == "true";
		}
		/// <summary>
		/// Changes the working user on the intermediary page according to accedi_comeEnum. From the
		/// invoicing access page it clicks ClickBottoneAccediPiva's button, opens change-user,
		/// ticks the radio for the access type and confirms. Except for MeStesso, it then fills in
		/// the subject (Incaricato selects the #ut2a option by text; Delegato and Intermediario
		/// write into #cf_inserito) and clicks that type's submit button. An error alert within 2,
		/// or a missing portlet container afterwards, is recorded and returns false. Otherwise an
		/// optional #sceltapiva choice is made and received invoices are opened.
		/// </summary>
		private async Task<bool> SelezionaTipoUtenzaCommercialisti(CSoggettoFiscale pCondominio)
		{
			bool risultato = true;
			string javascript = "";
			string pCFCondominio = pCondominio.cf_piva;
			Logga("procedura di selezione tipo utenza (Commercialisti)", LogGravitaEnum.dettagliato);

			bool esisteInformativa = await formRef.querySelectorAll("#chiudi_informativa");
			if (esisteInformativa)
			{
				Logga("chiudi eventuali informativa", LogGravitaEnum.dettagliato);
				await formRef.querySelectorAllClick("#chiudi_informativa");
				Logga("chiudi eventuali informativa...chiusa", LogGravitaEnum.dettagliato);
			}
			await formRef.NavigaEAttendiPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/servizi/accessoFatturazione", 30);
			bool esisteBottoneAccedi = await formRef.WaitForVisibility("button[type='submit']", 30);
			if (!esisteBottoneAccedi)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio,
					EsitoOperazioneEnum.errore,
					TipoErroreEnum.erroreNavigazioneSitoAdE,
					"Impossibile raggiungere la pagina iniziale di accesso alla fatturazione, in particolare non è stato possibile trovare il bottone 'Accedi' in 'Fatture e corrispettivi', nella pagina:https://portale.agenziaentrate.gov.it/PortaleWeb/servizi/accessoFatturazione");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}

			await ClickBottoneAccediPiva();

			bool okCambioUtenza = await formRef.WaitForVisibility("a[href='/portale/scelta-utenza-lavoro']", 30);
			if (!okCambioUtenza)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio,
				EsitoOperazioneEnum.errore,
				TipoErroreEnum.erroreNavigazioneSitoAdE,
				"Impossibile raggiungere la pagina di cambio utenza");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			await formRef.querySelectorAllClick("a[href='/portale/scelta-utenza-lavoro']");

			okCambioUtenza = await formRef.WaitForVisibilityAlternativeValues("#utenza-1", "#username.form-control", 30);
			if (!okCambioUtenza)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio,
				EsitoOperazioneEnum.errore,
				TipoErroreEnum.erroreNavigazioneSitoAdE,
				"Impossibile raggiungere la pagina di cambio utenza");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			string idDaCercare = "";
			if (pCondominio.accedi_comeEnum == AccediCome_Enum.Incaricato) idDaCercare = "#ut1a2";
			if (pCondominio.accedi_comeEnum == AccediCome_Enum.Delegato) idDaCercare = "#ut1a3";
			if (pCondominio.accedi_comeEnum == AccediCome_Enum.MeStesso) idDaCercare = "#ut1a1";
			if (pCondominio.accedi_comeEnum == AccediCome_Enum.Intermediario) idDaCercare = "#ut1a5";

			bool esisteTipoUtenza = await formRef.WaitForVisibility(idDaCercare, 10);
			if (!esisteTipoUtenza)
			{
				string msgErr = string.Format("Errore durante la fase di cambio utenza; ovvero nel momento in cui si seleziona il soggetto fiscale per cui operare. " +
					$"L'accesso al soggetto è stato definito come 'Accedi come {pCondominio.accedi_comeEnum}', " +
					"ma nella schermata di selezione tipo utenza non è stato trovata la possibilità di scegliere l'accesso come " + pCondominio.accedi_comeEnum.DescrizioneAccediCome());
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio,
					EsitoOperazioneEnum.errore,
					TipoErroreEnum.erroreNavigazioneSitoAdE,
					msgErr);
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			javascript = (@"document.querySelectorAll('<<TIPOUTENZA>>')[0].checked = true;"
					.Replace("<<TIPOUTENZA>>", idDaCercare));
			await formRef.getBrowser().ExecuteScriptAsync(javascript);
			bool esisteOK = await formRef.WaitForVisibility("#tipo_ut_button", 10);
			if (!esisteOK)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio,
					EsitoOperazioneEnum.errore,
					TipoErroreEnum.erroreNavigazioneSitoAdE,
					"Nella form di selezione tipo utenza non trovato bottone OK per la scelta del tipo utenza (me stesso / incaricato / delega diretta / incaricato non delegato)",
					true);
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			javascript = @"document.querySelectorAll('#tipo_ut_button')[0].click();";
			await formRef.getBrowser().ExecuteScriptAsync(javascript);

			if (pCondominio.accedi_comeEnum != AccediCome_Enum.MeStesso)
			{
				string idComboDaCercare = "";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Incaricato) idComboDaCercare = "#ut2a";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Delegato) idComboDaCercare = "#cf_inserito";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.MeStesso) idComboDaCercare = "";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Intermediario) idComboDaCercare = "#cf_inserito";
				bool esisteCombo = await formRef.WaitForUserVisibility(idComboDaCercare);
				if (!esisteCombo)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato campo in cui selezionare per quale soggetto fiscale operare");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
				Logga("prima di selezione soggetto fiscale per cui operare", LogGravitaEnum.dettagliato);
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Incaricato)
				{
					javascript = @"
					var comboEl = document.querySelectorAll('<#idDaCercare#>')[0];
					for ( var i = 0; i < comboEl.options.length; i++ ) {
					   if (comboEl.options[i].text == '<#pCFCondominio#>')
						   {
							   comboEl.options[i].selected = true;
							   break;
						   }
					};
					";
					javascript = javascript.Replace("<#pCFCondominio#>", EscapeJavascript(pCFCondominio));
					javascript = javascript.Replace("<#idDaCercare#>", idComboDaCercare);
				}
				else if ((pCondominio.accedi_comeEnum == AccediCome_Enum.Delegato) || (pCondominio.accedi_comeEnum == AccediCome_Enum.Intermediario))
				{
					// Delegato and Intermediario use a text field, so the value is written
					// directly with no change event.
					javascript = @"
					var comboEl = document.querySelectorAll('<#idDaCercare#>')[0];
					comboEl.value = '<#pCFCondominio#>';
					";
					javascript = javascript.Replace("<#pCFCondominio#>", EscapeJavascript(pCFCondominio));
					javascript = javascript.Replace("<#idDaCercare#>", idComboDaCercare);
				}
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				string idBottoneSubmit = "";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Incaricato) idBottoneSubmit = "#tipo_incarico_submit";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Delegato) idBottoneSubmit = "#delega_submit";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.MeStesso) idBottoneSubmit = "";
				if (pCondominio.accedi_comeEnum == AccediCome_Enum.Intermediario) idBottoneSubmit = "#inserisci_cf_submit";

				esisteOK = await formRef.WaitForUserVisibility(idBottoneSubmit);
				if (!esisteOK)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nella form di selezione tipo utenza non trovato pulsante di conferma dopo la compilazione del soggetto fiscale per cui operare.");
					SegnalaAnomalia(subEsito.descrizione);
					return false;
				}
				Logga("click su ok...dopo selezione condominio", LogGravitaEnum.dettagliato);
				javascript = @"document.querySelectorAll('<#idBottoneSubmit#>')[0].click();";
				javascript = javascript.Replace("<#idBottoneSubmit#>", idBottoneSubmit);
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
			}
			// The text of up to two error alerts is joined into the recorded message.
			bool presenzaErrore = await formRef.WaitForVisibility(".alert.alert-error", 2);
			if (presenzaErrore)
			{
				javascript = @"
								var result = '';
								var arr = document.querySelectorAll("".alert.alert-error"");
								const[alert1,alert2] = arr;
								if (arr.length > 0) {
									if (alert1) {
										result += alert1.innerText;
									}
									if (alert2) {
										result += alert2.innerText;
									}                                                            
								}
								result;
							";
				var strResult = await formRef.getBrowser().ExecuteScriptAsync(javascript);
				strResult = JsonSerializer.Deserialize<string>(strResult);
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Il sito dell'Agenzia delle entrate non consente di selezionare il soggetto fiscale, errore: " + strResult);
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			// The user-choice portlet container must appear, with a timeout of 30, for the subject
			// to count as selected.
			esisteOK = await formRef.WaitForVisibility("#p_SceltaUtenzaLavoro_WAR_SceltaUtenzaLavoroportlet", 30);
			if (!esisteOK)
			{
				CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(pCFCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Dopo aver selezionato il soggetto fiscale su cui operare non è possibile raggiungere la pagina in cui si possono scegliere le fatture.");
				SegnalaAnomalia(subEsito.descrizione);
				return false;
			}
			// When #sceltapiva is present, the subject code is set as its value with a change
			// event and #delega_submit_piva is clicked.
			bool esisteSceltaPiva = await formRef.querySelectorAll("#sceltapiva");
			if (esisteSceltaPiva)
			{
				javascript = @"
                var element = document.getElementById('sceltapiva');
                var trigger = Object.getOwnPropertyDescriptor(window.HTMLSelectElement.prototype,'value').set;
                trigger.call(element, '<<CFCONDOMINIO>>');
                var event = new Event('change', { bubbles: true });
                element.dispatchEvent(event);
                    ".Replace("<<CFCONDOMINIO>>", EscapeJavascript(pCFCondominio));
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await formRef.querySelectorAllClick("#delega_submit_piva");
			}
			bool okUtente = await formRef.querySelectorAllWithText("#utente strong", "textContent", loginData.UserName, false);
			bool okAzienda = await formRef.querySelectorAllWithText("#per-conto strong", "textContent", pCFCondominio, false);

			await formRef.NavigaEAttendiPagina("https://ivaservizi.agenziaentrate.gov.it/cons/cons-web/#/fatture/ricevute", 30);
			return risultato;
		}

		/// <summary>
		/// For each CRichiestaDelega, opens the delegation insertion form, picks the intermediary
		/// type radio, fills in the subject and administrator codes and submits. It then enters the
		/// PIN on the confirmation page and submits again. A field error or a bad PIN is recorded
		/// and the loop moves to the next request. A form that cannot be reached ends the run at
		/// once. At the end it clicks the first button containing 'esci', with confirmations
		/// auto-accepted, and clears LastLoggedUserName.
		/// </summary>
		private async Task<CEsitoOperazione> NavigazioneRichiesteDelega()
		{
			Logga("inizio Navigazione Richieste Delega", LogGravitaEnum.dettagliato);
			await InizializzaWebBrowser("https://portale.agenziaentrate.gov.it/PortaleWeb/home");
			CEsitoOperazione esitoLogin = await _gestoreLogin.EseguiLoginSeNecessario(loginData, true);
			if (esitoLogin.esito != EsitoOperazioneEnum.ok)
			{
				esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreparametriLogin, esitoLogin.descrizione);
				SegnalaAnomalia(esitoOperazione.descrizione);
				return esitoOperazione;
			}
			foreach (CRichiestaDelega richiestaDelega in _parametriLancio.listaRichiesteDelega)
			{
				string javascript = "";

				Logga("inizio elaborazione richiesta per " + richiestaDelega.CodiceFiscaleCondominio + " Amministratore: " + richiestaDelega.CodiceFiscaleAmministratore, LogGravitaEnum.per_utente);

				bool okPaginaDeleghe = false;

				await formRef.NavigaEAttendiPagina("https://telematici.agenziaentrate.gov.it/Servizi/DelegaIntermediari/GestDelegheCass/Inserimento/IIns.jsp");
				okPaginaDeleghe = await formRef.WaitForVisibility("input[name='tipoInt'][tabindex='2']", 30);
				if (!okPaginaDeleghe)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(richiestaDelega.CodiceFiscaleCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Non è possibile accedere alla pagina 'Inserimento delega' del sito dell'Agenzia delle Entrate, riprovare in un altro momento. Se il problema persiste contattare l'assistenza.", true);
					SegnalaAnomalia(subEsito.descrizione);
					return esitoOperazione;
				}
				javascript = (@"
						   document.querySelectorAll(""input[name='tipoInt'][tabindex='2']"")[0].click();
						");
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				javascript = (@"
						   var cfCondominio = document.querySelectorAll(""input[name='codFisc11']"")[0];
						   var cfAmministratore = document.querySelectorAll(""input[name='codFiscRappr']"")[0];
						   cfCondominio.value = '{CFCondominio}';
						   cfAmministratore.value = '{CFAmministratore}';
						"
				).Replace("{CFCondominio}", EscapeJavascript(richiestaDelega.CodiceFiscaleCondominio))
				.Replace("{CFAmministratore}", EscapeJavascript(richiestaDelega.CodiceFiscaleAmministratore));
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await Task.Delay(600);
				javascript = (@"
						   document.querySelectorAll(""input[type='submit'].conferma"")[0].click();
						"
				);
				await formRef.getBrowser().ExecuteScriptAsync(javascript);
				await Task.Delay(400);
				// An #errore element after the first submit means the codes were refused, and no
				// PIN step follows.
				bool presenzaErrore = await formRef.querySelectorAll("#errore");
				if (presenzaErrore)
				{
					CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(richiestaDelega.CodiceFiscaleCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Errore nei campi Codice Fiscale Condominio e/o Codice fiscale amministratore. Verificare che siano nel formato corretto.");
					SegnalaAnomalia(subEsito.descrizione);
				}
				else
				{
					bool bOKPresenzaPIN = await formRef.WaitForVisibility("#codicepin", 30);
					if (!bOKPresenzaPIN)
					{
						CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(richiestaDelega.CodiceFiscaleCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Dopo la conferma di Codice Fiscale condominio e amministratore non è stato possibile raggiungere la pagina di conferma");
						SegnalaAnomalia(subEsito.descrizione);
					}
					else
					{
						await formRef.ImpostaTestoCampoForm("codicepin", loginData.CodicePin);
						javascript = (@"
								document.querySelectorAll(""input[type='submit'].conferma"")[0].click();
								"
						);
						await formRef.getBrowser().ExecuteScriptAsync(javascript);
						// The check runs right after the click with no wait, so it sees only a
						// .error element that is already present.
						presenzaErrore = await formRef.querySelectorAll(".error");                        
						if (presenzaErrore)
						{
							CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto(richiestaDelega.CodiceFiscaleCondominio, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreMancaPin, "Errore nel codice PIN. Verificare.");
							SegnalaAnomalia(subEsito.descrizione);
						}
						else Logga("inviata richiesta per " + richiestaDelega.CodiceFiscaleCondominio + " Amministratore: " + richiestaDelega.CodiceFiscaleAmministratore, LogGravitaEnum.per_utente);
					}
				}
			}
			Logga("effettua logout...", LogGravitaEnum.dettagliato);
			// Overrides window.confirm so that the logout confirmation answers yes, then clicks
			// the first .btn whose text contains 'esci' in any case.
			string javascriptLogout = @"                    
							window.confirm = function(){ return true; }; 

							var elems = document.querySelectorAll('.btn');
							for ( var i = 0; i < elems.length; i++ ) {
								if ( elems[i].textContent.toLowerCase().indexOf('esci') >= 0 ) {
									elems[i].click();
									break;
								}
							}";
			await formRef.getBrowser().ExecuteScriptAsync(javascriptLogout);
			Logga("effettua logout...fatto", LogGravitaEnum.dettagliato);
			formRef.LastLoggedUserName = "";
			formRef.OnLavoroCompletato(null);
			return esitoOperazione;
		}

		/// <summary>
		/// Replaced by each entry point and read by every navigation method; it is null until one
		/// entry point has run.
		/// </summary>
		private CParametriLancio _parametriLancio { get; set; }
		private CGestoreLogin _gestoreLogin { get; set; }
		/// <summary>
		/// Set to 0 in NavigazioneFatture and in NavigazioneAmministratori, and raised by one on
		/// each successful download.
		/// </summary>
		private int _numeroFattureScaricate { get; set; }
		/// <summary>
		/// These token fields hold the last non-empty request headers seen by
		/// CoreWebView2_WebResourceRequested; x-token and x-b2bcookie are sent back by
		/// AggiungiTutteLeHeaderCommercialisti.
		/// </summary>
		private string _preComToken { get; set; }
		private string _xToken { get; set; }
		private string _xB2BToken { get; set; }
		/// <summary>
		/// Refreshed from localStorage before each administrator download.
		/// </summary>
		private string _xAppl { get; set; }

		private string _idElementoPaginazione { get; } = @"nav[aria-label='Paginazione ...']";
		private string _idElementoErroriRicerca { get; } = @"p.alert-content";
		/// <summary>
		/// Selector for page-number elements, set by each navigation method and read by
		/// EstrazioneNumeroTotalePaginePaginazione.
		/// </summary>
		private string _idElementoPaginazionePagina = "";
		/// <summary>
		/// Set at the start of NavigazioneAmministratori and NavigazioneCommercialisti, and read by
		/// the pagination, counting and navigation helpers to choose selectors.
		/// </summary>
		private EnumTipoProfiloAccesso _tipoProfiloAccesso;
		private enum EnumTipoProfiloAccesso
		{
			Amministratori = 10,
			Commercialisti = 20
		}
	}

}
