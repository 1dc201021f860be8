/*
 * Logs in to the portal and out of it through the shared FrmEdge browser, and keeps
 * FrmEdge.LastLoggedUserName in step with the session. EseguiLoginSeNecessario can first move to
 * the home page. It returns at once when the user-info block is shown for the same user, and logs
 * out a different user first. It then fills the login fields, submits the form and waits up to 30
 * seconds for either the user-info block or an error alert. EseguiLogout clicks the first button
 * whose text contains "esci" and then clears the stored name.
 */
using System.Threading.Tasks;

namespace GecoWebScraping.Classi
{
    /// <summary>Login to and logout from the portal with the Entratel/Fisconline credentials.</summary>
    public class CGestoreLogin : CGestoreBase
    {
        private const string _urlHome = "https://portale.agenziaentrate.gov.it/PortaleWeb/home";

        public CGestoreLogin(FrmEdge pFormRef) : base(pFormRef)
        {
        }

        /// <summary>
        /// Logs in unless the same user is already logged in on the portal. pDaHome: start from the
        /// portal home page (otherwise the login form must be on the current page).
        /// </summary>
        public async Task<CEsitoOperazione> EseguiLoginSeNecessario(CDatiLogin pLoginData, bool pDaHome)
        {
            // Navigation is skipped when the current address already begins with the home address,
            // so a page already under home is reused as it is.
            if (pDaHome && !formRef.getCurrentUrl().StartsWith(_urlHome))
                await formRef.NavigaEAttendiPagina(_urlHome, 30);

            bool giaCollegato = await formRef.querySelectorAll("#user-info-data-container");
            // A session that was not opened through this class has no matching stored name, so it
            // is logged out before the new login.
            if (giaCollegato && formRef.LastLoggedUserName == pLoginData.UserName)
                return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Utente già collegato");
            if (giaCollegato)
                await EseguiLogout();

            if (!await formRef.WaitForVisibility("#username", 30))
                return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, "Pagina di accesso del sito dell'Agenzia delle Entrate non raggiungibile");

            await formRef.ImpostaTestoCampoForm("username", pLoginData.UserName);
            await formRef.ImpostaTestoCampoForm("password", pLoginData.Password);
            await formRef.ImpostaTestoCampoForm("pin", pLoginData.CodicePin);
            await formRef.querySelectorAllClick("form#login button[type='submit']");

            bool esito = await formRef.WaitForVisibilityAlternativeValues("#user-info-data-container", ".alert.alert-error", 30);
            // The wait also ends when the error alert appears, so the presence check is what tells
            // success from a rejected login.
            if (esito && await formRef.querySelectorAll("#user-info-data-container"))
            {
                formRef.LastLoggedUserName = pLoginData.UserName;
                Logga("Login effettuato per " + pLoginData.UserName, LogGravitaEnum.dettagliato);
                return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Login effettuato");
            }
            string messaggio = esito ? await formRef.getTextContent(".alert.alert-error") : "Nessuna risposta dal sito";
            return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreparametriLogin, "Login non riuscito: " + (messaggio ?? "").Trim());
        }

        public async Task<bool> VerificaSePaginaCaricata()
        {
            return await formRef.WaitForCondition("document.readyState", s => s == "complete", 30);
        }

        public async Task EseguiLogout()
        {
            // confirm is replaced by a function that returns true, so a confirmation prompt raised
            // by the exit button cannot stop the script.
            await formRef.getBrowser().ExecuteScriptAsync(@"
                window.confirm = function(){ return true; };
                var elems = document.querySelectorAll('.btn');
                for (var i = 0; i < elems.length; i++) {
                    if (elems[i].textContent.toLowerCase().indexOf('esci') >= 0) { elems[i].click(); break; }
                }");
            await formRef.WaitForVisibility("#username", 30);
            // The stored name is cleared even when the login form never appeared within the 30
            // seconds.
            formRef.LastLoggedUserName = "";
        }
    }
}
