// Stand-in for CrystalDecisions.CrystalReports.Engine.Section (report engine runtime, not served by any registry).
namespace CrystalDecisions.CrystalReports.Engine
{
    public class Section
    {
        internal Section(string name)
        {
            Name = name;
            ReportObjects = new ReportObjects();
        }

        public string Name { get; private set; }
        public ReportObjects ReportObjects { get; private set; }
    }
}
