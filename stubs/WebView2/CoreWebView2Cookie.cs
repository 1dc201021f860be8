// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2Cookie (WebView2 runtime is Windows-only).
namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2Cookie
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public string Domain { get; set; }
        public string Path { get; set; }
    }
}
