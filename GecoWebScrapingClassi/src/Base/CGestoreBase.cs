/*
 * Holds the state and helpers shared by the portal managers. Their entry points reset
 * esitoOperazione, call InizializzaDatiGenerali (and InizializzaDatiLogin when they log in), then
 * hand a private work method to StartOperazioneAnnullabile. The work method reads these protected
 * properties and records outcomes in esitoOperazione, often through the helpers here, which also
 * log through the form.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Base of the managers that drive the portal in the browser form: run data, login data, the
    /// overall result and the helpers that fill it, logging, cancellable start.
    /// </summary>
    public abstract class CGestoreBase
    {
        protected CGestoreBase(FrmEdge pFormRef)
        {
            formRef = pFormRef;
        }

        protected FrmEdge formRef { get; set; }
        /// <summary>
        /// Each manager entry point replaces this with a fresh instance; the helpers below change
        /// whichever instance is current.
        /// </summary>
        protected CEsitoOperazione esitoOperazione { get; set; } = new CEsitoOperazione(EsitoOperazioneEnum.ok, "");
        protected CDatiLogin loginData { get; set; } = new CDatiLogin();
        protected CancellationToken cancellationToken { get; set; }
        protected IProgress<CProgressoElaborazione> progress { get; set; }

        protected string CodiceLicenza { get; set; } = "";
        protected string PasswordLicenza { get; set; } = "";
        protected bool AttivaVerificaLicenza { get; set; }
        protected bool MostraBrowser { get; set; }

        /// <summary>
        /// Null licence strings become empty. The token and the progress sink are kept for the work
        /// loops; progress may be null, which is why loops report with ?. .
        /// </summary>
        protected void InizializzaDatiGenerali(string pCodiceLicenza, string pPasswordLicenza, bool pAttivaVerificaLicenza, bool pMostraBrowser, CancellationToken pCancellationToken, IProgress<CProgressoElaborazione> pProgress)
        {
            CodiceLicenza = pCodiceLicenza ?? "";
            PasswordLicenza = pPasswordLicenza ?? "";
            AttivaVerificaLicenza = pAttivaVerificaLicenza;
            MostraBrowser = pMostraBrowser;
            cancellationToken = pCancellationToken;
            progress = pProgress;
        }

        /// <summary>
        /// Every field is normalized to empty, and the object is replaced rather than updated.
        /// </summary>
        protected void InizializzaDatiLogin(string pUserName, string pPassword, string pCodicePin, string pCodiceSegreto = "")
        {
            loginData = new CDatiLogin
            {
                UserName = pUserName ?? "",
                Password = pPassword ?? "",
                CodicePin = pCodicePin ?? "",
                CodiceSegreto = pCodiceSegreto ?? "",
            };
        }

        protected virtual CEsitoOperazione Validazione()
        {
            return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
        }

        /// <summary>
        /// Runs the operation unless it is cancelled. With licence checking on, the licence must be
        /// confirmed by the licence service first; none answers here, so such a run is refused.
        /// </summary>
        protected async Task<CEsitoOperazione> StartOperazioneAnnullabile(Func<Task<CEsitoOperazione>> pOperazione)
        {
            if (AttivaVerificaLicenza)
                return AssegnaEsitoErrore(TipoErroreEnum.licenzaCondominioNonPresente, "Licenza non verificata: il servizio licenze non ha confermato il codice " + CodiceLicenza);
            // A token that is already cancelled is refused before the operation starts, so no page
            // is opened.
            if (cancellationToken.IsCancellationRequested)
                return AssegnaEsitoErrore(TipoErroreEnum.operazioneAnnullata, "Operazione annullata");
            try
            {
                // Only OperationCanceledException, as thrown by ThrowIfCancellationRequested in
                // the loops, is turned into a result here; other exceptions go to the caller's
                // catch.
                return await pOperazione();
            }
            catch (OperationCanceledException)
            {
                return AssegnaEsitoErrore(TipoErroreEnum.operazioneAnnullata, "Operazione annullata");
            }
        }

        protected async Task InizializzaWebBrowser(string pUrl)
        {
            await formRef.NavigaEAttendiPagina(pUrl, 30);
        }

        protected CEsitoOperazione AssegnaEsitoErrore(TipoErroreEnum pCodiceErrore, string pDescrizione, string pDettaglio = "")
        {
            // Marks the shared result as failed and logs it. Returning the same instance lets
            // callers write return AssegnaEsitoErrore(...).
            esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, pCodiceErrore, pDescrizione);
            SegnalaAnomalia(string.IsNullOrEmpty(pDettaglio) ? pDescrizione : pDescrizione + " " + pDettaglio);
            return esitoOperazione;
        }

        protected CEsitoOperazione AssegnaEsitoDaEccezione(Exception pEccezione, string pContesto)
        {
            esitoOperazione.AssegnaEsitoDaEccezione(pEccezione, pContesto);
            SegnalaAnomalia(esitoOperazione.descrizione);
            return esitoOperazione;
        }

        /// <summary>
        /// Logs at error level through SegnalaAnomalia and adds a subject-level error; pPropaga is
        /// passed on to AggiungiEsitoSoggetto.
        /// </summary>
        protected CEsitoSoggetto AggiungiSottoEsitoErrore(string pSoggetto, TipoErroreEnum pCodiceErrore, string pDescrizione, bool pPropaga = false)
        {
            SegnalaAnomalia(pSoggetto + " " + pDescrizione);
            return esitoOperazione.AggiungiEsitoSoggetto(pSoggetto, EsitoOperazioneEnum.errore, pCodiceErrore, pDescrizione, pPropaga);
        }

        protected CEsitoSoggetto AggiungiSottoEsitoWarning(string pSoggetto, TipoErroreEnum pCodiceErrore, string pDescrizione, bool pPropaga = false)
        {
            Logga(pSoggetto + " " + pDescrizione, LogGravitaEnum.warning);
            return esitoOperazione.AggiungiEsitoSoggetto(pSoggetto, EsitoOperazioneEnum.avviso, pCodiceErrore, pDescrizione, pPropaga);
        }

        protected void SegnalaAnomalia(string pTesto)
        {
            Logga(pTesto, LogGravitaEnum.errore);
        }

        protected void Logga(string pTesto, LogGravitaEnum pGravita)
        {
            // Each line is prefixed with the runtime type name, e.g. "CGestoreBancoPosta: ...";
            // with no form, nothing is logged.
            formRef?.Logga(GetType().Name + ": " + pTesto, pGravita);
        }
    }
}
