// Stand-in for CrystalDecisions.CrystalReports.Engine.Border (report engine runtime, not served by any registry).
using System.Drawing;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class Border
    {
        public Border() { BackgroundColor = Color.Transparent; BorderColor = Color.Black; }
        public Color BackgroundColor { get; set; }
        public Color BorderColor { get; set; }
        public bool HasDropShadow { get; set; }
    }
}
