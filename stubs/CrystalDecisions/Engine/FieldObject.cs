// Stand-in for CrystalDecisions.CrystalReports.Engine.FieldObject (report engine runtime, not served by any registry).
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class FieldObject : ReportObject
    {
        public FieldObject(string name) : base(name, ReportObjectKind.FieldObject)
        {
        }
    }
}
