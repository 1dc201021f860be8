// Stand-in for CrystalDecisions.CrystalReports.Engine.ExportException (report engine runtime, not served by any registry).
using System;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ExportException : Exception
    {
        public ExportException(string message) : base(message) { }
        public ExportException(string message, Exception inner) : base(message, inner) { }
    }
}
