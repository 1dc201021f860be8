// Stand-in for the web notices service of TalleRio's services server (avvisi.php): publishes the notices listed in
// dati/avvisi.txt, one a line "id|yyyy-MM-dd|title|text|link|highlighted 0/1", from the date asked.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace ServiziServer
{
    public static class Avvisi
    {
        public static Risposta Elenco(Richiesta r)
        {
            if (r.CodiceCliente == "") return Servizi.SenzaLogin(false);
            DateTime.TryParseExact(r.P("data_inizio"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var dal);
            var righe = new List<string> { Servizi.Intestazione(Servizi.OK, "OK") };
            string file = Path.Combine(Program.CartellaDati, "avvisi.txt");
            if (File.Exists(file))
                foreach (var riga in File.ReadAllLines(file).Where(x => x.Trim() != "" && !x.StartsWith("#")))
                {
                    var c = riga.Split('|');
                    if (c.Length < 4 || !DateTime.TryParseExact(c[1], "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var data)) continue;
                    if (data < dal) continue;
                    righe.Add("02|" + riga.Trim());
                }
            return Risposta.Testo(Servizi.Righe(righe.ToArray()), false);
        }
    }
}
