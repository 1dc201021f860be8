// Part of the stand-in for the tax agency's portal: a plain HTTP/1.1 server on 127.0.0.1 over a
// TcpListener (one request per connection), handing each request to a handler.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace PortaleAdE
{
    public class CServerHttp : IDisposable
    {
        private readonly TcpListener _ascolto;
        private readonly Func<CRichiestaHttp, CRispostaHttp> _gestore;
        private volatile bool _attivo = true;

        public CServerHttp(Func<CRichiestaHttp, CRispostaHttp> pGestore, int pPorta = 0)
        {
            _gestore = pGestore;
            _ascolto = new TcpListener(IPAddress.Loopback, pPorta);
            _ascolto.Start();
            Indirizzo = "http://127.0.0.1:" + ((IPEndPoint)_ascolto.LocalEndpoint).Port;
            new Thread(Ascolta) { IsBackground = true, Name = "PortaleAdE" }.Start();
        }

        public string Indirizzo { get; }

        private void Ascolta()
        {
            while (_attivo)
            {
                TcpClient client;
                try { client = _ascolto.AcceptTcpClient(); }
                catch (Exception) { return; }
                Task.Run(() => Servi(client));
            }
        }

        private static string LeggiRiga(Stream pFlusso)
        {
            var sb = new StringBuilder();
            int b;
            while ((b = pFlusso.ReadByte()) >= 0)
            {
                if (b == '\n') break;
                if (b != '\r') sb.Append((char)b);
            }
            return b < 0 && sb.Length == 0 ? null : sb.ToString();
        }

        private void Servi(TcpClient pClient)
        {
            using (pClient)
            using (NetworkStream flusso = pClient.GetStream())
            {
                try
                {
                    string prima = LeggiRiga(flusso);
                    if (string.IsNullOrEmpty(prima)) return;
                    string[] parti = prima.Split(' ');
                    var richiesta = new CRichiestaHttp { Metodo = parti[0].ToUpperInvariant() };
                    string destinazione = parti[1];
                    int q = destinazione.IndexOf('?');
                    richiesta.Percorso = Uri.UnescapeDataString(q < 0 ? destinazione : destinazione.Substring(0, q));
                    richiesta.Query = CRichiestaHttp.LeggiCampi(q < 0 ? "" : destinazione.Substring(q + 1));
                    string riga;
                    while (!string.IsNullOrEmpty(riga = LeggiRiga(flusso)))
                    {
                        int i = riga.IndexOf(':');
                        if (i > 0) richiesta.Intestazioni[riga.Substring(0, i).Trim()] = riga.Substring(i + 1).Trim();
                    }
                    // Only a Content-Length body is read; a chunked request body, which HTTP/1.1
                    // permits, is not decoded and the request goes on as if it had none.
                    int lunghezza = int.TryParse(richiesta.Intestazione("Content-Length"), out int n) ? n : 0;
                    byte[] corpo = new byte[lunghezza];
                    int letti = 0;
                    while (letti < lunghezza)
                    {
                        int r = flusso.Read(corpo, letti, lunghezza - letti);
                        if (r <= 0) break;
                        letti += r;
                    }
                    if ((richiesta.Intestazione("Content-Type") ?? "").StartsWith("application/x-www-form-urlencoded"))
                        richiesta.Form = CRichiestaHttp.LeggiCampi(Encoding.UTF8.GetString(corpo, 0, letti));

                    CRispostaHttp risposta;
                    try { risposta = _gestore(richiesta); }
                    catch (Exception ex) { risposta = CRispostaHttp.Errore(500, ex.ToString()); }

                    var testa = new StringBuilder();
                    // Any status other than 200 is sent with the reason phrase "Status", not the
                    // standard phrase such as "Not Found".
                    testa.Append("HTTP/1.1 ").Append(risposta.Stato).Append(' ').Append(risposta.Stato == 200 ? "OK" : "Status").Append("\r\n");
                    testa.Append("Content-Type: ").Append(risposta.TipoContenuto).Append("\r\n");
                    testa.Append("Content-Length: ").Append(risposta.Corpo.Length).Append("\r\n");
                    foreach (var h in risposta.Intestazioni) testa.Append(h.Key).Append(": ").Append(h.Value).Append("\r\n");
                    // Each connection carries one request: every response closes it, so keep-alive
                    // and pipelining, which HTTP/1.1 allows, are not served.
                    testa.Append("Connection: close\r\n\r\n");
                    byte[] t = Encoding.UTF8.GetBytes(testa.ToString());
                    flusso.Write(t, 0, t.Length);
                    flusso.Write(risposta.Corpo, 0, risposta.Corpo.Length);
                    flusso.Flush();
                }
                catch (IOException)
                {
                }
            }
        }

        public void Dispose()
        {
            _attivo = false;
            _ascolto.Stop();
        }
    }
}
