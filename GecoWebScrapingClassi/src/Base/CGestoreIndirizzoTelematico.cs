/*
 * Reads or sets the SDI recipient code of each subject. Both public methods go through Avvia,
 * differing only in the code and the pImposta flag: it resets the result, stores the run and login
 * data, checks authorization, then runs Elabora cancellably. Elabora logs in once. For each
 * subject it switches the portal user to that subject through
 * CGestoreCassettoFiscale.SelezionaTipoUtenzaComeIncaricato, opens the telematic address page, and
 * either reads the code (LeggiStato) or registers or removes it (Registra). Each subject gets its
 * own result keyed by cf_piva, and a failing subject is recorded while the loop moves on.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// The telematic address (SDI recipient code) registered for each subject on the invoices
    /// service: reads it, or registers/removes it.
    /// </summary>
    public class CGestoreIndirizzoTelematico : CGestoreBase
    {
        private const string _urlIndirizzo = "https://serviziae.agenziaentrate.gov.it/FattureWeb/indirizzo-telematico";
        private readonly CGestoreLogin _gestoreLogin;
        /// <summary>
        /// Used only for its user switch; it shares this manager's form and so the same logged-in
        /// browser.
        /// </summary>
        private readonly CGestoreCassettoFiscale _gestoreCassetto;
        private List<CSoggettoFiscale> _soggetti;
        /// <summary>
        /// Set by Avvia, trimmed and uppercased; an empty value means removal.
        /// </summary>
        private string _codiceSDI;
        /// <summary>
        /// false reads the current code, true writes _codiceSDI.
        /// </summary>
        private bool _imposta;

        public CGestoreIndirizzoTelematico(FrmEdge pFormRef) : base(pFormRef)
        {
            _gestoreLogin = new CGestoreLogin(pFormRef);
            _gestoreCassetto = new CGestoreCassettoFiscale(pFormRef);
        }

        /// <summary>Per subject: NessunCodiceSDIAssociato, or CodiceSDIAssociatoNonCoerente with the registered code as datum.</summary>
        public Task<CEsitoOperazione> OttieniStatoAssociazioneSDI(string pUserName, string pPassword, string pCodPin, List<CSoggettoFiscale> pSoggetti, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser, IProgress<CProgressoElaborazione> pProgress)
        {
            // Read mode: the empty code goes unused because _imposta is false.
            return Avvia(pUserName, pPassword, pCodPin, pSoggetti, "", false, pCancellationToken, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pProgress);
        }

        /// <summary>Registers pCodiceSDI for every subject (an empty code removes the registration).</summary>
        public Task<CEsitoOperazione> SettaAssociazioneSDI(string pUserName, string pPassword, string pCodPin, List<CSoggettoFiscale> pSoggetti, string pCodiceSDI, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser, IProgress<CProgressoElaborazione> pProgress)
        {
            // A null code becomes empty, which Registra takes as removal.
            return Avvia(pUserName, pPassword, pCodPin, pSoggetti, pCodiceSDI ?? "", true, pCancellationToken, pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pProgress);
        }

        private async Task<CEsitoOperazione> Avvia(string pUserName, string pPassword, string pCodPin, List<CSoggettoFiscale> pSoggetti, string pCodiceSDI, bool pImposta, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser, IProgress<CProgressoElaborazione> pProgress)
        {
            try
            {
                esitoOperazione = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
                // The window is brought up only when showing the browser was asked for.
                if (pMostraBrowser) formRef.MostraFinestraBrowser(false);
                InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, pProgress);
                InizializzaDatiLogin(pUserName, pPassword, pCodPin);
                _soggetti = pSoggetti ?? new List<CSoggettoFiscale>();
                // " abc1234 " becomes "ABC1234"; the public methods have already replaced null.
                _codiceSDI = pCodiceSDI.Trim().ToUpperInvariant();
                _imposta = pImposta;
                CEsitoOperazione esitoAuth = formRef.Autorizzazione();
                if (!esitoAuth.IsOk) return esitoAuth;
                formRef.InizioLavoro();
                return esitoOperazione = await StartOperazioneAnnullabile(Elabora);
            }
            catch (Exception ex)
            {
                return AssegnaEsitoDaEccezione(ex, "CGestoreIndirizzoTelematico");
            }
        }

        private async Task<CEsitoOperazione> Elabora()
        {
            await InizializzaWebBrowser("https://portale.agenziaentrate.gov.it/PortaleWeb/home");
            CEsitoOperazione esitoLogin = await _gestoreLogin.EseguiLoginSeNecessario(loginData, true);
            if (!esitoLogin.IsOk)
                return esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreparametriLogin, esitoLogin.descrizione);

            int numero = 0;
            foreach (CSoggettoFiscale soggetto in _soggetti)
            {
                cancellationToken.ThrowIfCancellationRequested();
                numero++;
                // The total comes from the list. The loop body runs only with at least one
                // subject, so the division never uses zero; with 4 subjects the steps report 25,
                // 50, 75 and 100.
                progress?.Report(new CProgressoElaborazione { NumeroElemento = numero, TotaleElementi = _soggetti.Count, PercentualeAvanzamento = numero * 100 / _soggetti.Count, MessaggioPersonalizzato = soggetto.cf_piva, OggettoElaborato = soggetto });
                // The switch builds its own result. On failure, its error code and description are
                // copied into this subject's result directly, not through
                // AggiungiSottoEsitoErrore, and the subject is skipped.
                CEsitoOperazione esitoUtenza = await _gestoreCassetto.SelezionaTipoUtenzaComeIncaricato(soggetto.cf_piva, true);
                if (!esitoUtenza.IsOk)
                {
                    esitoOperazione.AggiungiEsitoSoggetto(soggetto.cf_piva, EsitoOperazioneEnum.errore, esitoUtenza.codiceErrore, esitoUtenza.descrizione);
                    continue;
                }
                await formRef.NavigaEAttendiPagina(_urlIndirizzo, 30);
                // The address field marks the page as loaded; if it isn't seen, this subject fails
                // and the next one is tried.
                if (!await formRef.WaitForVisibility("#indirizzo-telematico", 30))
                {
                    AggiungiSottoEsitoErrore(soggetto.cf_piva, TipoErroreEnum.erroreNavigazioneSitoAdE, "Pagina dell'indirizzo telematico non raggiungibile");
                    continue;
                }
                if (_imposta) await Registra(soggetto.cf_piva);
                else await LeggiStato(soggetto.cf_piva);
            }
            // Called with no datum, since all the results are in esitoOperazione.
            formRef.OnLavoroCompletato(null);
            return esitoOperazione;
        }

        private async Task LeggiStato(string pCf)
        {
            // An absent element and an empty one both mean no code.
            string attuale = ((await formRef.getTextContent("#codice-attuale")) ?? "").Trim();
            // Both outcomes are warnings. No comparison with an expected code is made here, so any
            // registered code is reported as CodiceSDIAssociatoNonCoerente, with the code as
            // datum.
            if (attuale.Length == 0)
                esitoOperazione.AggiungiEsitoSoggetto(pCf, EsitoOperazioneEnum.avviso, TipoErroreEnum.NessunCodiceSDIAssociato, "Nessun indirizzo telematico registrato");
            else
                esitoOperazione.AggiungiEsitoSoggetto(pCf, EsitoOperazioneEnum.avviso, TipoErroreEnum.CodiceSDIAssociatoNonCoerente, "Indirizzo telematico registrato: " + attuale).datoAggiuntivo = attuale;
        }

        private async Task Registra(string pCf)
        {
            // An empty code clicks the remove button instead of filling in the field.
            if (_codiceSDI.Length == 0)
                await formRef.querySelectorAllClick("#rimuovi");
            else
            {
                await formRef.ImpostaTestoCampoForm("codiceDestinatario", _codiceSDI);
                await formRef.querySelectorAllClick("#registra");
            }
            // Waits for the portal's success or error alert; seeing neither means no answer.
            if (!await formRef.WaitForVisibilityAlternativeValues(".alert.alert-success", ".alert.alert-error", 30))
            {
                AggiungiSottoEsitoErrore(pCf, TipoErroreEnum.erroreNavigazioneSitoAdE, "Nessuna risposta dopo la registrazione dell'indirizzo telematico");
                return;
            }
            string errore = await formRef.getTextContent(".alert.alert-error");
            // An error alert's text becomes a subject error; otherwise the subject is ok, with the
            // success text as its description.
            if (errore != null)
                esitoOperazione.AggiungiEsitoSoggetto(pCf, EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, errore.Trim());
            else
                esitoOperazione.AggiungiEsitoSoggetto(pCf, EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, ((await formRef.getTextContent(".alert.alert-success")) ?? "").Trim());
        }
    }
}
