// Stand-in for the privacy site service of TalleRio's services server: receives the legend file of the privacy
// notices ("01" notice rows, "02" further-officer rows), checks it and publishes it per condominium.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace ServiziServer
{
    public static class Privacy
    {
        public static Risposta Parser(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "privacy");
            if (cartella == null) return Servizi.SenzaLogin(true);
            if (r.File == null) return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Nessun file ricevuto")), true);

            var righe = Encoding.UTF8.GetString(r.File).Replace("\r", "").Split('\n').Where(x => x.Trim() != "").ToList();
            var errori = new List<string>();
            var perCondominio = new Dictionary<string, List<string>>();
            int informative = 0, responsabili = 0;
            for (int i = 0; i < righe.Count; i++)
            {
                var c = righe[i].Split('|');
                string tipo = c[0].Trim();
                if (tipo == "01")
                {
                    if (c.Length < 7 || c[2].Trim() == "" || c[3].Trim() == "") { errori.Add("02|" + (i + 1) + "|Informativa incompleta"); continue; }
                    if (c[1].Trim() != r.CodiceCliente) { errori.Add("02|" + (i + 1) + "|Codice cliente diverso da quello di accesso"); continue; }
                    informative++;
                }
                else if (tipo == "02")
                {
                    if (c.Length < 4 || c[2].Trim() == "") { errori.Add("02|" + (i + 1) + "|Responsabile incompleto"); continue; }
                    responsabili++;
                }
                else { errori.Add("02|" + (i + 1) + "|Tipo di riga sconosciuto"); continue; }
                string id = Servizi.NomeSicuro(c[2].Trim());
                if (!perCondominio.TryGetValue(id, out var lista)) perCondominio[id] = lista = new List<string>();
                lista.Add(righe[i]);
            }
            if (errori.Count > 0)
            {
                errori.Insert(0, Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Dati privacy non validi"));
                return Risposta.Testo(Servizi.Righe(errori.ToArray()), true);
            }
            foreach (var kv in perCondominio)
                File.WriteAllLines(Path.Combine(cartella, "condominio_" + kv.Key + ".txt"), kv.Value, new UTF8Encoding(false));
            return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.OK, "OK"), "01|" + informative + "|" + responsabili), true);
        }
    }
}
