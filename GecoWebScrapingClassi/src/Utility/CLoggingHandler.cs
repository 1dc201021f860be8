/*
 * Sits in an HttpClient handler chain. Each request is traced, has its address rewritten through
 * CIstanzaScraping.IndirizzoEffettivo, is passed to the inner handler, and then has its status
 * traced.
 */
using System.Diagnostics;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace GecoWebScraping.Classi.Varie
{
    /// <summary>Logs the HTTP requests made outside the browser, sending the portal's to CIstanzaScraping.IndirizzoPortaleAdE when set.</summary>
    public class CLoggingHandler : DelegatingHandler
    {
        public CLoggingHandler(HttpMessageHandler pInnerHandler) : base(pInnerHandler)
        {
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            Trace.WriteLine($"HTTP {request.Method} {request.RequestUri}");
            // The first trace shows the address the caller asked for, and the second shows the
            // address actually reached, which differs when a portal address is configured.
            request.RequestUri = CIstanzaScraping.IndirizzoEffettivo(request.RequestUri);
            HttpResponseMessage risposta = await base.SendAsync(request, cancellationToken);
            Trace.WriteLine($"HTTP {(int)risposta.StatusCode} {request.RequestUri}");
            return risposta;
        }
    }
}
