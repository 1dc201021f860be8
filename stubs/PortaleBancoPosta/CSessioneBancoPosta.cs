// Part of the stand-in for BancoPosta Impresa Online: a browser session (cookie "bpsid").
namespace PortaleBancoPosta
{
    public class CSessioneBancoPosta
    {
        public string Id { get; set; } = "";
        public CUtenteBancoPosta Utente { get; set; }
        public CAziendaBancoPosta Azienda { get; set; }
    }
}
