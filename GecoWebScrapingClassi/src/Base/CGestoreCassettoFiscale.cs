/*
 * Carries out two operations in the tax portal's drawer. OttieniFileF24 stores its parameters in
 * fields and runs ScaricaF24 through the cancellable start. ScaricaF24 opens the home page and
 * logs in through CGestoreLogin. It then opens the payments page, fills in the delegating
 * subject's tax code and the dates, searches, and reads the payments and balances tables into
 * semicolon-separated text returned in Base64. SelezionaTipoUtenzaComeIncaricato works on a page
 * that is already logged in and builds its own results instead of touching esitoOperazione, so
 * CGestoreIndirizzoTelematico can call it for each subject and keep its own result.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace GecoWebScraping.Classi
{
    /// <summary>Work on the tax drawer: choosing the subject the user works for, the F24 lists of a delegating subject.</summary>
    public class CGestoreCassettoFiscale : CGestoreBase
    {
        private const string _urlVersamenti = "https://portale.agenziaentrate.gov.it/PortaleWeb/servizi/cassetto/versamenti";
        private CGestoreLogin _gestoreLogin;
        private string _cf;
        private DateTime _dataDa, _dataA;
        private TipoFileF24Enum _tipo;

        public CGestoreCassettoFiscale(FrmEdge pFormRef) : base(pFormRef)
        {
            // A login manager of its own, sharing the same browser form.
            _gestoreLogin = new CGestoreLogin(pFormRef);
        }

        /// <summary>
        /// The F24 payments (with SaldiEstrail also the credit balances) of pCodiceFiscale between
        /// the two dates, from the drawer of a subject that has delegated the user. The result's
        /// datum is the file (";"-separated text) in Base64.
        /// </summary>
        public async Task<CEsitoOperazione> OttieniFileF24(string pUserName, string pPassword, string pCodPin, string pCodiceFiscale, string pCodiceSegreto, DateTime pDataDa, DateTime pDataA, TipoFileF24Enum pTipo, FormatoFile pFormato, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser)
        {
            try
            {
                esitoOperazione = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
                // This operation reports no progress.
                InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, null);
                InizializzaDatiLogin(pUserName, pPassword, pCodPin, pCodiceSegreto);
                _cf = pCodiceFiscale;
                _dataDa = pDataDa;
                _dataA = pDataA;
                _tipo = pTipo;
                CEsitoOperazione esitoAuth = formRef.Autorizzazione();
                if (!esitoAuth.IsOk) return esitoAuth;
                // ScaricaF24 takes no parameters, hence the fields set above.
                return esitoOperazione = await StartOperazioneAnnullabile(ScaricaF24);
            }
            catch (Exception ex)
            {
                return AssegnaEsitoDaEccezione(ex, "CGestoreCassettoFiscale - OttieniFileF24");
            }
        }

        private async Task<CEsitoOperazione> ScaricaF24()
        {
            await InizializzaWebBrowser("https://portale.agenziaentrate.gov.it/PortaleWeb/home");
            CEsitoOperazione esitoLogin = await _gestoreLogin.EseguiLoginSeNecessario(loginData, true);
            if (!esitoLogin.IsOk)
                return AssegnaEsitoErrore(TipoErroreEnum.erroreparametriLogin, esitoLogin.descrizione);
            await formRef.NavigaEAttendiPagina(_urlVersamenti, 30);
            // The delegating-subject field is the sign that the payments page has loaded.
            if (!await formRef.WaitForVisibility("#cfDelegante", 30))
                return AssegnaEsitoErrore(TipoErroreEnum.erroreNavigazioneSitoAdE, "Pagina dei versamenti del cassetto fiscale non raggiungibile");
            await formRef.ImpostaTestoCampoForm("cfDelegante", _cf);
            await formRef.ImpostaTestoCampoForm("dataDal", _dataDa.ToString("dd/MM/yyyy"));
            await formRef.ImpostaTestoCampoForm("dataAl", _dataA.ToString("dd/MM/yyyy"));
            // Only SaldiEstrail ticks the balances option; other types search payments alone.
            if (_tipo == TipoFileF24Enum.SaldiEstrail)
                await formRef.querySelectorAllClick("#conSaldi");
            await formRef.querySelectorAllClick("#cerca");
            // Waits for either the results table or an error alert; seeing neither within the wait
            // is a failure.
            if (!await formRef.WaitForVisibilityAlternativeValues("table#versamenti", ".alert.alert-error", 30))
                return AssegnaEsitoErrore(TipoErroreEnum.erroreNavigazioneSitoAdE, "Nessuna risposta dalla ricerca dei versamenti");
            // A non-null alert text means the search was refused, and it becomes the overall
            // error.
            string errore = await formRef.getTextContent(".alert.alert-error");
            if (errore != null)
                return AssegnaEsitoErrore(TipoErroreEnum.erroreNavigazioneSitoAdE, errore.Trim());

            var testo = new StringBuilder();
            // Tables are read in this order, a missing or empty one is skipped, and a blank line
            // separates the two. With rows [["Data","Importo"],["01/02/2025","100,00"]], the text
            // is "Data;Importo" and then "01/02/2025;100,00", one per line.
            foreach (string tabella in new[] { "versamenti", "saldi" })
            {
                // The script returns each row's header and data cells as trimmed strings, so the
                // JSON is an array of string arrays.
                string json = await formRef.getBrowser().ExecuteScriptAsync(
                    "Array.prototype.map.call(document.querySelectorAll('table#" + tabella + " tr'), function(r) { " +
                    "return Array.prototype.map.call(r.querySelectorAll('th, td'), function(c) { return c.textContent.trim(); }); });");
                if (json == "null") continue;
                List<List<string>> righe = JsonConvert.DeserializeObject<List<List<string>>>(json);
                if (righe.Count == 0) continue;
                if (testo.Length > 0) testo.AppendLine();
                foreach (List<string> riga in righe) testo.AppendLine(string.Join(";", riga));
            }
            // The outcome is set to Completata rather than ok.
            esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.Completata, TipoErroreEnum.nonDefinito, "");
            // The text is encoded as UTF-8 before Base64, so the caller must decode with the same
            // encoding.
            esitoOperazione.datoAggiuntivo = Convert.ToBase64String(Encoding.UTF8.GetBytes(testo.ToString()));
            return esitoOperazione;
        }

        /// <summary>
        /// Chooses the condominium pCodiceFiscale as "incaricato" on the change-of-user page; the
        /// result's datum is the name the portal shows for it. pDaHome: reopen the page first.
        /// </summary>
        public async Task<CEsitoOperazione> SelezionaTipoUtenzaComeIncaricato(string pCodiceFiscale, bool pDaHome)
        {
            // The page is opened on every call.
            await formRef.NavigaEAttendiPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/cambiautenza", 30);
            if (!await formRef.WaitForVisibility("select#utenza", 30))
                return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Impossibile raggiungere la pagina di Cambio Utenza");
            // Clicks the radio button with value '2' before the subject is chosen.
            await formRef.querySelectorAllClick("input[value='2']");
            // The script picks the subject only if an option has exactly that tax code. It fires
            // change so the page reacts as it would to a user's choice, submits the form, and
            // evaluates to whether the code was found. Single quotes are stripped from the code to
            // keep it inside the string literals.
            string js = @"
                var sel = document.querySelector('select#utenza');
                var trovato = Array.prototype.some.call(sel.options, function(o) { return o.value === '{CF}'; });
                if (trovato) { sel.value = '{CF}'; sel.dispatchEvent(new Event('change', { bubbles: true })); document.querySelector(""button.btn.btn-primary[type='submit']"").click(); }
                trovato;".Replace("{CF}", pCodiceFiscale.Replace("'", ""));
            // ExecuteScriptAsync returns JSON, so a found subject comes back as "true".
            if (await formRef.getBrowser().ExecuteScriptAsync(js) != "true")
                return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.soggettoNonCollegato, "Il soggetto " + pCodiceFiscale + " non è tra le utenze di lavoro");
            // The switch counts as done only when the user info area shows the tax code.
            if (!await formRef.WaitForVisibilityText("#user-info-data-container", "textContent", pCodiceFiscale, 30))
                return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Selezione del soggetto " + pCodiceFiscale + " non riuscita");
            string nome = await formRef.getTextContent("#user-info-data-container .nome-utenza");
            // The displayed name, trimmed, or "" when the element gives no text.
            return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "") { datoAggiuntivo = (nome ?? "").Trim() };
        }
    }
}
