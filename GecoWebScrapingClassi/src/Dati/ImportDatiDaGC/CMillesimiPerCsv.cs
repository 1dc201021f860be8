/*
 * Flat record of one table as read from the CSV: the grouping values of
 * CCondomininioTabelleMillesimali (CodCond, NomeEsercizio, CodEdificio, id_bilancio) sit beside
 * the table's own id, CodTab and NomeTab, with its unit rows in Dettagli.
 */
using System.Collections.Generic;

namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A group of rows of tabelle_millesimali.csv (one table of one building).</summary>
    public class CMillesimiPerCsv
    {
        public string id { get; set; } = "";
        public string id_bilancio { get; set; } = "";
        public string CodCond { get; set; } = "";
        public string NomeEsercizio { get; set; } = "";
        public string CodEdificio { get; set; } = "";
        public string CodTab { get; set; } = "";
        public string NomeTab { get; set; } = "";
        public List<CMillesimiDettaglioCsv> Dettagli { get; set; } = new List<CMillesimiDettaglioCsv>();
    }
}
