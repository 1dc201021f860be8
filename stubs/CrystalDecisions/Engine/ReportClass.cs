// Stand-in for CrystalDecisions.CrystalReports.Engine.ReportClass (report engine runtime, not served by any registry).
// Base of the typed reports; the resource names are kept for reference only (no layout is loaded).
namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportClass : ReportDocument
    {
        public ReportClass()
        {
        }

        public virtual string ResourceName
        {
            get { return GetType().Name + ".rpt"; }
            set { }
        }

        public virtual bool NewGenerator
        {
            get { return true; }
            set { }
        }

        public virtual string FullResourceName
        {
            get { return GetType().FullName + ".rpt"; }
            set { }
        }
    }
}
