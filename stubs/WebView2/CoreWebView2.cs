// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2 (the WebView2 runtime is Windows-only and its
// types cannot be built outside it). Each browser is a page of its own in a separate context (cookies,
// localStorage) of the chromium started by CProcessoChromium, driven over the DevTools protocol.
// Every request of the page is held (Fetch domain): it raises WebResourceRequested, and requests for the
// hosts in IndirizziLocali are answered from the local address, so the page keeps the portal's address.
// ExecuteScriptAsync keeps WebView2's contract: the result comes back as JSON ("null" when undefined
// or when the script throws).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2
    {
        /// <summary>
        /// Local addresses (e.g. http://127.0.0.1:8080) that stand for remote sites: hosts ending with
        /// a key are sent to its address, keeping path and query. Empty = every host is reached as is.
        /// </summary>
        public static System.Collections.Concurrent.ConcurrentDictionary<string, string> IndirizziLocali { get; } = new System.Collections.Concurrent.ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        private static readonly HttpClient _http = new HttpClient(new HttpClientHandler { UseCookies = false, AllowAutoRedirect = false });

        private readonly CClienteCdp _pagina;
        private readonly string _idFrame;
        private readonly SemaphoreSlim _blocco = new SemaphoreSlim(1, 1);
        private readonly List<string> _filtri = new List<string>();
        private string _indirizzo = "about:blank";
        private int _caricamentiAvviati;
        private volatile bool _inCaricamento;

        private CoreWebView2(CClienteCdp pPagina, string pIdFrame)
        {
            _pagina = pPagina;
            _idFrame = pIdFrame;
            CookieManager = new CoreWebView2CookieManager(pPagina);
        }

        /// <summary>A new page in a context of its own; chromium is started at the first one.</summary>
        internal static CoreWebView2 Crea()
        {
            return Task.Run(async () =>
            {
                CClienteCdp browser = CProcessoChromium.Browser;
                JObject contesto = await browser.InviaAsync("Target.createBrowserContext").ConfigureAwait(false);
                JObject target = await browser.InviaAsync("Target.createTarget", new { url = "about:blank", browserContextId = (string)contesto["browserContextId"], background = true }).ConfigureAwait(false);
                string id = (string)target["targetId"];
                CClienteCdp pagina = await CClienteCdp.ConnettiAsync("ws://127.0.0.1:" + CProcessoChromium.Porta + "/devtools/page/" + id).ConfigureAwait(false);
                var core = new CoreWebView2(pagina, id);
                pagina.Evento += core.SuEvento;
                await pagina.InviaAsync("Page.enable").ConfigureAwait(false);
                await pagina.InviaAsync("Network.enable").ConfigureAwait(false);
                await pagina.InviaAsync("Fetch.enable", new { patterns = new[] { new { urlPattern = "*", requestStage = "Request" } } }).ConfigureAwait(false);
                return core;
            }).GetAwaiter().GetResult();
        }

        /// <summary>Gives the page's window the keyboard and brings it on the display, at its top left corner.</summary>
        internal void MostraFinestra()
        {
            Task.Run(async () =>
            {
                await CProcessoChromium.Browser.InviaAsync("Target.activateTarget", new { targetId = _idFrame }).ConfigureAwait(false);
                JObject finestra = await CProcessoChromium.Browser.InviaAsync("Browser.getWindowForTarget", new { targetId = _idFrame }).ConfigureAwait(false);
                await CProcessoChromium.Browser.InviaAsync("Browser.setWindowBounds", new { windowId = (int)finestra["windowId"], bounds = new { left = 0, top = 0 } }).ConfigureAwait(false);
            }).GetAwaiter().GetResult();
        }

        public CoreWebView2CookieManager CookieManager { get; }

        public string Source => _indirizzo;

        public event EventHandler<CoreWebView2WebResourceRequestedEventArgs> WebResourceRequested;

        public void AddWebResourceRequestedFilter(string uri, CoreWebView2WebResourceContext ResourceContext)
        {
            // The ResourceContext argument is ignored here, so requests of every kind that match
            // the URI pattern are reported, whereas WebView2 also filters by the context given.
            lock (_filtri) _filtri.Add(uri);
        }

        public static string IndirizzoEffettivo(string pIndirizzo)
        {
            Uri u;
            if (!Uri.TryCreate(pIndirizzo, UriKind.Absolute, out u) || (u.Scheme != "http" && u.Scheme != "https")) return pIndirizzo;
            foreach (var kv in IndirizziLocali)
                if (!string.IsNullOrEmpty(kv.Value) && u.Host.EndsWith(kv.Key, StringComparison.OrdinalIgnoreCase))
                    return kv.Value.TrimEnd('/') + u.PathAndQuery;
            return pIndirizzo;
        }

        private void SuEvento(string pMetodo, JObject p)
        {
            switch (pMetodo)
            {
                case "Page.frameStartedLoading":
                    if ((string)p["frameId"] == _idFrame) { Interlocked.Increment(ref _caricamentiAvviati); _inCaricamento = true; }
                    break;
                case "Page.frameStoppedLoading":
                    if ((string)p["frameId"] == _idFrame) _inCaricamento = false;
                    break;
                case "Page.frameNavigated":
                    if (p["frame"]["parentId"] == null) _indirizzo = (string)p["frame"]["url"] + ((string)p["frame"]["urlFragment"] ?? "");
                    break;
                case "Page.navigatedWithinDocument":
                    if ((string)p["frameId"] == _idFrame) _indirizzo = (string)p["url"];
                    break;
                case "Page.javascriptDialogOpening":
                    // Every alert, confirm or prompt is accepted at once without being shown;
                    // WebView2 shows the dialog by default.
                    Task.Run(() => _pagina.InviaAsync("Page.handleJavaScriptDialog", new { accept = true }));
                    break;
                case "Fetch.requestPaused":
                    // The event is raised on a thread-pool thread, not on the UI thread where
                    // WebView2 raises it.
                    Task.Run(() => GestisciRichiesta(p));
                    break;
            }
        }

        /// <summary>A request of the page: reported to the filters, then answered from the local address or let through.</summary>
        private async Task GestisciRichiesta(JObject p)
        {
            string idRichiesta = (string)p["requestId"];
            try
            {
                JObject richiesta = (JObject)p["request"];
                string indirizzo = (string)richiesta["url"] + ((string)richiesta["urlFragment"] ?? "");
                string metodo = (string)richiesta["method"];
                byte[] corpo = richiesta["postData"] == null ? null : Encoding.UTF8.GetBytes((string)richiesta["postData"]);
                var intestazioni = ((JObject)richiesta["headers"]).Properties().Select(h => new KeyValuePair<string, string>(h.Name, (string)h.Value)).ToList();
                SegnalaRichiesta(indirizzo, metodo, corpo, intestazioni);

                string effettivo = IndirizzoEffettivo((string)richiesta["url"]);
                if (effettivo == (string)richiesta["url"])
                {
                    await _pagina.InviaAsync("Fetch.continueRequest", new { requestId = idRichiesta }).ConfigureAwait(false);
                    return;
                }

                var msg = new HttpRequestMessage(new HttpMethod(metodo), effettivo);
                if (corpo != null) msg.Content = new ByteArrayContent(corpo);
                foreach (var h in intestazioni)
                {
                    if (h.Key.Equals("Cookie", StringComparison.OrdinalIgnoreCase) || h.Key.Equals("Host", StringComparison.OrdinalIgnoreCase)) continue;
                    if (!msg.Headers.TryAddWithoutValidation(h.Key, h.Value) && msg.Content != null)
                    {
                        msg.Content.Headers.Remove(h.Key);
                        msg.Content.Headers.TryAddWithoutValidation(h.Key, h.Value);
                    }
                }
                string cookie = string.Join("; ", (await CookieManager.GetCookiesAsync((string)richiesta["url"]).ConfigureAwait(false)).Select(c => c.Name + "=" + c.Value));
                if (cookie.Length > 0) msg.Headers.TryAddWithoutValidation("Cookie", cookie);

                HttpResponseMessage risposta = await _http.SendAsync(msg).ConfigureAwait(false);
                byte[] contenuto = await risposta.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
                string locale = new Uri(effettivo).GetLeftPart(UriPartial.Authority), remoto = new Uri((string)richiesta["url"]).GetLeftPart(UriPartial.Authority);
                var intestazioniRisposta = new List<object>();
                foreach (var h in risposta.Headers.Concat(risposta.Content.Headers))
                {
                    if (h.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase) || h.Key.Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase) || h.Key.Equals("Connection", StringComparison.OrdinalIgnoreCase)) continue;
                    foreach (string v in h.Value)
                        intestazioniRisposta.Add(new { name = h.Key, value = h.Key.Equals("Location", StringComparison.OrdinalIgnoreCase) && v.StartsWith(locale) ? remoto + v.Substring(locale.Length) : v });
                }
                await _pagina.InviaAsync("Fetch.fulfillRequest", new { requestId = idRichiesta, responseCode = (int)risposta.StatusCode, responseHeaders = intestazioniRisposta, body = Convert.ToBase64String(contenuto) }).ConfigureAwait(false);
            }
            catch (Exception)
            {
                try { await _pagina.InviaAsync("Fetch.failRequest", new { requestId = idRichiesta, errorReason = "ConnectionRefused" }).ConfigureAwait(false); }
                catch (Exception) { }
            }
        }

        private void SegnalaRichiesta(string pIndirizzo, string pMetodo, byte[] pCorpo, List<KeyValuePair<string, string>> pIntestazioni)
        {
            bool passa;
            // A pattern matches as a prefix once its trailing stars are removed, so a star
            // elsewhere is taken literally; WebView2 treats a star anywhere as a wildcard.
            lock (_filtri) passa = _filtri.Any(f => f == "*" || pIndirizzo.StartsWith(f.TrimEnd('*'), StringComparison.OrdinalIgnoreCase));
            if (!passa) return;
            var richiesta = new CoreWebView2WebResourceRequest
            {
                Uri = pIndirizzo,
                Method = pMetodo,
                Content = pCorpo == null ? null : new System.IO.MemoryStream(pCorpo),
            };
            richiesta.Headers.AddRange(pIntestazioni);
            // Handlers can only look: these args have no Response to set, unlike WebView2's, and
            // the request goes on after the event whatever the handler does.
            WebResourceRequested?.Invoke(this, new CoreWebView2WebResourceRequestedEventArgs(richiesta));
        }

        public void Navigate(string uri)
        {
            var _ = NavigateAsync(uri);
        }

        public async Task NavigateAsync(string uri)
        {
            int prima = _caricamentiAvviati;
            JObject esito = await _pagina.InviaAsync("Page.navigate", new { url = uri }).ConfigureAwait(false);
            if (!string.IsNullOrEmpty((string)esito["errorText"])) return;
            await AttendiCaricamento(prima, 60000).ConfigureAwait(false);
        }

        /// <summary>Waits, up to pAttesaAvvioMs, for a page load after the count pPrima to start, then for it to end.</summary>
        private async Task AttendiCaricamento(int pPrima, int pAttesaAvvioMs)
        {
            DateTime limite = DateTime.Now.AddMilliseconds(pAttesaAvvioMs);
            while (_caricamentiAvviati == pPrima && DateTime.Now < limite)
                await Task.Delay(10).ConfigureAwait(false);
            if (_caricamentiAvviati == pPrima) return;
            limite = DateTime.Now.AddSeconds(60);
            while (_inCaricamento && DateTime.Now < limite)
                await Task.Delay(10).ConfigureAwait(false);
        }

        public async Task<string> ExecuteScriptAsync(string javaScript)
        {
            await _blocco.WaitAsync().ConfigureAwait(false);
            try
            {
                int prima = _caricamentiAvviati;
                string risultato;
                try
                {
                    JObject esito = await _pagina.InviaAsync("Runtime.evaluate", new { expression = javaScript, returnByValue = true }).ConfigureAwait(false);
                    JObject valore = (JObject)esito["result"];
                    if (esito["exceptionDetails"] != null || valore == null || valore["value"] == null || valore["value"].Type == JTokenType.Null)
                        risultato = "null";
                    else
                        risultato = valore["value"].ToString(Formatting.None);
                }
                catch (CEccezioneCdp)
                {
                    risultato = "null";
                }
                // A click may start a navigation (link, form submission): the new page is awaited
                // before the call returns.
                if (javaScript.Contains("click(") || javaScript.Contains("submit("))
                    await AttendiCaricamento(prima, 300).ConfigureAwait(false);
                return risultato;
            }
            finally
            {
                _blocco.Release();
            }
        }
    }
}
