// Part of the stand-in for the tax agency's portal: a browser session (cookie "sid", shared by the portal's hosts).
namespace PortaleAdE
{
    public class CSessionePortale
    {
        public string Id { get; set; } = "";
        public CUtentePortale Utente { get; set; }
        /// <summary>Tax code of the subject the user is working for.</summary>
        public string Utenza { get; set; } = "";
        /// <summary>Token the invoices application gives the page (localStorage "x-appl") for its API calls.</summary>
        public string XAppl { get; set; } = "";
        public string UltimoElenco { get; set; } = "";
        /// <summary>Token of the invoices consultation (header "x-token" of its API calls).</summary>
        public string XToken { get; set; } = "";
    }
}
