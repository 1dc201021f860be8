// Stand-in for CrystalDecisions.ReportSource.CachedReportConstants (report engine runtime, not served by any registry).
using System;

namespace CrystalDecisions.ReportSource
{
    public static class CachedReportConstants
    {
        public static readonly TimeSpan DEFAULT_TIMEOUT = TimeSpan.FromHours(6);
    }
}
