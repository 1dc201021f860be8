/*
 * Carries one unit's cadastral coordinates, municipality and province codes, owner tax code and
 * ownership share; text fields default to empty strings, and percentuale_proprieta is 0 until set.
 */
namespace GecoWebScraping.Classi
{
    /// <summary>A unit to be checked at the cadastre.</summary>
    public class CDatiCatastaliUI_Richiesta
    {
        public string id_richiesta { get; set; } = "";
        public string cf_proprietario { get; set; } = "";
        public string tipoUnita { get; set; } = "";
        public string sezione { get; set; } = "";
        public string foglio { get; set; } = "";
        public string particella { get; set; } = "";
        public string sub { get; set; } = "";
        public string codice_catastale_comune { get; set; } = "";
        public string sigla_provincia { get; set; } = "";
        public decimal percentuale_proprieta { get; set; }
    }
}
