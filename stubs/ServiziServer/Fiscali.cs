// Stand-in for the fiscal data services of TalleRio's services server: upload of telematic fiscal files, state of
// the previous sendings and the list of wrong fiscal codes, all computed from the files posted by the customer.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace ServiziServer
{
    public static class Fiscali
    {
        const string INDICE = "invii.txt";

        /// <summary>The service is the folder before "/script/" in the path (e.g. "fiscali_cu").</summary>
        static string Servizio(Richiesta r)
        {
            var parti = r.Percorso.Trim('/').Split('/');
            int i = Array.FindIndex(parti, p => p.Equals("script", StringComparison.OrdinalIgnoreCase));
            return i > 0 ? parti[i - 1] : "fiscali";
        }

        /// <summary>
        /// Stores the posted file. Files with wrong fiscal codes are refused (one "02|condominium|subject|1|text" row a
        /// code) unless force=1; accepted files are recorded with the date of sending.
        /// </summary>
        public static Risposta Upload(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fiscali");
            if (cartella == null) return Servizi.SenzaLogin(true);
            if (r.File == null || r.File.Length == 0)
                return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Nessun file ricevuto")), true);

            string testo = Encoding.GetEncoding("ISO-8859-1").GetString(r.File);
            var errati = CodiceFiscale.Trova(testo).Where(cf => !CodiceFiscale.IsValido(cf)).ToList();
            bool forza = r.P("force") == "1";
            string nome = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") + "_" + Servizio(r) + ".txt";
            if (errati.Count > 0 && !forza)
            {
                File.WriteAllBytes(Path.Combine(cartella, "scartato_" + nome), r.File);
                var righe = new List<string> { Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "File scartato: codici fiscali errati") };
                foreach (var cf in errati)
                    righe.Add("02|" + CondominioDi(testo, cf) + "|" + cf + "|1|Codice fiscale " + cf + " errato (carattere di controllo atteso " + CodiceFiscale.Corretto(cf)[15] + ")");
                return Risposta.Testo(Servizi.Righe(righe.ToArray()), true);
            }
            File.WriteAllBytes(Path.Combine(cartella, nome), r.File);
            File.AppendAllText(Path.Combine(cartella, INDICE), string.Join("|", DateTime.Now.ToString("yyyy-MM-dd"), Servizio(r), nome) + "\n");
            return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.OK, "OK"), "01|" + nome + "|" + r.File.Length), true);
        }

        /// <summary>The 11-digit code (condominium) nearest before cf in the file, or "".</summary>
        static string CondominioDi(string testo, string cf)
        {
            int pos = testo.ToUpperInvariant().IndexOf(cf, StringComparison.Ordinal);
            var numeri = System.Text.RegularExpressions.Regex.Matches(testo.Substring(0, Math.Max(pos, 0)), @"\b\d{11}\b");
            return numeri.Count > 0 ? numeri[numeri.Count - 1].Value : "";
        }

        /// <summary>
        /// Reads the posted request ("01|service" then one row a subject, whose 2nd field is the code looked for) and
        /// answers, for each row, "02|row fields|protocol|outcome|type" when a file already sent holds that code (the
        /// protocol is the name the latest one is kept under, the outcome 1 = accepted, the type 0 = first sending or
        /// 1 = a sending that replaced an earlier one), or "03|row fields" when none does.
        /// </summary>
        public static Risposta StatoInviiPrecedenti(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fiscali");
            if (cartella == null) return Servizi.SenzaLogin(true);
            if (r.File == null) return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Richiesta vuota")), true);
            var richiesta = Encoding.UTF8.GetString(r.File).Replace("\r", "").Split('\n').Where(x => x.Trim() != "").ToList();
            if (richiesta.Count == 0 || !richiesta[0].StartsWith("01|"))
                return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Richiesta non conforme: manca la riga 01")), true);

            var invii = LeggiInvii(cartella);
            var righe = new List<string> { Servizi.Intestazione(Servizi.OK, "OK") };
            foreach (var riga in richiesta.Skip(1))
            {
                var campi = riga.Split('|');
                string chiave = campi.Length > 1 ? campi[1].Trim().ToUpperInvariant() : "";
                string resto = string.Join("|", campi.Skip(1));
                var trovati = chiave == "" ? new List<Invio>() : invii.Where(i => i.Contenuto.Contains(chiave)).ToList();
                righe.Add(trovati.Count > 0 ? "02|" + resto + "|" + Path.GetFileNameWithoutExtension(trovati.Last().Nome) + "|1|" + (trovati.Count > 1 ? "1" : "0") : "03|" + resto);
            }
            return Risposta.Testo(Servizi.Righe(righe.ToArray()), true);
        }

        class Invio { public string Data, Servizio, Nome, Contenuto; }

        static List<Invio> LeggiInvii(string cartella)
        {
            var res = new List<Invio>();
            string indice = Path.Combine(cartella, INDICE);
            if (!File.Exists(indice)) return res;
            foreach (var riga in File.ReadAllLines(indice))
            {
                var c = riga.Split('|');
                if (c.Length < 3 || !File.Exists(Path.Combine(cartella, c[2]))) continue;
                res.Add(new Invio { Data = c[0], Servizio = c[1], Nome = c[2],
                    Contenuto = Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes(Path.Combine(cartella, c[2]))).ToUpperInvariant() });
            }
            return res;
        }

        /// <summary>
        /// The wrong fiscal codes found in every file the customer posted (sent or refused), as the CSV
        /// "CF Corretto;CF Errato;Errore" the program imports; error 1 = wrong control character.
        /// </summary>
        public static Risposta CFErrati(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fiscali");
            if (cartella == null) return Servizi.SenzaLogin(false);
            var righe = new List<string> { "CF Corretto;CF Errato;Errore" };
            var visti = new HashSet<string>();
            foreach (var f in Directory.GetFiles(cartella, "*.txt").Where(x => Path.GetFileName(x) != INDICE).OrderBy(x => x))
                foreach (var cf in CodiceFiscale.Trova(Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes(f))))
                    if (!CodiceFiscale.IsValido(cf) && visti.Add(cf))
                        righe.Add(CodiceFiscale.Corretto(cf) + ";" + cf + ";1");
            return new Risposta { Corpo = Encoding.UTF8.GetBytes(string.Join("\r\n", righe) + "\r\n"), TipoContenuto = "text/csv", Descrizione = (righe.Count - 1) + " CF errati" };
        }
    }
}
