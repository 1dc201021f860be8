// Stand-in for CrystalDecisions.CrystalReports.Engine.Database (report engine runtime, not served by any registry).
namespace CrystalDecisions.CrystalReports.Engine
{
    public class Database
    {
        internal Database() { Tables = new Tables(); }
        public Tables Tables { get; private set; }
    }
}
