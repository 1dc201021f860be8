// Part of the stand-in for BancoPosta Impresa Online: a movement of an account.
using System;

namespace PortaleBancoPosta
{
    public class CMovimentoBancoPosta
    {
        public string Iban { get; set; } = "";
        public DateTime Data { get; set; }
        public DateTime DataValuta { get; set; }
        public string Descrizione { get; set; } = "";
        public decimal Importo { get; set; }
        /// <summary>Payment slip number when the movement is a credited postal slip (896 list).</summary>
        public string Bollettino { get; set; } = "";
    }
}
