// Part of the stand-in for the tax agency's portal: a subject (condominium, company) a user works for.
namespace PortaleAdE
{
    public class CSoggettoPortale
    {
        public string CodiceFiscale { get; set; } = "";
        public string Denominazione { get; set; } = "";
        /// <summary>Enrolment in the invoices consultation service, as the portal's home shows it ("" = none).</summary>
        public string Adesione { get; set; } = "";
    }
}
