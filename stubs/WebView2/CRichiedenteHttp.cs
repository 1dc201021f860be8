// Part of the stand-in for Microsoft.Web.WebView2 (WebView2 runtime is Windows-only): the network layer
// of the stand-in browser. Sends the page requests with a plain HTTP client (remote sites to the local
// addresses set in CoreWebView2.IndirizziLocali), raises WebResourceRequested and gives every HTML
// page a localStorage before its own scripts run.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using AngleSharp.Io;

namespace Microsoft.Web.WebView2.Core
{
    internal class CRichiedenteHttp : BaseRequester
    {
        private readonly CoreWebView2 _browser;
        private readonly HttpClient _client;

        public CRichiedenteHttp(CoreWebView2 pBrowser)
        {
            _browser = pBrowser;
            _client = new HttpClient(new HttpClientHandler { UseCookies = false, AllowAutoRedirect = true });
        }

        public override bool SupportsProtocol(string protocol)
        {
            return protocol == "http" || protocol == "https";
        }

        protected override async Task<IResponse> PerformRequestAsync(Request request, CancellationToken cancel)
        {
            Interlocked.Increment(ref _browser.RichiesteAvviate);
            string indirizzoOriginale = request.Address.Href;
            byte[] corpo = null;
            if (request.Content != null)
            {
                using (var ms = new MemoryStream())
                {
                    request.Content.CopyTo(ms);
                    corpo = ms.ToArray();
                }
            }

            var richiestaEvento = new CoreWebView2WebResourceRequest
            {
                Uri = indirizzoOriginale,
                Method = request.Method.ToString().ToUpperInvariant(),
                Content = corpo == null ? null : new MemoryStream(corpo),
            };
            foreach (var h in request.Headers) richiestaEvento.Headers.Add(new KeyValuePair<string, string>(h.Key, h.Value));
            _browser.SegnalaRichiesta(richiestaEvento);

            Uri indirizzo = new Uri(CoreWebView2.IndirizzoEffettivo(indirizzoOriginale));
            var msg = new HttpRequestMessage(new System.Net.Http.HttpMethod(request.Method.ToString().ToUpperInvariant()), indirizzo);
            if (corpo != null) msg.Content = new ByteArrayContent(corpo);
            foreach (var h in request.Headers)
            {
                if (!msg.Headers.TryAddWithoutValidation(h.Key, h.Value) && msg.Content != null)
                {
                    msg.Content.Headers.Remove(h.Key);
                    msg.Content.Headers.TryAddWithoutValidation(h.Key, h.Value);
                }
            }

            HttpResponseMessage risposta = await _client.SendAsync(msg, cancel).ConfigureAwait(false);
            byte[] contenuto = await risposta.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
            var intestazioni = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var h in risposta.Headers.Concat(risposta.Content.Headers))
                intestazioni[h.Key] = string.Join(h.Key.Equals("Set-Cookie", StringComparison.OrdinalIgnoreCase) ? ", " : ",", h.Value);

            string tipo;
            if (intestazioni.TryGetValue("Content-Type", out tipo) && tipo.Contains("text/html"))
                contenuto = Encoding.UTF8.GetBytes(AggiungiLocalStorage(Encoding.UTF8.GetString(contenuto), indirizzo));

            // The page keeps the address it was asked for (as the real browser shows the portal's),
            // with the path the server ended on.
            Uri finale = risposta.RequestMessage.RequestUri;
            var indirizzoFinale = new UriBuilder(new Uri(indirizzoOriginale)) { Path = finale.AbsolutePath, Query = finale.Query.TrimStart('?') };

            return new DefaultResponse
            {
                Address = new AngleSharp.Dom.Url(finale == indirizzo ? indirizzoOriginale : indirizzoFinale.Uri.ToString()),
                StatusCode = risposta.StatusCode,
                Headers = intestazioni,
                Content = new MemoryStream(contenuto),
            };
        }

        private string AggiungiLocalStorage(string pHtml, Uri pIndirizzo)
        {
            string script = "<script>" + _browser.ScriptLocalStorage() + "</script>";
            int i = pHtml.IndexOf("<head>", StringComparison.OrdinalIgnoreCase);
            if (i >= 0) return pHtml.Insert(i + 6, script);
            return script + pHtml;
        }
    }
}
