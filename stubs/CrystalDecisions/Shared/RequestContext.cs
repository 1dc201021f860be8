// Stand-in for CrystalDecisions.Shared.RequestContext (report engine runtime, not served by any registry).
// Passed to ICachedReport.GetCustomizedCacheKey; the stand-in has no request data.
namespace CrystalDecisions.Shared
{
    public class RequestContext
    {
    }
}
