// Stand-in for the services / licence server of TalleRio (the real one can't be had). It answers on 127.0.0.1 what
// the program sends to URL_Servizi, URL_IAF, URL_Aggiornamenti and URL_Durc:
//  - licence, workstation and fee requests are ALWAYS refused (no licence is ever granted);
//  - DURC requests (Durc.cs, also over https with --porta-tls N) are answered per fiscal code;
//  - the data services (fiscal uploads and previous-sending state, wrong fiscal codes, privacy upload, e-invoice
//    lists/downloads/search, update version files, web notices) do their work on what was posted or placed under
//    --dati;
//  - the condominium website (/sito/..., Sito.cs) keeps what is published and the owners' changes;
//  - the postal dispatch REST API (/md/..., Multidialogo.cs) accepts dispatches and reports their state;
//  - with --portale-ade N, the tax agency's portal stand-in (stubs/PortaleAdE) on 127.0.0.1:N;
//  - with --portale-bancoposta N, the BancoPosta portal stand-in (stubs/PortaleBancoPosta) on 127.0.0.1:N.
// Replies use the services' text format: header "00|code|text" (code 0 = OK), then rows "01|", "02|", "03|".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

namespace ServiziServer
{
    public static class Program
    {
        public static string CartellaDati = "dati";

        public static int Main(string[] args)
        {
            int porta = 18080, portaTls = 0, portaAdE = 0, portaBancoPosta = 0;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--dati" && i + 1 < args.Length) CartellaDati = args[++i];
                else if (args[i] == "--porta" && i + 1 < args.Length) porta = int.Parse(args[++i]);
                else if (args[i] == "--porta-tls" && i + 1 < args.Length) portaTls = int.Parse(args[++i]);
                else if (args[i] == "--portale-ade" && i + 1 < args.Length) portaAdE = int.Parse(args[++i]);
                else if (args[i] == "--portale-bancoposta" && i + 1 < args.Length) portaBancoPosta = int.Parse(args[++i]);
                else if (int.TryParse(args[i], out int p)) porta = p;
            }
            CartellaDati = Path.GetFullPath(CartellaDati);
            Directory.CreateDirectory(CartellaDati);

            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{porta}/");
            listener.Start();
            if (portaTls > 0) Durc.AvviaTls(portaTls);
            // The tax agency's portal stand-in (stubs/PortaleAdE, its shipped data set) beside the services, for the
            // program's parameter URL_Portale_AdE (set "GeCoWebScraping").
            var portale = portaAdE > 0 ? new PortaleAdE.CPortale(PortaleAdE.CDatiPortale.Predefiniti(), portaAdE) : null;
            if (portale != null) Console.WriteLine("Portale AdE sostitutivo su " + portale.Indirizzo);
            // The BancoPosta portal's stand-in (stubs/PortaleBancoPosta, its shipped data set), for URL_Portale_BancoPosta.
            var bancoPosta = portaBancoPosta > 0 ? new PortaleBancoPosta.CPortaleBancoPosta(PortaleBancoPosta.CDatiBancoPosta.Predefiniti(), portaBancoPosta) : null;
            if (bancoPosta != null) Console.WriteLine("Portale BancoPosta sostitutivo su " + bancoPosta.Indirizzo);
            Console.WriteLine($"ServiziServer in ascolto su http://127.0.0.1:{porta}/ (dati in {CartellaDati})");
            Console.Out.Flush();
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); } catch (HttpListenerException) { break; }
                ThreadPool.QueueUserWorkItem(_ => Gestisci(ctx));
            }
            return 0;
        }

        static void Gestisci(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            Risposta risposta;
            try
            {
                risposta = Instrada(new Richiesta(req));
            }
            catch (Exception ex)
            {
                risposta = Risposta.Testo(Servizi.Intestazione(Servizi.ERRORE_SERVER, "Errore del server: " + ex.Message), false);
            }
            Console.WriteLine($"{DateTime.Now:HH:mm:ss} {req.HttpMethod} {req.Url.AbsolutePath} -> {risposta.Stato} {risposta.Descrizione}");
            try
            {
                ctx.Response.StatusCode = risposta.Stato;
                ctx.Response.ContentType = risposta.TipoContenuto;
                ctx.Response.ContentLength64 = risposta.Corpo.Length;
                ctx.Response.OutputStream.Write(risposta.Corpo, 0, risposta.Corpo.Length);
                ctx.Response.OutputStream.Close();
            }
            catch (Exception) { }
        }

        public static Risposta Instrada(Richiesta r)
        {
            string percorso = r.Percorso.ToLowerInvariant();
            string nome = percorso.Substring(percorso.LastIndexOf('/') + 1);

            if (percorso.Contains("/versioni/") || percorso.EndsWith("/versioni")) return Aggiornamenti.Gestisci(r);
            if (percorso.StartsWith("/sito/")) return Sito.Gestisci(r, nome);
            if (percorso.StartsWith("/md/")) return Multidialogo.Gestisci(r, r.Percorso);
            if (percorso.Contains("/misterdoc/")) return MisterDoc.Gestisci(r, nome);
            if (percorso.Contains("durc")) return Durc.Gestisci(r);

            switch (nome)
            {
                case "ping.php": return Risposta.Testo(Servizi.Intestazione(Servizi.OK, "OK"), false);
                case "scarica_servizi.php":
                case "aggiorna_postazione.php":
                case "invia_condomini.php":
                case "canone.php":
                    return Licenze.Rifiuta(r, nome);
                case "cf_errati.php": return Fiscali.CFErrati(r);
                case "upload_file.php": return Fiscali.Upload(r);
                case "stato_invii_precedenti2.php": return Fiscali.StatoInviiPrecedenti(r);
                case "parser.php": return Privacy.Parser(r);
                case "download_dati_fatture.php": return Fatture.DatiFatture(r);
                case "download_lista_fatture.php": return Fatture.ListaFatture(r);
                case "search.php": return Fatture.Search(r);
                case "upload_fattura.php": return Fatture.Upload(r);
                case "avvisi.php": return Avvisi.Elenco(r);
            }
            return new Risposta { Stato = 404, Corpo = Encoding.UTF8.GetBytes("not found"), Descrizione = "sconosciuto" };
        }
    }

    /// <summary>A request: path, query, and the file posted as multipart/form-data (the one part "file").</summary>
    public class Richiesta
    {
        public string Metodo;
        public string Percorso;
        public Dictionary<string, string> Parametri = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Corpo = new byte[0];
        public string TipoContenuto = "";
        public byte[] File;
        public Dictionary<string, string> Intestazioni = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public Richiesta() { }

        public Richiesta(HttpListenerRequest req)
        {
            Metodo = req.HttpMethod;
            Percorso = req.Url.AbsolutePath;
            LeggiQuery(req.Url.Query);
            TipoContenuto = req.ContentType ?? "";
            foreach (string k in req.Headers.AllKeys) Intestazioni[k] = req.Headers[k];
            if (req.HasEntityBody)
            {
                using (var ms = new MemoryStream()) { req.InputStream.CopyTo(ms); Corpo = ms.ToArray(); }
            }
            File = Multipart.PrimoFile(TipoContenuto, Corpo);
        }

        public void LeggiQuery(string query)
        {
            // The program does not URL-encode its values: split on '&' and the first '='.
            foreach (var parte in (query ?? "").TrimStart('?').Split('&'))
            {
                if (parte == "") continue;
                int i = parte.IndexOf('=');
                string k = i < 0 ? parte : parte.Substring(0, i);
                string v = i < 0 ? "" : Uri.UnescapeDataString(parte.Substring(i + 1).Replace('+', ' '));
                Parametri[k] = v;
            }
        }

        public string Intestazione(string nome) => Intestazioni.TryGetValue(nome, out var v) ? v : "";
        public string P(string nome) => Parametri.TryGetValue(nome, out var v) ? v : "";
        public string CodiceCliente => P("cod_cliente").Trim();
    }

    public class Risposta
    {
        public int Stato = 200;
        public byte[] Corpo;
        public string TipoContenuto = "text/plain; charset=utf-8";
        public string Descrizione = "";

        /// <summary>A text reply; replies to uploads are read by the program as UTF-7.</summary>
        public static Risposta Testo(string testo, bool utf7)
        {
            var enc = utf7 ? (Encoding)new UTF7Encoding(true) : new UTF8Encoding(false);
            return new Risposta { Corpo = enc.GetBytes(testo), Descrizione = testo.Split('\n')[0].Trim() };
        }
    }

    public static class Multipart
    {
        /// <summary>The content of the first file part of a multipart/form-data body, or the body itself.</summary>
        public static byte[] PrimoFile(string tipoContenuto, byte[] corpo)
        {
            if (corpo == null || corpo.Length == 0) return null;
            int ib = tipoContenuto.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase);
            if (ib < 0) return corpo;
            string boundary = "--" + tipoContenuto.Substring(ib + 9).Trim('"', ' ');
            byte[] sep = Encoding.ASCII.GetBytes(boundary);
            int inizio = Indice(corpo, sep, 0);
            if (inizio < 0) return null;
            int testa = Indice(corpo, Encoding.ASCII.GetBytes("\r\n\r\n"), inizio);
            if (testa < 0) return null;
            int dati = testa + 4;
            int fine = Indice(corpo, Encoding.ASCII.GetBytes("\r\n" + boundary), dati);
            if (fine < 0) fine = corpo.Length;
            return corpo.Skip(dati).Take(fine - dati).ToArray();
        }

        static int Indice(byte[] dove, byte[] cosa, int da)
        {
            for (int i = da; i <= dove.Length - cosa.Length; i++)
            {
                int j = 0;
                while (j < cosa.Length && dove[i + j] == cosa[j]) j++;
                if (j == cosa.Length) return i;
            }
            return -1;
        }
    }
}
