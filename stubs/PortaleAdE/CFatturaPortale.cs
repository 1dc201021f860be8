// Part of the stand-in for the tax agency's portal: an electronic invoice held by the portal.
using System;

namespace PortaleAdE
{
    public class CFatturaPortale
    {
        public string Id { get; set; } = "";
        public string IdSdi { get; set; } = "";
        public string CodiceDestinatario { get; set; } = "0000000";
        public string TipoDocumento { get; set; } = "TD01";
        public string Numero { get; set; } = "";
        public DateTime Data { get; set; }
        public string PartitaIvaCedente { get; set; } = "";
        public string DenominazioneCedente { get; set; } = "";
        public string CodiceFiscaleCessionario { get; set; } = "";
        public string DenominazioneCessionario { get; set; } = "";
        public decimal Imponibile { get; set; }
        public decimal Aliquota { get; set; } = 22m;
        public decimal Imposta => Math.Round(Imponibile * Aliquota / 100m, 2);
        public string NomeFile => "IT" + PartitaIvaCedente + "_" + Id.Substring(Id.Length - 5) + ".xml";
    }
}
