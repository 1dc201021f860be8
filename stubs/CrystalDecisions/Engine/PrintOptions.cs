// Stand-in for CrystalDecisions.CrystalReports.Engine.PrintOptions (report engine runtime, not served by any registry).
namespace CrystalDecisions.CrystalReports.Engine
{
    public class PrintOptions
    {
        /// <summary>Empty means the default printer.</summary>
        public string PrinterName { get; set; }
    }
}
