// Part of the stand-in for Microsoft.Web.WebView2 (WebView2 runtime is Windows-only): an error answered
// by chromium's DevTools protocol, or chromium not reachable.
using System;

namespace Microsoft.Web.WebView2.Core
{
    public class CEccezioneCdp : Exception
    {
        public CEccezioneCdp(string pMessaggio) : base(pMessaggio)
        {
        }
    }
}
