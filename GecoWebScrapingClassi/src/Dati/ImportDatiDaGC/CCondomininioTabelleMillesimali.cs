/*
 * Groups a building's thousandth tables under the condominium code, financial-year name and
 * id_bilancio they belong to; all values stay text and the list starts empty.
 */
using System.Collections.Generic;

namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>The thousandth tables of a condominium's building.</summary>
    public class CCondomininioTabelleMillesimali
    {
        public string CodCond { get; set; } = "";
        public string CodEdificio { get; set; } = "";
        public string NomeEsercizio { get; set; } = "";
        public string id_bilancio { get; set; } = "";
        public List<CTabellaMillesimale> TabelleMillesimali { get; set; } = new List<CTabellaMillesimale>();
    }
}
