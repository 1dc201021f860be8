// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2WebResourceRequestedEventArgs (WebView2 runtime is Windows-only).
using System;

namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2WebResourceRequestedEventArgs : EventArgs
    {
        public CoreWebView2WebResourceRequestedEventArgs(CoreWebView2WebResourceRequest pRequest)
        {
            Request = pRequest;
        }

        public CoreWebView2WebResourceRequest Request { get; }
        /// <summary>
        /// Stays Document for every request in this stub; WebView2 reports each request's actual
        /// kind.
        /// </summary>
        public CoreWebView2WebResourceContext ResourceContext { get; set; } = CoreWebView2WebResourceContext.Document;
    }
}
