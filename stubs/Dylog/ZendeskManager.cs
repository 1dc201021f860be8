// Stand-in for Dylog.Zendesk.ZendeskManager (support-portal single-sign-on library, not served by any registry).
// No token is made: the link is the portal's own address, where the user signs in by hand.
using System;

namespace Dylog.Zendesk
{
    public class ZendeskManager
    {
        /// <summary>
        /// The link to open for the support portal: here the portal address itself (no sign-in).
        /// The user data (e-mail, names, organisation) would only go into the sign-in token.
        /// </summary>
        public string GetSSOURL2(string email, string externalId, string telefono, string urlPortale,
                                 string nome, string cognome, string nomeVisualizzato, string organizzazione)
        {
            if (string.IsNullOrEmpty(urlPortale)) throw new ArgumentException("Indirizzo del portale mancante", "urlPortale");
            return urlPortale;
        }
    }
}
