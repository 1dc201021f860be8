// Part of the stand-in for the tax agency's portal: an F24 payment line in a subject's tax drawer.
using System;

namespace PortaleAdE
{
    public class CVersamentoF24
    {
        public string CodiceFiscale { get; set; } = "";
        public DateTime Data { get; set; }
        public string CodiceTributo { get; set; } = "";
        public string AnnoRiferimento { get; set; } = "";
        /// <summary>"Rateazione / mese di riferimento" of the line, e.g. "0001" for January's withholding.</summary>
        public string MeseRiferimento { get; set; } = "";
        public decimal ImportoDebito { get; set; }
        public decimal ImportoCredito { get; set; }
    }
}
