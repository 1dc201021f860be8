/*
 * Builds a fixed-width CLPC text file for tests. Condominio adds a 300-character B line and Unita
 * a 130-character C line, and each returns the builder so that calls chain. Scrivi writes all
 * lines, each followed by a newline, to clpc.txt in the given folder and returns its path.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace GecoWebScrapingClassi.Tests
{
    /// <summary>Writes a fixed-width CLPC file: fields placed at their 1-based positions.</summary>
    public class CFileClpcProva
    {
        private readonly List<string> _righe = new List<string>();

        private static string Riga(char pTipo, int pLunghezza, params (int pos, string valore)[] pCampi)
        {
            var sb = new StringBuilder(new string(' ', pLunghezza));
            sb[0] = pTipo;
            foreach (var (pos, valore) in pCampi)
                for (int i = 0; i < valore.Length; i++) sb[pos - 1 + i] = valore[i];
            return sb.ToString();
        }

        public CFileClpcProva Condominio(string pAnno, string pCognome, string pNome, string pCodiceFiscale, string pComune)
        {
            _righe.Add(Riga('B', 300, (26, pAnno), (47, pCognome), (71, pNome), (245, pCodiceFiscale), (259, pComune)));
            return this;
        }

        public CFileClpcProva Unita(string pFoglio, string pParticella, string pSub, string pCodiceFiscale, string pNci, string pImporto)
        {
            var campi = new List<(int, string)> { (31, "1"), (71, "F"), (76, pFoglio), (81, pParticella), (90, pSub), (120, pNci) };
            // With a fiscal code, the amount goes at column 121, after the code at 104; without
            // one, it goes at column 95.
            if (pCodiceFiscale.Length > 0) { campi.Add((104, pCodiceFiscale)); campi.Add((121, pImporto)); }
            else campi.Add((95, pImporto));
            _righe.Add(Riga('C', 130, campi.ToArray()));
            return this;
        }

        public string Scrivi(string pCartella)
        {
            string percorso = Path.Combine(pCartella, "clpc.txt");
            File.WriteAllText(percorso, string.Join(System.Environment.NewLine, _righe) + System.Environment.NewLine);
            return percorso;
        }
    }
}
