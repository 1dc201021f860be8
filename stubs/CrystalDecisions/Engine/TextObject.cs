// Stand-in for CrystalDecisions.CrystalReports.Engine.TextObject (report engine runtime, not served by any registry).
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class TextObject : ReportObject
    {
        public TextObject(string name, string text) : base(name, ReportObjectKind.TextObject)
        {
            Text = text ?? "";
        }

        public string Text { get; set; }
    }
}
