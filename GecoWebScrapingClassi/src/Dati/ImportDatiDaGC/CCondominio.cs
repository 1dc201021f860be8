/*
 * Holds one condominium as read from the import pack: code, tax code, name, address with province
 * and municipal cadastral code, administrator and the first cash and fund names. Every field is a
 * string defaulting to empty, with no parsing or checks here.
 */
namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A condominium of the import pack (condomini.csv).</summary>
    public class CCondominio
    {
        public string codice { get; set; } = "";
        public string c_fisc { get; set; } = "";
        public string nome { get; set; } = "";
        public string indirizzo { get; set; } = "";
        public string civico { get; set; } = "";
        public string cap { get; set; } = "";
        public string comune { get; set; } = "";
        public string provincia { get; set; } = "";
        public string sigla_provincia { get; set; } = "";
        public string codice_catastale_comune { get; set; } = "";
        public string amministratore { get; set; } = "";
        public string nome_cassa1 { get; set; } = "";
        public string nome_fondo1 { get; set; } = "";
    }
}
