// Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2WebResourceContext (WebView2 runtime is Windows-only).
namespace Microsoft.Web.WebView2.Core
{
    public enum CoreWebView2WebResourceContext
    {
        All = 0,
        Document = 1,
        Stylesheet = 2,
        Image = 3,
        Script = 6,
        XmlHttpRequest = 7,
        Fetch = 8,
    }
}
