// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2WebResourceRequest (WebView2 runtime is Windows-only).
using System.Collections.Generic;
using System.IO;

namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2WebResourceRequest
    {
        public string Uri { get; set; }
        public string Method { get; set; }
        public Stream Content { get; set; }
        /// <summary>
        /// A plain list here; WebView2 exposes a CoreWebView2HttpRequestHeaders object.
        /// </summary>
        public List<KeyValuePair<string, string>> Headers { get; } = new List<KeyValuePair<string, string>>();
    }
}
