// Part of the stand-in for BancoPosta Impresa Online: a user and the companies it operates on.
using System.Collections.Generic;

namespace PortaleBancoPosta
{
    public class CUtenteBancoPosta
    {
        public string UserName { get; set; } = "";
        public string Password { get; set; } = "";
        public List<CAziendaBancoPosta> Aziende { get; } = new List<CAziendaBancoPosta>();
    }
}
