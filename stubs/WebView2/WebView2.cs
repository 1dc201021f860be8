// Stand-in for the Microsoft.Web.WebView2.WinForms.WebView2 control (the WebView2 runtime is
// Windows-only): the browser object without a window, with the members GecoWebScraping uses.
using System;
using System.Threading.Tasks;
using Microsoft.Web.WebView2.Core;

namespace Microsoft.Web.WebView2.WinForms
{
    public class WebView2
    {
        public CoreWebView2 CoreWebView2 { get; } = new CoreWebView2();

        public Uri Source
        {
            get { return new Uri(CoreWebView2.Source); }
            set { CoreWebView2.Navigate(value.ToString()); }
        }

        public Task EnsureCoreWebView2Async()
        {
            return Task.CompletedTask;
        }

        public Task<string> ExecuteScriptAsync(string script)
        {
            return CoreWebView2.ExecuteScriptAsync(script);
        }
    }
}
