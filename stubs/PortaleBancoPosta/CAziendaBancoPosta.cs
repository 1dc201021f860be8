// Part of the stand-in for BancoPosta Impresa Online: a company (condominium) and its accounts.
using System.Collections.Generic;

namespace PortaleBancoPosta
{
    public class CAziendaBancoPosta
    {
        public string CodiceAzienda { get; set; } = "";
        public string Denominazione { get; set; } = "";
        public List<string> Iban { get; } = new List<string>();
    }
}
