/*
 * One table's id, code and name with its unit rows; the Dettagli list starts empty and can be
 * replaced.
 */
using System.Collections.Generic;

namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A thousandth table.</summary>
    public class CTabellaMillesimale
    {
        public string id { get; set; } = "";
        public string CodTab { get; set; } = "";
        public string NomeTab { get; set; } = "";
        public List<CMillesimiDettaglio> Dettagli { get; set; } = new List<CMillesimiDettaglio>();
    }
}
