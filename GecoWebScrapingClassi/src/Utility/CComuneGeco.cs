/*
 * Reads the municipalities file into a static list on the first lookup and answers every later
 * cadastral-code lookup from that list. Setting the path drops the list, so the next lookup reads
 * the file again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// A municipality from the municipalities file: one line each,
    /// "cadastral code;name;province code" (lines starting with # are comments).
    /// </summary>
    public class CComuneGeco
    {
        private static string _percorsoFileComuni = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", "770_codici_comuni.txt");
        private static List<CComuneGeco> _comuni;

        public static string PercorsoFileComuni
        {
            get => _percorsoFileComuni;
            set { _percorsoFileComuni = value; _comuni = null; }
        }

        public string CodiceCatastale { get; set; } = "";
        public string Descrizione { get; set; } = "";
        public string CodiceProvincia { get; set; } = "";

        private static List<CComuneGeco> Comuni()
        {
            if (_comuni != null) return _comuni;
            var lista = new List<CComuneGeco>();
            // A missing file gives an empty list, and that list is cached too, so every lookup
            // returns null until the path is set again.
            if (File.Exists(_percorsoFileComuni))
            {
                foreach (string riga in File.ReadAllLines(_percorsoFileComuni, Encoding.UTF8))
                {
                    // Only lines with # in the very first column are skipped. Lines with fewer
                    // than three fields are dropped, and fields after the third are ignored.
                    if (riga.Trim().Length == 0 || riga.StartsWith("#")) continue;
                    string[] campi = riga.Split(';');
                    if (campi.Length < 3) continue;
                    lista.Add(new CComuneGeco { CodiceCatastale = campi[0].Trim(), Descrizione = campi[1].Trim(), CodiceProvincia = campi[2].Trim() });
                }
            }
            return _comuni = lista;
        }

        /// <summary>The municipality with this cadastral code, or null.</summary>
        public static CComuneGeco GetComuneDaCatastale(string pCodiceCatastale)
        {
            if (string.IsNullOrEmpty(pCodiceCatastale)) return null;
            // Only the argument is trimmed and case is ignored, so " a001 " matches a stored
            // "A001". When a code appears on more than one line, the first line in the file wins.
            return Comuni().FirstOrDefault(c => string.Equals(c.CodiceCatastale, pCodiceCatastale.Trim(), StringComparison.OrdinalIgnoreCase));
        }
    }
}
