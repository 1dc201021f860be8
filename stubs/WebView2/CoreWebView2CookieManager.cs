// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2CookieManager (WebView2 runtime is Windows-only):
// reads the cookies kept by the stand-in browser's cookie store.
using System.Collections.Generic;
using System.Threading.Tasks;
using AngleSharp.Io;

namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2CookieManager
    {
        private readonly ICookieProvider _cookies;

        internal CoreWebView2CookieManager(ICookieProvider pCookies)
        {
            _cookies = pCookies;
        }

        public Task<List<CoreWebView2Cookie>> GetCookiesAsync(string uri)
        {
            var lista = new List<CoreWebView2Cookie>();
            var url = new AngleSharp.Dom.Url(uri);
            string testo = _cookies?.GetCookie(url) ?? "";
            foreach (string parte in testo.Split(';'))
            {
                string p = parte.Trim();
                if (p.Length == 0) continue;
                int i = p.IndexOf('=');
                lista.Add(new CoreWebView2Cookie
                {
                    Name = i < 0 ? p : p.Substring(0, i),
                    Value = i < 0 ? "" : p.Substring(i + 1),
                    Domain = url.HostName,
                    Path = "/",
                });
            }
            return Task.FromResult(lista);
        }
    }
}
