// Stand-in for the DURC service (URL_Durc, reached by the program over https), which can't be had. It answers per
// fiscal code what the program's DownloadTMAX parses: {richiedenti:[{cf, richiesta:{esito, durc:{nome_file,
// data_scadenza, file}}}]}. A fiscal code never asked before is recorded and accepted (esito 1); asked again, the
// certificate is issued: the PDF placed in <dati>/durc/<CF>.pdf (expiry in <CF>.scadenza, yyyy-MM-dd) or else one
// written here, expiring 120 days after the first request (esito 40, 30 once expired). Codes listed in
// <dati>/durc/non_disponibili.txt get esito 20. A request without customer code or password gets 400.
// The https side (--porta-tls N) is a small HTTP/1.1 server on an SslStream with the self-signed certificate
// durc.pfx (CN and IP 127.0.0.1; durc.crt is its public part, for the client to trust).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServiziServer
{
    public static class Durc
    {
        static readonly object Blocco = new object();

        public static Risposta Gestisci(Richiesta r)
        {
            JObject richiesta;
            try { richiesta = JObject.Parse(Encoding.UTF8.GetString(r.Corpo)); }
            catch (JsonException) { return Errore("Richiesta non valida"); }
            if (string.IsNullOrEmpty((string)richiesta["cod_cliente"]) || string.IsNullOrEmpty((string)richiesta["password"]))
                return Errore("Credenziali mancanti");
            var codici = (richiesta["cod_fiscale"] as JArray ?? new JArray()).Select(x => ((string)x ?? "").Trim().ToUpperInvariant()).Where(x => x != "").ToList();
            var richiedenti = new JArray();
            lock (Blocco)
            {
                string cartella = Path.Combine(Program.CartellaDati, "durc");
                Directory.CreateDirectory(cartella);
                string fileRichieste = Path.Combine(cartella, "richieste.json");
                var richieste = File.Exists(fileRichieste) ? JObject.Parse(File.ReadAllText(fileRichieste)) : new JObject();
                string fileNonDisponibili = Path.Combine(cartella, "non_disponibili.txt");
                var nonDisponibili = File.Exists(fileNonDisponibili) ? new HashSet<string>(File.ReadAllLines(fileNonDisponibili).Select(x => x.Trim().ToUpperInvariant())) : new HashSet<string>();
                foreach (string cf in codici)
                    richiedenti.Add(new JObject { ["cf"] = cf, ["richiesta"] = Esito(cartella, richieste, nonDisponibili, cf) });
                File.WriteAllText(fileRichieste, richieste.ToString());
            }
            var corpo = new JObject { ["richiedenti"] = richiedenti };
            return new Risposta { Corpo = new UTF8Encoding(false).GetBytes(corpo.ToString(Formatting.None)), TipoContenuto = "application/json; charset=utf-8", Descrizione = "DURC " + codici.Count + " codici" };
        }

        static Risposta Errore(string testo) =>
            new Risposta { Stato = 400, Corpo = Encoding.UTF8.GetBytes(testo), Descrizione = "DURC rifiutato: " + testo };

        static JObject Esito(string cartella, JObject richieste, HashSet<string> nonDisponibili, string cf)
        {
            if (nonDisponibili.Contains(cf)) return new JObject { ["esito"] = 20 };
            if (richieste[cf] == null)
            {
                richieste[cf] = DateTime.Today.ToString("yyyy-MM-dd");
                return new JObject { ["esito"] = 1 };
            }
            string nome = Servizi.NomeSicuro(cf);
            string pdf = Path.Combine(cartella, nome + ".pdf");
            string fileScadenza = Path.Combine(cartella, nome + ".scadenza");
            DateTime scadenza = File.Exists(fileScadenza)
                ? DateTime.ParseExact(File.ReadAllText(fileScadenza).Trim(), "yyyy-MM-dd", null)
                : DateTime.ParseExact((string)richieste[cf], "yyyy-MM-dd", null).AddDays(120);
            if (!File.Exists(pdf)) File.WriteAllBytes(pdf, Pdf("Documento unico di regolarita' contributiva - C.F. " + cf + " - scadenza " + scadenza.ToString("dd/MM/yyyy")));
            return new JObject
            {
                ["esito"] = scadenza < DateTime.Today ? 30 : 40,
                ["durc"] = new JObject { ["nome_file"] = "DURC_" + nome + ".pdf", ["data_scadenza"] = scadenza.ToString("yyyy-MM-dd"), ["file"] = Convert.ToBase64String(File.ReadAllBytes(pdf)) }
            };
        }

        /// <summary>A one-page PDF with one line of text.</summary>
        public static byte[] Pdf(string testo)
        {
            testo = testo.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)");
            string flusso = "BT /F1 11 Tf 40 780 Td (" + testo + ") Tj ET";
            var oggetti = new[]
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                "<< /Length " + flusso.Length + " >>\nstream\n" + flusso + "\nendstream"
            };
            var sb = new StringBuilder("%PDF-1.4\n");
            var posizioni = new List<int>();
            for (int i = 0; i < oggetti.Length; i++)
            {
                posizioni.Add(sb.Length);
                sb.Append(i + 1).Append(" 0 obj\n").Append(oggetti[i]).Append("\nendobj\n");
            }
            int xref = sb.Length;
            sb.Append("xref\n0 ").Append(oggetti.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int p in posizioni) sb.Append(p.ToString("D10")).Append(" 00000 n \n");
            sb.Append("trailer\n<< /Size ").Append(oggetti.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return Encoding.ASCII.GetBytes(sb.ToString());
        }

        /// <summary>The https listener on 127.0.0.1:porta; every request goes through Program.Instrada.</summary>
        public static void AvviaTls(int porta)
        {
            string filePfx = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "durc.pfx");
            var certificato = new X509Certificate2(filePfx, "servizi", X509KeyStorageFlags.Exportable);
            var ascolto = new TcpListener(IPAddress.Loopback, porta);
            ascolto.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            ascolto.Start();
            Console.WriteLine($"ServiziServer (https) in ascolto su https://127.0.0.1:{porta}/");
            var t = new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = ascolto.AcceptTcpClient(); } catch (SocketException) { break; }
                    ThreadPool.QueueUserWorkItem(_ => Servi(client, certificato));
                }
            }) { IsBackground = true };
            t.Start();
        }

        static void Servi(TcpClient client, X509Certificate2 certificato)
        {
            using (client)
            using (var ssl = new SslStream(client.GetStream(), false))
            {
                try
                {
                    client.ReceiveTimeout = 30000;
                    ssl.AuthenticateAsServer(certificato, false, System.Security.Authentication.SslProtocols.Tls12, false);
                    // Request line and headers up to the blank line, then Content-Length bytes of body.
                    var testa = new MemoryStream();
                    int b, fine = 0;
                    while (fine < 4 && (b = ssl.ReadByte()) >= 0)
                    {
                        testa.WriteByte((byte)b);
                        fine = (b == '\r' || b == '\n') ? fine + 1 : 0;
                    }
                    var righe = Encoding.ASCII.GetString(testa.ToArray()).Split(new[] { "\r\n" }, StringSplitOptions.None);
                    var prima = righe[0].Split(' ');
                    if (prima.Length < 2) return;
                    var intestazioni = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    foreach (var riga in righe.Skip(1).Where(x => x.Contains(':')))
                        intestazioni[riga.Substring(0, riga.IndexOf(':')).Trim()] = riga.Substring(riga.IndexOf(':') + 1).Trim();
                    int lunghezza = intestazioni.TryGetValue("Content-Length", out var l) ? int.Parse(l) : 0;
                    var corpo = new byte[lunghezza];
                    int letti = 0;
                    while (letti < lunghezza) { int n = ssl.Read(corpo, letti, lunghezza - letti); if (n <= 0) break; letti += n; }
                    var uri = new Uri("https://127.0.0.1" + prima[1]);
                    var r = new Richiesta { Metodo = prima[0], Percorso = uri.AbsolutePath, Corpo = corpo, TipoContenuto = intestazioni.TryGetValue("Content-Type", out var ct) ? ct : "" };
                    r.LeggiQuery(uri.Query);
                    Risposta risposta;
                    try { risposta = Program.Instrada(r); }
                    catch (Exception ex) { risposta = Risposta.Testo(Servizi.Intestazione(Servizi.ERRORE_SERVER, "Errore del server: " + ex.Message), false); }
                    Console.WriteLine($"{DateTime.Now:HH:mm:ss} (https) {r.Metodo} {r.Percorso} -> {risposta.Stato} {risposta.Descrizione}");
                    string stato = risposta.Stato == 200 ? "OK" : risposta.Stato == 400 ? "Bad Request" : "Not Found";
                    var intestazioneRisposta = Encoding.ASCII.GetBytes($"HTTP/1.1 {risposta.Stato} {stato}\r\nContent-Type: {risposta.TipoContenuto}\r\nContent-Length: {risposta.Corpo.Length}\r\nConnection: close\r\n\r\n");
                    ssl.Write(intestazioneRisposta);
                    ssl.Write(risposta.Corpo);
                    ssl.Flush();
                }
                catch (Exception ex) when (ex is IOException || ex is System.Security.Authentication.AuthenticationException || ex is FormatException)
                {
                    Console.WriteLine($"{DateTime.Now:HH:mm:ss} (https) connessione chiusa: {ex.Message}");
                }
            }
        }
    }
}
