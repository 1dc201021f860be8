// Stand-in for CrystalDecisions.CrystalReports.Engine.ObjectFormat (report engine runtime, not served by any registry).
namespace CrystalDecisions.CrystalReports.Engine
{
    public class ObjectFormat
    {
        /// <summary>A suppressed object is left out of exports, prints and the viewer.</summary>
        public bool EnableSuppress { get; set; }
    }
}
