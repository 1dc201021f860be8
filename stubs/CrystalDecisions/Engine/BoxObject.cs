// Stand-in for CrystalDecisions.CrystalReports.Engine.BoxObject (report engine runtime, not served by any registry).
using System.Drawing;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class BoxObject : ReportObject
    {
        public BoxObject(string name) : base(name, ReportObjectKind.BoxObject)
        {
            FillColor = Color.Transparent;
            LineColor = Color.Black;
        }

        public Color FillColor { get; set; }
        public Color LineColor { get; set; }
    }
}
