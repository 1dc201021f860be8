// Stand-in for CrystalDecisions.CrystalReports.Engine.ReportObject (report engine runtime, not served by any registry).
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public abstract class ReportObject
    {
        protected ReportObject(string name, ReportObjectKind kind)
        {
            Name = name;
            Kind = kind;
            // Defaults here; Crystal Reports reads these from the report design.
            Border = new Border();
            ObjectFormat = new ObjectFormat();
        }

        public string Name { get; private set; }
        public ReportObjectKind Kind { get; private set; }
        public Border Border { get; private set; }
        public ObjectFormat ObjectFormat { get; private set; }
    }
}
