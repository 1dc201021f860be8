// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2 (the WebView2 runtime is Windows-only and its
// types cannot be built outside it). A headless browser: pages are fetched over plain HTTP
// (CRichiedenteHttp), parsed into a DOM by AngleSharp and the callers' scripts run on it with Jint.
// ExecuteScriptAsync keeps WebView2's contract: the result comes back as JSON ("null" when undefined
// or when the script throws).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using AngleSharp;
using AngleSharp.Dom;
using AngleSharp.Io;
using AngleSharp.Js;

namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2
    {
        /// <summary>
        /// Local addresses (e.g. http://127.0.0.1:8080) that stand for remote sites: hosts ending with
        /// a key are sent to its address, keeping path and query. Empty = every host is reached as is.
        /// </summary>
        public static System.Collections.Concurrent.ConcurrentDictionary<string, string> IndirizziLocali { get; } = new System.Collections.Concurrent.ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        private readonly IBrowsingContext _contesto;
        private readonly SemaphoreSlim _blocco = new SemaphoreSlim(1, 1);
        private readonly Dictionary<string, string> _localStorage = new Dictionary<string, string>();
        private readonly List<string> _filtri = new List<string>();
        internal int RichiesteAvviate;

        public CoreWebView2()
        {
            var configurazione = Configuration.Default
                .With(new CRichiedenteHttp(this))
                .WithDefaultLoader(new LoaderOptions { IsResourceLoadingEnabled = false, IsNavigationDisabled = false })
                .WithDefaultCookies()
                .WithJs()
                .WithEventLoop();
            _contesto = BrowsingContext.New(configurazione);
            CookieManager = new CoreWebView2CookieManager(_contesto.GetService<ICookieProvider>());
        }

        public CoreWebView2CookieManager CookieManager { get; }

        public string Source => _contesto.Active?.Url ?? "about:blank";

        public event EventHandler<CoreWebView2WebResourceRequestedEventArgs> WebResourceRequested;

        public void AddWebResourceRequestedFilter(string uri, CoreWebView2WebResourceContext ResourceContext)
        {
            _filtri.Add(uri);
        }

        public static string IndirizzoEffettivo(string pIndirizzo)
        {
            var u = new Uri(pIndirizzo);
            foreach (var kv in IndirizziLocali)
                if (!string.IsNullOrEmpty(kv.Value) && u.Host.EndsWith(kv.Key, StringComparison.OrdinalIgnoreCase))
                    return kv.Value.TrimEnd('/') + u.PathAndQuery;
            return pIndirizzo;
        }

        internal void SegnalaRichiesta(CoreWebView2WebResourceRequest pRichiesta)
        {
            if (_filtri.Count == 0) return;
            bool passa = _filtri.Any(f => f == "*" || pRichiesta.Uri.StartsWith(f.TrimEnd('*'), StringComparison.OrdinalIgnoreCase));
            if (passa) WebResourceRequested?.Invoke(this, new CoreWebView2WebResourceRequestedEventArgs(pRichiesta));
        }

        public void Navigate(string uri)
        {
            var _ = NavigateAsync(uri);
        }

        public async Task NavigateAsync(string uri)
        {
            await _contesto.OpenAsync(uri).ConfigureAwait(false);
        }

        /// <summary>Script run on every page before its own scripts and before each caller's script: localStorage, click activation.</summary>
        internal string ScriptLocalStorage()
        {
            var sb = new StringBuilder();
            sb.Append("if (typeof window.localStorage === 'undefined' || !window.localStorage.__standin) { var __s = {};");
            lock (_localStorage)
                foreach (var kv in _localStorage)
                    sb.Append("__s[").Append(StringaJs(kv.Key)).Append("] = ").Append(StringaJs(kv.Value)).Append(";");
            sb.Append("Object.defineProperty(__s, '__standin', { value: true, enumerable: false });");
            sb.Append("Object.defineProperty(__s, 'getItem', { value: function(k) { return Object.prototype.hasOwnProperty.call(this, k) ? String(this[k]) : null; }, enumerable: false });");
            sb.Append("Object.defineProperty(__s, 'setItem', { value: function(k, v) { this[k] = String(v); }, enumerable: false });");
            sb.Append("Object.defineProperty(__s, 'removeItem', { value: function(k) { delete this[k]; }, enumerable: false });");
            sb.Append("window.localStorage = __s; }");
            // A click on a checkbox or radio button changes its state, as in a browser.
            sb.Append("if (!window.__attivazioneClick) { window.__attivazioneClick = true; document.addEventListener('click', function(e) { var t = e.target;");
            sb.Append(" if (t && t.tagName === 'INPUT' && t.type === 'checkbox') t.checked = !t.checked; else if (t && t.tagName === 'INPUT' && t.type === 'radio') t.checked = true; }, true); }");
            return sb.ToString();
        }

        public async Task<string> ExecuteScriptAsync(string javaScript)
        {
            await _blocco.WaitAsync().ConfigureAwait(false);
            try
            {
                IDocument doc = _contesto.Active;
                if (doc == null) return "null";
                string involucro =
                    "(function() { " + ScriptLocalStorage() +
                    " var __r; try { __r = (0, eval)(" + StringaJs(javaScript) + "); } catch (e) { return 'null'; }" +
                    " if (__r === undefined || __r === null || typeof __r === 'function') return 'null';" +
                    " if (typeof __r === 'object' && (__r.nodeType !== undefined || __r.length !== undefined && __r.item !== undefined)) return '{}';" +
                    " try { var __j = JSON.stringify(__r); return __j === undefined ? 'null' : __j; } catch (e) { return '{}'; } })()";
                int richiestePrima = RichiesteAvviate;
                object risultato = doc.ExecuteScript(involucro);
                LeggiLocalStorage(doc);
                if (javaScript.Contains("click(") || javaScript.Contains("submit("))
                    await AttendiNavigazione(doc, richiestePrima).ConfigureAwait(false);
                return risultato as string ?? "null";
            }
            catch (Exception)
            {
                return "null";
            }
            finally
            {
                _blocco.Release();
            }
        }

        /// <summary>
        /// A click may start a navigation (link, form submission): when a request starts shortly
        /// after the script, the new page is awaited before the script call returns.
        /// </summary>
        private async Task AttendiNavigazione(IDocument pDocumento, int pRichiestePrima)
        {
            DateTime limite = DateTime.Now.AddMilliseconds(300);
            while (RichiesteAvviate == pRichiestePrima && DateTime.Now < limite)
                await Task.Delay(10).ConfigureAwait(false);
            if (RichiesteAvviate == pRichiestePrima) return;
            limite = DateTime.Now.AddSeconds(30);
            while (_contesto.Active == pDocumento && DateTime.Now < limite)
                await Task.Delay(10).ConfigureAwait(false);
        }

        private void LeggiLocalStorage(IDocument pDoc)
        {
            object testo = pDoc.ExecuteScript("(function() { var s = window.localStorage; if (!s) return ''; return Object.keys(s).map(function(k) { return encodeURIComponent(k) + '=' + encodeURIComponent(s[k]); }).join('&'); })()");
            lock (_localStorage)
            {
                _localStorage.Clear();
                foreach (string coppia in (testo as string ?? "").Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int i = coppia.IndexOf('=');
                    _localStorage[Uri.UnescapeDataString(coppia.Substring(0, i))] = Uri.UnescapeDataString(coppia.Substring(i + 1));
                }
            }
        }

        private static string StringaJs(string s)
        {
            var sb = new StringBuilder("\"");
            foreach (char c in s ?? "")
            {
                if (c == '"' || c == '\\') sb.Append('\\').Append(c);
                else if (c < 32 || c > 126) sb.Append("\\u").Append(((int)c).ToString("x4"));
                else sb.Append(c);
            }
            return sb.Append('"').ToString();
        }
    }
}
