// Stand-in for the e-invoicing service of TalleRio's services server (URL_IAF): keeps the customer's e-invoices
// (FatturaPA XML files posted to upload_fattura.php or placed in dati/clienti/<code>/fatture) and answers the
// list, download and state requests by reading those files.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Xml.Linq;

namespace ServiziServer
{
    public class Fattura
    {
        public int IdWeb;
        public string NomeFile, Percorso;
        public string CFPrestatore = "", PIvaPrestatore = "", CFCommittente = "", PIvaCommittente = "";
        public string Tipo = "", Numero = "", Importo = "";
        public DateTime Data, Ricezione;

        static string Primo(XElement radice, params string[] percorso)
        {
            IEnumerable<XElement> el = new[] { radice };
            foreach (var p in percorso) el = el.SelectMany(e => e.Descendants().Where(d => d.Name.LocalName == p));
            return el.Select(e => e.Value.Trim()).FirstOrDefault() ?? "";
        }

        public static Fattura Leggi(string percorso, int id)
        {
            var x = XDocument.Load(percorso).Root;
            var f = new Fattura { IdWeb = id, NomeFile = Path.GetFileName(percorso), Percorso = percorso, Ricezione = File.GetLastWriteTime(percorso) };
            f.CFPrestatore = Primo(x, "CedentePrestatore", "DatiAnagrafici", "CodiceFiscale");
            f.PIvaPrestatore = Primo(x, "CedentePrestatore", "DatiAnagrafici", "IdFiscaleIVA", "IdCodice");
            f.CFCommittente = Primo(x, "CessionarioCommittente", "DatiAnagrafici", "CodiceFiscale");
            f.PIvaCommittente = Primo(x, "CessionarioCommittente", "DatiAnagrafici", "IdFiscaleIVA", "IdCodice");
            f.Tipo = Primo(x, "DatiGeneraliDocumento", "TipoDocumento");
            f.Numero = Primo(x, "DatiGeneraliDocumento", "Numero");
            f.Importo = Primo(x, "DatiGeneraliDocumento", "ImportoTotaleDocumento");
            DateTime.TryParseExact(Primo(x, "DatiGeneraliDocumento", "Data"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out f.Data);
            return f;
        }

        /// <summary>"02|idweb|cf supplier|VAT supplier|date|number|type|idweb|file|total|received|cf customer|VAT customer".</summary>
        public string RigaDati() => string.Join("|", "02", IdWeb, CFPrestatore, PIvaPrestatore, Data.ToString("yyyy-MM-dd"), Numero.Replace("|", "<!*_>"),
            Tipo, IdWeb, NomeFile, Importo, Ricezione.ToString("yyyy-MM-dd"), CFCommittente, PIvaCommittente);
    }

    public static class Fatture
    {
        /// <summary>The customer's invoices, each with a stable id kept in indice.txt.</summary>
        static List<Fattura> Elenco(string cartella)
        {
            string indice = Path.Combine(cartella, "indice.txt");
            var ids = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            if (File.Exists(indice))
                foreach (var r in File.ReadAllLines(indice)) { var c = r.Split('|'); if (c.Length == 2) ids[c[1]] = int.Parse(c[0]); }
            int prossimo = ids.Count == 0 ? 1 : ids.Values.Max() + 1;
            var res = new List<Fattura>();
            foreach (var f in Directory.GetFiles(cartella, "*.xml").OrderBy(x => File.GetLastWriteTime(x)).ThenBy(x => x))
            {
                string nome = Path.GetFileName(f);
                if (!ids.TryGetValue(nome, out int id)) { id = prossimo++; ids[nome] = id; File.AppendAllText(indice, id + "|" + nome + "\n"); }
                try { res.Add(Fattura.Leggi(f, id)); } catch (Exception ex) { Console.WriteLine("fattura non leggibile " + nome + ": " + ex.Message); }
            }
            return res;
        }

        static DateTime? LeggiData(string s)
        {
            foreach (var fmt in new[] { "yyyy-MM-dd", "dd/MM/yyyy", "yyyyMMdd", "yyyy-MM-dd HH:mm:ss" })
                if (DateTime.TryParseExact(s, fmt, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d)) return d;
            return null;
        }

        /// <summary>"(a,b)" or "a,b" → codes in upper case.</summary>
        static HashSet<string> Lista(string s) =>
            new HashSet<string>(s.Trim('(', ')', ' ').Split(',').Select(x => x.Trim().ToUpperInvariant().Replace("IT", "")).Where(x => x != ""));

        /// <summary>The customer's invoices dated between data_inizio and data_fine, for the given customers/suppliers.</summary>
        public static Risposta DatiFatture(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fatture");
            if (cartella == null) return Servizi.SenzaLogin(false);
            var dal = LeggiData(r.P("data_inizio"));
            var al = LeggiData(r.P("data_fine"));
            var committenti = Lista(r.P("committenti"));
            var prestatori = Lista(r.P("prestatori"));
            var righe = new List<string> { Servizi.Intestazione(Servizi.OK, "OK") };
            foreach (var f in Elenco(cartella))
            {
                if (dal.HasValue && dal.Value != DateTime.MinValue && f.Data < dal.Value.Date) continue;
                if (al.HasValue && al.Value != DateTime.MinValue && f.Data > al.Value.Date) continue;
                if (committenti.Count > 0 && !committenti.Contains(f.CFCommittente.ToUpperInvariant()) && !committenti.Contains(f.PIvaCommittente)) continue;
                if (prestatori.Count > 0 && !prestatori.Contains(f.CFPrestatore.ToUpperInvariant()) && !prestatori.Contains(f.PIvaPrestatore)) continue;
                righe.Add(f.RigaDati());
            }
            return Risposta.Testo(Servizi.Righe(righe.ToArray()), false);
        }

        /// <summary>
        /// A ZIP with result.txt ("00|0|OK" and one "02|idweb|file" row a document) and the requested invoices, named
        /// "idweb_file"; unknown ids make result.txt report them.
        /// </summary>
        public static Risposta ListaFatture(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fatture");
            if (cartella == null) return Servizi.SenzaLogin(false);
            var richieste = r.P("lista_fatture").Split(',').Select(x => x.Trim()).Where(x => x != "").ToList();
            var elenco = Elenco(cartella).ToDictionary(f => f.IdWeb.ToString());
            var mancanti = richieste.Where(id => !elenco.ContainsKey(id)).ToList();
            var risultato = new List<string>();
            risultato.Add(mancanti.Count == 0 ? Servizi.Intestazione(Servizi.OK, "OK")
                                              : Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Documenti non trovati: " + string.Join(",", mancanti)));
            using (var ms = new MemoryStream())
            {
                using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
                {
                    foreach (var id in richieste.Where(elenco.ContainsKey))
                    {
                        var f = elenco[id];
                        zip.CreateEntryFromFile(f.Percorso, f.IdWeb + "_" + f.NomeFile);
                        risultato.Add("02|" + f.IdWeb + "|" + f.NomeFile);
                    }
                    var voce = zip.CreateEntry("result.txt");
                    using (var s = voce.Open()) { var b = new UTF7Encoding(true).GetBytes(Servizi.Righe(risultato.ToArray())); s.Write(b, 0, b.Length); }
                }
                return new Risposta { Corpo = ms.ToArray(), TipoContenuto = "application/zip", Descrizione = "zip di " + (richieste.Count - mancanti.Count) + " documenti" };
            }
        }

        /// <summary>
        /// State of the invoices listed in the posted XML (lista_fatture/fattura: cf_prestatore, data_fattura, numero,
        /// tipo): "02|type|date|number|file|state|state date|state text|idweb|" for each one found among the customer's.
        /// </summary>
        public static Risposta Search(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fatture");
            if (cartella == null) return Servizi.SenzaLogin(true);
            if (r.File == null) return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Nessuna ricerca ricevuta")), true);
            XDocument richiesta;
            using (var ms = new MemoryStream(r.File)) richiesta = XDocument.Load(ms);
            var elenco = Elenco(cartella);
            var righe = new List<string> { Servizi.Intestazione(Servizi.OK, "OK") };
            foreach (var x in richiesta.Descendants("fattura"))
            {
                string cf = ((string)x.Element("cf_prestatore") ?? "").Trim().ToUpperInvariant().Replace("IT", "");
                string numero = ((string)x.Element("numero") ?? "").Trim();
                var data = LeggiData(((string)x.Element("data_fattura") ?? "").Trim());
                var f = elenco.LastOrDefault(e => (e.CFPrestatore.ToUpperInvariant() == cf || e.PIvaPrestatore == cf) && e.Numero == numero && (!data.HasValue || e.Data == data.Value.Date));
                if (f != null)
                    righe.Add(string.Join("|", "02", f.Tipo, f.Data.ToString("yyyy-MM-dd"), f.Numero.Replace("|", "<!*_>"), f.NomeFile, "1",
                                          f.Ricezione.ToString("yyyy-MM-dd"), "Consegnata", f.IdWeb, ""));
            }
            return Risposta.Testo(Servizi.Righe(righe.ToArray()), true);
        }

        /// <summary>Receives an e-invoice (FatturaPA XML) for the customer; answers "00|0|OK" and "02|idweb|file".</summary>
        public static Risposta Upload(Richiesta r)
        {
            string cartella = Servizi.CartellaCliente(r, "fatture");
            if (cartella == null) return Servizi.SenzaLogin(true);
            if (r.File == null) return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Nessun file ricevuto")), true);
            string nome = Servizi.NomeSicuro(r.P("nome_file"));
            if (nome == "" || !nome.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)) nome = "fattura_" + DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") + ".xml";
            string percorso = Path.Combine(cartella, nome);
            File.WriteAllBytes(percorso, r.File);
            try { Fattura.Leggi(percorso, 0); }
            catch (Exception ex)
            {
                File.Delete(percorso);
                return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.DATI_NON_VALIDI, "Fattura non leggibile: " + ex.Message)), true);
            }
            var f = Elenco(cartella).First(x => x.NomeFile == nome);
            return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.OK, "OK"), "02|" + f.IdWeb + "|" + f.NomeFile), true);
        }
    }
}
