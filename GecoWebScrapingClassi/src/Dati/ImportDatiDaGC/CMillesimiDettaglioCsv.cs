/*
 * Mirrors CMillesimiDettaglio field for field as the row shape read from the CSV; values stay
 * unparsed strings defaulting to empty, with no conversion between the two types here.
 */
namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A unit's row of tabelle_millesimali.csv.</summary>
    public class CMillesimiDettaglioCsv
    {
        public string id_ui { get; set; } = "";
        public string CodScala { get; set; } = "";
        public string Interno { get; set; } = "";
        public string PercentPR { get; set; } = "";
        public string PercentIN { get; set; } = "";
        public string PercentUSU { get; set; } = "";
        public string PercentNP { get; set; } = "";
        public string Mill { get; set; } = "";
    }
}
