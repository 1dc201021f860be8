// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2CookieManager (WebView2 runtime is Windows-only):
// reads the cookies chromium keeps for the page's context.
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Microsoft.Web.WebView2.Core
{
    /// <summary>
    /// Only GetCookiesAsync is offered; WebView2's cookie manager also creates, adds and deletes
    /// cookies.
    /// </summary>
    public class CoreWebView2CookieManager
    {
        private readonly CClienteCdp _pagina;

        internal CoreWebView2CookieManager(CClienteCdp pPagina)
        {
            _pagina = pPagina;
        }

        public async Task<List<CoreWebView2Cookie>> GetCookiesAsync(string uri)
        {
            JObject esito = await _pagina.InviaAsync("Network.getCookies", new { urls = new[] { uri } }).ConfigureAwait(false);
            return ((JArray)esito["cookies"]).Select(c => new CoreWebView2Cookie
            {
                Name = (string)c["name"],
                Value = (string)c["value"],
                Domain = (string)c["domain"],
                Path = (string)c["path"],
            }).ToList();
        }
    }
}
