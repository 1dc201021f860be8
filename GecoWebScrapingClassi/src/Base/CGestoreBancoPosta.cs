/*
 * Downloads BancoPosta account documents for each condominium and account in a CBPIOLRichiesta.
 * ScaricaDati resets the shared result, stores the run data and the request, checks authorization
 * and then runs Scarica through the cancellable start. Scarica opens the home page and waits for
 * the user's own login. For each condominium it selects the company with ScegliAzienda and, if
 * that works, fetches each account's document with ScaricaDocumento. Each failed choice or
 * download becomes a subject error keyed by the condominium's tax code and the loop goes on, while
 * the successes are gathered into a CBPIOLRisposta that is the result's datum.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Downloads account documents (statement, transactions list, 896 list) from BancoPosta Impresa
    /// Online. The user logs in in the browser window; then, for each condominium (company code) and
    /// account of the request, the document is asked for and saved where the request says.
    /// </summary>
    public class CGestoreBancoPosta : CGestoreBase
    {
        private const string _urlBase = "https://bancopostaimpresaonline.poste.it/bpiol/";
        /// <summary>
        /// Set by ScaricaDati before the run and read by Scarica, which takes no parameters because
        /// StartOperazioneAnnullabile expects a parameterless delegate.
        /// </summary>
        private CBPIOLRichiesta _richiesta;

        public CGestoreBancoPosta(FrmEdge pFormRef) : base(pFormRef)
        {
        }

        public async Task<CEsitoOperazione> ScaricaDati(CBPIOLRichiesta pRichiesta, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser, IProgress<CProgressoElaborazione> pProgress)
        {
            try
            {
                // A fresh result on every call, so sub-results from an earlier run on the same
                // instance don't carry over.
                esitoOperazione = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
                InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, pProgress);
                _richiesta = pRichiesta;
                // Authorization is checked before InizioLavoro; when it fails, its own result is
                // returned and the shared one stays as just reset.
                CEsitoOperazione esitoAuth = formRef.Autorizzazione();
                if (!esitoAuth.IsOk) return esitoAuth;
                formRef.InizioLavoro();
                // The cancellable run's result is both stored and returned; cancellation and
                // licence refusal come back from StartOperazioneAnnullabile as error results,
                // while other exceptions reach the catch below.
                return esitoOperazione = await StartOperazioneAnnullabile(Scarica);
            }
            catch (Exception ex)
            {
                return AssegnaEsitoDaEccezione(ex, "CGestoreBancoPosta - ScaricaDati");
            }
        }

        private async Task<CEsitoOperazione> Scarica()
        {
            await InizializzaWebBrowser(_urlBase + "home");
            // Called before the wait because the login is done by the user in the browser, not by
            // this code.
            formRef.MostraFinestraBrowser(false);
            Logga("In attesa dell'accesso dell'utente a BancoPosta Impresa Online", LogGravitaEnum.per_utente);
            // If the reserved area never becomes visible, the whole run fails as a login error.
            if (!await formRef.WaitForUserVisibility("#area-riservata"))
                return AssegnaEsitoErrore(TipoErroreEnum.erroreparametriLogin, "Accesso a BancoPosta Impresa Online non effettuato");

            var risposta = new CBPIOLRisposta();
            // The response is attached before the loop, so the result holds the same object that
            // fills up as documents are saved.
            esitoOperazione.datoAggiuntivo = risposta;
            // Each condominium counts one step and each of its accounts one more: two condominiums
            // with 2 and 1 accounts give totale 3 + 2 = 5, reported as 20%, 40%, 60% for the first
            // and 80%, 100% for the second (integer division).
            int totale = _richiesta.Condomini.Sum(c => 1 + c.ContiCorrenti.Count), numero = 0;
            foreach (CBPIOLRichiestaCondominio condominio in _richiesta.Condomini)
            {
                cancellationToken.ThrowIfCancellationRequested();
                progress?.Report(new CProgressoElaborazione { NumeroElemento = ++numero, TotaleElementi = totale, PercentualeAvanzamento = numero * 100 / totale, OggettoElaborato = condominio });
                if (!await ScegliAzienda(condominio))
                {
                    // When the company can't be chosen, its accounts are skipped but still
                    // counted, so the numbering stays in step: in the example above numero jumps
                    // from 1 to 3 and the next condominium reports 4 of 5.
                    numero += condominio.ContiCorrenti.Count;
                    continue;
                }
                var rispostaCondominio = new CBPIOLRispostaCondominio { CodiceAzienda = condominio.CodiceAzienda, Descrizione = condominio.Descrizione };
                foreach (CBPIOLRichiestaContoCorrente conto in condominio.ContiCorrenti)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    progress?.Report(new CProgressoElaborazione { NumeroElemento = ++numero, TotaleElementi = totale, PercentualeAvanzamento = numero * 100 / totale, OggettoElaborato = conto });
                    if (await ScaricaDocumento(condominio, conto))
                        rispostaCondominio.ContiCorrenti.Add(new CBPIOLRispostaContoCorrente { Iban = conto.Iban, TipoFile = conto.TipoFile, FileOutput = conto.FileOutput });
                }
                // A condominium enters the response only if at least one of its documents was
                // saved.
                if (rispostaCondominio.ContiCorrenti.Count > 0) risposta.Condomini.Add(rispostaCondominio);
            }
            // Reached only when the loop ends normally; a cancellation exception skips it.
            formRef.OnLavoroCompletato(risposta);
            return esitoOperazione;
        }

        private async Task<bool> ScegliAzienda(CBPIOLRichiestaCondominio pCondominio)
        {
            // The company page is reloaded for every condominium, so each choice starts from the
            // same page.
            await formRef.NavigaEAttendiPagina(_urlBase + "azienda", 30);
            // The script selects the company only if an option with exactly that value exists, and
            // it evaluates to that boolean. Removing single quotes from the code keeps it inside
            // the JavaScript string literals.
            string js = @"
                var sel = document.getElementById('azienda');
                var trovata = sel != null && Array.prototype.some.call(sel.options, function(o) { return o.value === '{COD}'; });
                if (trovata) { sel.value = '{COD}'; document.getElementById('scegli').click(); }
                trovata;".Replace("{COD}", (pCondominio.CodiceAzienda ?? "").Replace("'", ""));
            // ExecuteScriptAsync returns the script's value as JSON, so a found company comes back
            // as the text "true"; anything else means the user has no such company.
            if (await formRef.getBrowser().ExecuteScriptAsync(js) != "true")
            {
                AggiungiSottoEsitoErrore(pCondominio.CodiceFiscale, TipoErroreEnum.soggettoNonCollegato, $"L'azienda {pCondominio.CodiceAzienda} ({pCondominio.Descrizione}) non è tra quelle dell'utente BancoPosta");
                return false;
            }
            // The choice counts as made only when the active-company element shows the code.
            if (!await formRef.WaitForVisibilityText("#azienda-attiva", "textContent", pCondominio.CodiceAzienda, 30))
            {
                AggiungiSottoEsitoErrore(pCondominio.CodiceFiscale, TipoErroreEnum.erroreNavigazioneSitoAdE, "Scelta dell'azienda " + pCondominio.CodiceAzienda + " non riuscita");
                return false;
            }
            return true;
        }

        private async Task<bool> ScaricaDocumento(CBPIOLRichiestaCondominio pCondominio, CBPIOLRichiestaContoCorrente pConto)
        {
            // The slashes in the date format are quoted, so they stay literal whatever the
            // culture's date separator: 5 March 2025 becomes "05/03/2025". The tipoData parameter
            // is added only when TipoData is set.
            string url = _urlBase + "documenti?iban=" + Uri.EscapeDataString(pConto.Iban) + "&tipo=" + pConto.TipoFile
                + "&dal=" + pConto.DataInizio.ToString("dd'/'MM'/'yyyy") + "&al=" + pConto.DataFine.ToString("dd'/'MM'/'yyyy")
                + (pConto.TipoData == null ? "" : "&tipoData=" + Uri.EscapeDataString(pConto.TipoData.ToString()));
            await formRef.NavigaEAttendiPagina(url, 30);
            // Waits for either the download link or an error message; seeing neither means the
            // page was not reached.
            if (!await formRef.WaitForVisibilityAlternativeValues("a.scarica-documento", ".messaggio-errore", 30))
            {
                AggiungiSottoEsitoErrore(pCondominio.CodiceFiscale, TipoErroreEnum.erroreNavigazioneSitoAdE, $"{pConto.TipoFile} {pConto.Iban}: pagina dei documenti non raggiungibile");
                return false;
            }
            // A non-null text from the error element is taken as the portal's refusal and is
            // recorded with that text.
            string errore = await formRef.getTextContent(".messaggio-errore");
            if (errore != null)
            {
                AggiungiSottoEsitoErrore(pCondominio.CodiceFiscale, TipoErroreEnum.erroreNavigazioneSitoAdE, $"{pConto.TipoFile} {pConto.Iban}: {errore.Trim()}");
                return false;
            }
            // The href comes back JSON-encoded, in quotes, so it is deserialized to a plain string
            // before building the Uri.
            string link = Newtonsoft.Json.JsonConvert.DeserializeObject<string>(await formRef.getBrowser().ExecuteScriptAsync("document.querySelector('a.scarica-documento').href;"));
            var indirizzo = new Uri(link);
            var cookies = await formRef.getBrowser().CoreWebView2.CookieManager.GetCookiesAsync(link);
            // The download goes through HttpClient, not the browser, so the browser's cookies for
            // the link are copied by hand into a Cookie header; automatic cookie handling is off,
            // so that header is the only one sent.
            using (var handler = new HttpClientHandler { UseCookies = false })
            using (var logging = new Varie.CLoggingHandler(handler))
            using (var client = new HttpClient(logging))
            {
                var messaggio = new HttpRequestMessage(HttpMethod.Get, indirizzo);
                messaggio.Headers.TryAddWithoutValidation("Cookie", string.Join("; ", cookies.Select(c => c.Name + "=" + c.Value)));
                HttpResponseMessage risposta = await client.SendAsync(messaggio, cancellationToken);
                if (!risposta.IsSuccessStatusCode)
                {
                    AggiungiSottoEsitoErrore(pCondominio.CodiceFiscale, TipoErroreEnum.erroreImprevisto, $"{pConto.TipoFile} {pConto.Iban}: download non riuscito ({(int)risposta.StatusCode})");
                    return false;
                }
                // GetFullPath comes first, so a bare file name still yields a folder. The folder
                // is created if missing, and an existing file is overwritten.
                string cartella = Path.GetDirectoryName(Path.GetFullPath(pConto.FileOutput));
                if (!Directory.Exists(cartella)) Directory.CreateDirectory(cartella);
                File.WriteAllBytes(pConto.FileOutput, await risposta.Content.ReadAsByteArrayAsync());
            }
            // The success is recorded as a subject result for the condominium that carries the
            // output path.
            esitoOperazione.AggiungiEsitoSoggetto(pCondominio.CodiceFiscale, EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, $"{pConto.TipoFile} {pConto.Iban} scaricato", false, pConto.FileOutput);
            return true;
        }
    }
}
