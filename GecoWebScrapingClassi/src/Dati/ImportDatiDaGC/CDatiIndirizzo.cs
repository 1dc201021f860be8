/*
 * Address parts of a unit (municipality, province, street, number, floor) kept as strings, each
 * defaulting to empty.
 */
namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>An address as the cadastre gives it.</summary>
    public class CDatiIndirizzo
    {
        public string comune { get; set; } = "";
        public string sigla_provincia { get; set; } = "";
        public string indirizzo { get; set; } = "";
        public string civico { get; set; } = "";
        public string piano { get; set; } = "";
    }
}
