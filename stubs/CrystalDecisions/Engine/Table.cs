// Stand-in for CrystalDecisions.CrystalReports.Engine.Table (report engine runtime, not served by any registry).
// Keeps the data source it is given; the rows are read when the report is exported, printed or shown.
namespace CrystalDecisions.CrystalReports.Engine
{
    public class Table
    {
        internal Table(string name) { Name = name; }

        public string Name { get; private set; }

        internal object DataSource { get; private set; }

        /// <summary>An IEnumerable of objects (their public properties and fields are the columns), a DataTable or a DataSet.</summary>
        public void SetDataSource(object val) { DataSource = val; }
    }
}
