/*
 * Wraps one WebView2 control and gives the manager classes page operations built as JavaScript
 * strings and run through ExecuteScriptAsync: navigation with a time limit, polling waits, element
 * checks, clicks and form filling. Selectors, property names and text are JSON-encoded before they
 * are spliced into scripts, and string results are decoded back. The class also holds the run's
 * shared settings, the LastLoggedUserName used by the login manager, a locked log list and the job
 * flag set by InizioLavoro and OnLavoroCompletato. The public Sync and Async methods at the end
 * apply the session options and hand the work to one manager class each.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Web.WebView2.WinForms;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// The browser the managers drive: navigation, the wait/query helpers (all through scripts run
    /// on the page), the download folder and the run's log. Pages of the portal go to the address
    /// set in CIstanzaScraping.IndirizzoPortaleAdE (BancoPosta's: IndirizzoPortaleBancoPosta) when one is set.
    /// </summary>
    public class FrmEdge
    {
        /// <summary>
        /// Every manager built on this object drives this one control, so their navigations and
        /// scripts all act on the same page and session.
        /// </summary>
        private readonly WebView2 _browser = new WebView2();
        /// <summary>
        /// Pause in milliseconds between checks in Attendi and WaitForCondition. A 30-second wait
        /// makes at most about 150 checks, fewer when the scripts themselves are slow.
        /// </summary>
        private const int _intervalloPolling = 200;

        /// <summary>
        /// Defaults to a GecoWebScraping folder under the user's temp directory. The import manager
        /// creates it when it is missing.
        /// </summary>
        public string CartellaDownloadFiles { get; set; } = Path.Combine(Path.GetTempPath(), "GecoWebScraping");
        public bool SeparaInCartellePerCondominio { get; set; }
        public bool AutenticazioneConSPID { get; set; }
        public bool GestioneCafInterno { get; set; }
        public bool UsoCafAbilitato { get; set; }
        /// <summary>
        /// Set by CGestoreLogin after a successful login and cleared on logout. The login check
        /// compares it with the requested user name.
        /// </summary>
        public string LastLoggedUserName { get; set; } = "";
        /// <summary>
        /// Set to true by MostraFinestraBrowser. Nothing in this class sets it back to false.
        /// </summary>
        public bool BrowserVisibile { get; private set; }
        public bool LavoroInCorso { get; private set; }
        /// <summary>
        /// Logga adds lines under a lock on the list itself. A reader on another thread needs the
        /// same lock to enumerate it.
        /// </summary>
        public List<string> Log { get; } = new List<string>();

        /// <summary>
        /// Raised by OnLavoroCompletato with the result object of the job.
        /// </summary>
        public event EventHandler<object> LavoroCompletato;

        public WebView2 getBrowser()
        {
            return _browser;
        }

        public string getCurrentUrl()
        {
            // Reading Source needs an initialised CoreWebView2. Before that, the member access
            // throws a NullReferenceException.
            return _browser.CoreWebView2.Source;
        }

        public void MostraFinestraBrowser(bool pModale)
        {
            BrowserVisibile = true;
            _browser.Show();
        }

        public bool AbilitatoUsoCaf()
        {
            return UsoCafAbilitato;
        }

        /// <summary>The browser must be usable before a job starts.</summary>
        public CEsitoOperazione Autorizzazione()
        {
            try
            {
                // An uninitialised control is returned as an error result instead of being thrown,
                // so callers can stop before any navigation.
                if (_browser?.CoreWebView2 == null)
                    return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Browser non disponibile");
            }
            catch (Microsoft.Web.WebView2.Core.CEccezioneCdp ex)
            {
                return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, ex.Message);
            }
            return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
        }

        public void InizioLavoro()
        {
            LavoroInCorso = true;
            Logga("Inizio lavoro", LogGravitaEnum.dettagliato);
        }

        public void OnLavoroCompletato(object pRisultato)
        {
            LavoroInCorso = false;
            Logga("Lavoro completato", LogGravitaEnum.dettagliato);
            // Handlers run synchronously on the calling thread after LavoroInCorso is cleared, so
            // they already see the job as finished.
            LavoroCompletato?.Invoke(this, pRisultato);
        }

        public void Logga(string pTesto, LogGravitaEnum pGravita)
        {
            // Each line holds the time of day to the second, the severity name in brackets and the
            // text, for example "14:03:07 [dettagliato] Inizio lavoro".
            string riga = $"{DateTime.Now:HH:mm:ss} [{pGravita}] {pTesto}";
            lock (Log) Log.Add(riga);
            Trace.WriteLine(riga);
        }

        public async Task NavigaVersoPagina(string pUrl, int pSecondi)
        {
            // The two mappings are written again before every navigation, so the current
            // CIstanzaScraping values apply each time a page is requested.
            Microsoft.Web.WebView2.Core.CoreWebView2.IndirizziLocali[CIstanzaScraping.DominioAdE] = CIstanzaScraping.IndirizzoPortaleAdE;
            Microsoft.Web.WebView2.Core.CoreWebView2.IndirizziLocali[CIstanzaScraping.DominioBancoPosta] = CIstanzaScraping.IndirizzoPortaleBancoPosta;
            Task navigazione = _browser.CoreWebView2.NavigateAsync(pUrl);
            // Whichever task finishes first ends the wait. A navigation slower than pSecondi is
            // not cancelled, goes on in the background and is not reported as a timeout.
            await Task.WhenAny(navigazione, Task.Delay(pSecondi * 1000));
        }

        public async Task NavigaEAttendiPagina(string pUrl, int pSecondi = 30)
        {
            await NavigaVersoPagina(pUrl, pSecondi);
            // readyState is then polled for up to pSecondi more, so the whole call can take about
            // twice pSecondi.
            await WaitForCondition("document.readyState", s => s == "complete", pSecondi);
        }

        private static string Js(string s)
        {
            // JSON string encoding gives a quoted and escaped JavaScript literal. For example,
            // ab"c becomes "ab\"c" with the outer quotes, and null becomes the empty literal "".
            return Newtonsoft.Json.JsonConvert.ToString(s ?? "");
        }

        private static string DecodificaStringa(string pJson)
        {
            // ExecuteScriptAsync returns the result as JSON text. A string comes back quoted and
            // escaped, and JavaScript null comes back as the word null. Both become a plain string
            // or null here, and numbers or booleans are returned as their JSON text.
            if (pJson == null || pJson == "null") return null;
            if (pJson.StartsWith("\"")) return Newtonsoft.Json.JsonConvert.DeserializeObject<string>(pJson);
            return pJson;
        }

        private async Task<bool> Attendi(string pScriptBooleano, int pSecondi)
        {
            // The deadline is checked after each try, so the script runs at least once even when
            // pSecondi is 0.
            DateTime limite = DateTime.Now.AddSeconds(pSecondi);
            do
            {
                // Only the exact JSON text true counts. A truthy non-boolean result such as 1 or a
                // non-empty string keeps the loop polling.
                if (await _browser.ExecuteScriptAsync(pScriptBooleano) == "true") return true;
                await Task.Delay(_intervalloPolling);
            } while (DateTime.Now < limite);
            return false;
        }

        private static string ScriptVisibile(string pSelettore)
        {
            // An element counts as visible when its hidden property is false and its inline
            // display style is not none. Stylesheet rules and hidden ancestors are not checked,
            // and any one matching element is enough.
            return "Array.prototype.some.call(document.querySelectorAll(" + Js(pSelettore) + "), function(e) { return !e.hidden && (!e.style || e.style.display !== 'none'); })";
        }

        public Task<bool> WaitForVisibility(string pSelettore, int pSecondi)
        {
            return Attendi(ScriptVisibile(pSelettore), pSecondi);
        }

        public Task<bool> WaitForUserVisibility(string pSelettore)
        {
            // Uses a fixed limit of 120 seconds instead of a caller-supplied one.
            return Attendi(ScriptVisibile(pSelettore), 120);
        }

        public Task<bool> WaitForVisibilityText(string pSelettore, string pProprieta, string pTesto, int pSecondi)
        {
            // Runs the same text test as querySelectorAllWithText, without the click, until an
            // element matches or time runs out.
            return Attendi(ScriptConTesto(pSelettore, pProprieta, pTesto), pSecondi);
        }

        public Task<bool> WaitForVisibilityAlternativeValues(string pSelettore1, string pSelettore2, int pSecondi)
        {
            // Each test is wrapped in parentheses and joined with ||, so the wait ends as soon as
            // either selector has a visible element. The result does not say which selector
            // matched.
            return Attendi("(" + ScriptVisibile(pSelettore1) + ") || (" + ScriptVisibile(pSelettore2) + ")", pSecondi);
        }

        public async Task<bool> WaitForCondition(string pScript, Func<string, bool> pCondizione, int pSecondi)
        {
            DateTime limite = DateTime.Now.AddSeconds(pSecondi);
            do
            {
                // The predicate receives the decoded value. A test against "complete" therefore
                // sees the plain text, not the quoted JSON.
                string valore = DecodificaStringa(await _browser.ExecuteScriptAsync(pScript));
                if (pCondizione(valore)) return true;
                await Task.Delay(_intervalloPolling);
            } while (DateTime.Now < limite);
            return false;
        }

        public async Task<bool> querySelectorAll(string pSelettore)
        {
            // Checks only that at least one element matches, whether or not it is visible.
            return await _browser.ExecuteScriptAsync("document.querySelectorAll(" + Js(pSelettore) + ").length > 0") == "true";
        }

        public async Task querySelectorAllClick(string pSelettore)
        {
            // Only the first match is clicked. When nothing matches, the call does nothing and
            // reports nothing.
            await _browser.ExecuteScriptAsync("var __e = document.querySelectorAll(" + Js(pSelettore) + "); if (__e.length > 0) __e[0].click();");
        }

        private static string ScriptConTesto(string pSelettore, string pProprieta, string pTesto, bool pClicca = false)
        {
            // The named property is read from each element, for example textContent or value. It
            // is converted with String and searched case-sensitively for pTesto as a substring.
            // The first matching element ends the loop and is clicked first when pClicca is set.
            return "(function() { var el = document.querySelectorAll(" + Js(pSelettore) + "); for (var i = 0; i < el.length; i++) { var v = el[i][" + Js(pProprieta) + "]; " +
                   "if (v !== undefined && v !== null && String(v).indexOf(" + Js(pTesto) + ") >= 0) { " + (pClicca ? "el[i].click(); " : "") + "return true; } } return false; })()";
        }

        /// <summary>True when an element matching the selector has the text in the property; with pClicca it is clicked.</summary>
        public async Task<bool> querySelectorAllWithText(string pSelettore, string pProprieta, string pTesto, bool pClicca)
        {
            return await _browser.ExecuteScriptAsync(ScriptConTesto(pSelettore, pProprieta, pTesto, pClicca)) == "true";
        }

        public async Task<string> getTextContent(string pSelettore)
        {
            // querySelector takes only the first match. When there is none, the script yields null
            // and the method returns null.
            return DecodificaStringa(await _browser.ExecuteScriptAsync("var __e = document.querySelector(" + Js(pSelettore) + "); __e ? __e.textContent : null;"));
        }

        /// <summary>Sets a form field found by id as typing would (native setter, then input and change events).</summary>
        public async Task ImpostaTestoCampoForm(string pId, string pValore)
        {
            // A missing id does nothing and reports nothing. The setter comes from the
            // HTMLInputElement prototype, so it is meant for input elements. On another element
            // type the call fails inside the page script.
            await _browser.ExecuteScriptAsync(
                "var __e = document.getElementById(" + Js(pId) + "); if (__e) { " +
                "var __s = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'value').set; __s.call(__e, " + Js(pValore) + "); " +
                "__e.dispatchEvent(new Event('input', { bubbles: true })); __e.dispatchEvent(new Event('change', { bubbles: true })); }");
        }

        #region Calls of the program (session form)

        private void ImpostaSessione(TipoLoginEnum pModalitaAccesso, bool pAbilitaDebug, CancellationTokenSource pCancellationTokenSource, int pTimeoutMinuti)
        {
            // Any mode other than SPID clears the flag, so an earlier call's setting does not
            // carry over.
            AutenticazioneConSPID = pModalitaAccesso == TipoLoginEnum.SPID;
            CIstanzaScraping.modalitaDebug = pAbilitaDebug;
            // A value of zero or less sets no automatic cancellation. Otherwise the caller's token
            // source is cancelled after that many minutes, 30 by default.
            if (pTimeoutMinuti > 0) pCancellationTokenSource.CancelAfter(TimeSpan.FromMinutes(pTimeoutMinuti));
        }

        /// <summary>F24 list of the tax drawer of pCodiceFiscale; on success esito Completata and the file in Base64 as datum.</summary>
        public CEsitoOperazione OttieniFileF24Sync(string pUserName, string pPassword, string pCodPin, string pCodiceFiscale, string pCodiceSegreto, DateTime pDataDa, DateTime pDataA, TipoFileF24Enum pTipo, FormatoFile pFormato, CancellationTokenSource pCancellationTokenSource, string pUtenteLicenza = "", string pPasswordLicenza = "", bool pAttivaGestioneLicenze = false, TipoLoginEnum pModalitaAccesso = TipoLoginEnum.Credenziali, bool pMostraBrowser = false, bool pAbilitaDebug = false, int pTimeoutMinuti = 30)
        {
            ImpostaSessione(pModalitaAccesso, pAbilitaDebug, pCancellationTokenSource, pTimeoutMinuti);
            var gestore = new CGestoreCassettoFiscale(this);
            // Task.Run moves the async work off the calling thread before GetResult blocks on it,
            // so its awaits do not need the blocked thread. GetAwaiter().GetResult rethrows the
            // original exception rather than an AggregateException.
            return Task.Run(() => gestore.OttieniFileF24(pUserName, pPassword, pCodPin, pCodiceFiscale, pCodiceSegreto, pDataDa, pDataA, pTipo, pFormato, pCancellationTokenSource.Token, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser)).GetAwaiter().GetResult();
        }

        public Task<CEsitoOperazione> SettaAssociazioneSDIAsync(string pUserName, string pPassword, string pCodPin, List<CSoggettoFiscale> pSoggetti, string pCodiceSDI, CancellationTokenSource pCancellationTokenSource, string pUtenteLicenza = "", string pPasswordLicenza = "", bool pAttivaGestioneLicenze = false, TipoLoginEnum pModalitaAccesso = TipoLoginEnum.Credenziali, bool pMostraBrowser = false, bool pAbilitaDebug = false, IProgress<CProgressoElaborazione> pProgress = null)
        {
            // Passing 0 means the two SDI calls never get an automatic timeout from
            // ImpostaSessione.
            ImpostaSessione(pModalitaAccesso, pAbilitaDebug, pCancellationTokenSource, 0);
            return new CGestoreIndirizzoTelematico(this).SettaAssociazioneSDI(pUserName, pPassword, pCodPin, pSoggetti, pCodiceSDI, pCancellationTokenSource.Token, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pProgress);
        }

        public Task<CEsitoOperazione> OttieniStatoAssociazioneSDIAsync(string pUserName, string pPassword, string pCodPin, List<CSoggettoFiscale> pSoggetti, CancellationTokenSource pCancellationTokenSource, string pUtenteLicenza = "", string pPasswordLicenza = "", bool pAttivaGestioneLicenze = false, TipoLoginEnum pModalitaAccesso = TipoLoginEnum.Credenziali, bool pMostraBrowser = false, bool pAbilitaDebug = false, IProgress<CProgressoElaborazione> pProgress = null)
        {
            ImpostaSessione(pModalitaAccesso, pAbilitaDebug, pCancellationTokenSource, 0);
            return new CGestoreIndirizzoTelematico(this).OttieniStatoAssociazioneSDI(pUserName, pPassword, pCodPin, pSoggetti, pCancellationTokenSource.Token, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pProgress);
        }

        public Task<CEsitoOperazione> VerificaDatiCatastaliAsync(string pUserName, string pPassword, string pCodPin, string pCodiceSegreto, List<CDatiCatastali_Richiesta> pRichieste, CancellationTokenSource pCancellationTokenSource, string pUtenteLicenza = "", string pPasswordLicenza = "", bool pAttivaGestioneLicenze = false, TipoLoginEnum pModalitaAccesso = TipoLoginEnum.Credenziali, bool pMostraBrowser = false, bool pAbilitaDebug = false, IProgress<CProgressoElaborazione> pProgress = null, int pTimeoutMinuti = 30)
        {
            ImpostaSessione(pModalitaAccesso, pAbilitaDebug, pCancellationTokenSource, pTimeoutMinuti);
            return new CGestoreDatiCatastali(this).EffettuaVerifica(pUserName, pPassword, pCodPin, pCodiceSegreto, pRichieste, pCancellationTokenSource.Token, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pProgress);
        }

        /// <summary>Downloads the BancoPosta documents of the request; the datum of the result is a CBPIOLRisposta.</summary>
        public Task<CEsitoOperazione> DownloadDatiBPIOLAsync(CBPIOLRichiesta pRichiesta, CancellationTokenSource pCancellationTokenSource, string pUtenteLicenza = "", string pPasswordLicenza = "", bool pAttivaGestioneLicenze = false, TipoLoginEnum pModalitaAccesso = TipoLoginEnum.BancoPostaOnline, bool pMostraBrowser = true, bool pAbilitaDebug = false, IProgress<CProgressoElaborazione> pProgress = null, int pTimeoutMinuti = 30)
        {
            ImpostaSessione(pModalitaAccesso, pAbilitaDebug, pCancellationTokenSource, pTimeoutMinuti);
            // Unlike the other calls, this one shows the browser by default, and its default
            // access mode is BancoPostaOnline.
            return new CGestoreBancoPosta(this).ScaricaDati(pRichiesta, pCancellationTokenSource.Token, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pProgress);
        }

        #endregion
    }
}
