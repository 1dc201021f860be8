// Stand-in for the Microsoft.Web.WebView2.WinForms.WebView2 control (the WebView2 runtime is
// Windows-only): the browser object, with the members GecoWebScraping uses. Its CoreWebView2 is made
// at first use (a page of chromium, whose window stays off the display until Show); when chromium
// cannot be started the error says why.
using System;
using System.Threading.Tasks;
using Microsoft.Web.WebView2.Core;

namespace Microsoft.Web.WebView2.WinForms
{
    public class WebView2
    {
        private readonly object _blocco = new object();
        private CoreWebView2 _core;

        public CoreWebView2 CoreWebView2
        {
            get
            {
                lock (_blocco) return _core ?? (_core = CoreWebView2.Crea());
            }
        }

        public Uri Source
        {
            get { return new Uri(CoreWebView2.Source); }
            set { CoreWebView2.Navigate(value.ToString()); }
        }

        public Task EnsureCoreWebView2Async()
        {
            return Task.FromResult(CoreWebView2);
        }

        public void Show()
        {
            CoreWebView2.MostraFinestra();
        }

        public Task<string> ExecuteScriptAsync(string script)
        {
            return CoreWebView2.ExecuteScriptAsync(script);
        }
    }
}
