// Stand-in for CrystalDecisions.CrystalReports.Engine.ReportDefinition (report engine runtime, not served by any registry).
// Every document has the nine sections of a report with two groups (report header, page header, two group
// headers, details, two group footers, report footer, page footer), in that order.
namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDefinition
    {
        internal static readonly string[] NomiSezioni =
        {
            "Section1", "Section2", "GroupHeaderSection1", "GroupHeaderSection2", "Section3",
            "GroupFooterSection2", "GroupFooterSection1", "Section4", "Section5"
        };

        internal ReportDefinition()
        {
            Sections = new Sections();
            foreach (string n in NomiSezioni) Sections.Add(new Section(n));
        }

        public Sections Sections { get; private set; }

        /// <summary>Every object of every section.</summary>
        public ReportObjects ReportObjects
        {
            get
            {
                ReportObjects r = new ReportObjects();
                foreach (Section s in Sections)
                    foreach (ReportObject o in s.ReportObjects) r.Add(o);
                return r;
            }
        }
    }
}
