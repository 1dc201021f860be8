// Stand-in for the MisterDoc document request site (TalleRio's CGestoreMisterDoc.GetURL_Base = services address +
// /servizi/misterdoc): richiesta.php takes a request of a service for a subject, scaricadati.php gives the requests
// back as the program's CMisterDoc_RichiesteSuSito reads them (header "00", then per request a group line "01", the
// request line "02" and a line "03" per document), scaricadocumento.php gives a document. Requests are kept in
// dati/misterdoc/<customer code>/richieste.txt ("id|service|dd/MM/yyyy|reference|description"); the documents of a
// request are the files an operator puts in dati/misterdoc/<customer code>/<request id>/.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace ServiziServer
{
    public static class MisterDoc
    {
        static readonly object Blocco = new object();
        static readonly CultureInfo It = CultureInfo.GetCultureInfo("it-IT");

        static string Cartella(Richiesta r) => Path.Combine(Program.CartellaDati, "misterdoc", Pulisci(r.CodiceCliente));

        static string Pulisci(string testo) => new string(testo.Where(c => char.IsLetterOrDigit(c) || c == '-' || c == '_').ToArray());

        // Fields travel on one line: "|" cannot be in a field, line breaks travel as "#*#".
        static string Campo(string testo) => (testo ?? "").Replace("|", "/").Replace("\r\n", "#*#").Replace("\n", "#*#");

        public static Risposta Gestisci(Richiesta r, string nome)
        {
            if (r.CodiceCliente == "") return Servizi.SenzaLogin(false);
            switch (nome)
            {
                case "richiesta.php": return NuovaRichiesta(r);
                case "scaricadati.php": return Dati(r);
                case "scaricadocumento.php": return Documento(r);
            }
            return new Risposta { Stato = 404, Corpo = Encoding.UTF8.GetBytes("not found"), Descrizione = "sconosciuto" };
        }

        static Risposta NuovaRichiesta(Richiesta r)
        {
            string servizio = r.P("servizio").Trim().ToUpperInvariant();
            string riferimento = r.P("riferimento").Trim();
            if (servizio == "" || riferimento == "")
                return Risposta.Testo(Servizi.Righe("00|Servizio o riferimento della richiesta mancante"), false);
            lock (Blocco)
            {
                string cartella = Cartella(r);
                Directory.CreateDirectory(cartella);
                string file = Path.Combine(cartella, "richieste.txt");
                int id = File.Exists(file) ? File.ReadAllLines(file).Count(x => x.Trim() != "") + 1 : 1;
                File.AppendAllText(file, string.Join("|", id.ToString(), servizio, DateTime.Today.ToString("dd/MM/yyyy", It), Campo(riferimento), Campo(r.P("descrizione"))) + "\r\n", new UTF8Encoding(false));
                return Risposta.Testo(Servizi.Righe("00|OK|" + id), false);
            }
        }

        static Risposta Dati(Richiesta r)
        {
            DateTime dal = DateTime.MinValue, al = DateTime.MaxValue;
            if (r.P("datainsinizio") != "") DateTime.TryParseExact(r.P("datainsinizio"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out dal);
            if (r.P("datainsfine") != "" && !DateTime.TryParseExact(r.P("datainsfine"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out al)) al = DateTime.MaxValue;
            var righe = new List<string> { Servizi.Intestazione(Servizi.OK, "OK") };
            string cartella = Cartella(r);
            string file = Path.Combine(cartella, "richieste.txt");
            string[] richieste;
            lock (Blocco) richieste = File.Exists(file) ? File.ReadAllLines(file) : new string[0];
            foreach (var riga in richieste.Where(x => x.Trim() != ""))
            {
                var c = riga.Split('|');
                if (c.Length < 5 || !DateTime.TryParseExact(c[2], "dd/MM/yyyy", It, DateTimeStyles.None, out var data)) continue;
                if (data < dal || data > al) continue;
                string cartellaDoc = Path.Combine(cartella, Pulisci(c[0]));
                var documenti = Directory.Exists(cartellaDoc) ? Directory.GetFiles(cartellaDoc).OrderBy(x => x, StringComparer.Ordinal).ToList() : new List<string>();
                // A condominium's tax code (11 digits) is the group's; any other reference has no condominium (-1).
                string cf = c[3].Length == 11 && c[3].All(char.IsDigit) ? c[3] : "-1";
                // Group: date|-|download|tax code|invoice number|year|date|total|VAT|VAT %|withholding|withholding %|paid|group id
                righe.Add(string.Join("|", "01", c[2], "", "1", cf, c[0], data.Year.ToString(), c[2], "0", "0", "0", "0", "0", "0", c[0]));
                // Request: service|id|date|state (1 in progress, 3 documents ready)|synchronized|reference|description
                righe.Add(string.Join("|", "02", c[1], c[0], c[2], documenti.Count > 0 ? "3" : "1", "0", c[3], c[4]));
                foreach (var doc in documenti)
                    righe.Add(string.Join("|", "03", c[0] + "-" + Path.GetFileName(doc), Campo(Path.GetFileName(doc)), File.GetLastWriteTime(doc).ToString("dd/MM/yyyy", It), Campo(c[4])));
            }
            return Risposta.Testo(Servizi.Righe(righe.ToArray()), false);
        }

        static Risposta Documento(Richiesta r)
        {
            string id = r.P("id");
            int i = id.IndexOf('-');
            string percorso = i > 0 ? Path.Combine(Cartella(r), Pulisci(id.Substring(0, i)), Path.GetFileName(id.Substring(i + 1))) : "";
            if (percorso == "" || !File.Exists(percorso))
                return new Risposta { Stato = 404, Corpo = Encoding.UTF8.GetBytes("documento non trovato"), Descrizione = "documento non trovato" };
            return new Risposta { Corpo = File.ReadAllBytes(percorso), TipoContenuto = "application/octet-stream", Descrizione = id };
        }
    }
}
