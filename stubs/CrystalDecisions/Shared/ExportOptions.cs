// Stand-in for CrystalDecisions.Shared.ExportOptions (report engine runtime, not served by any registry).
// TalleRio only names the type (in a ToolboxBitmap attribute); it carries the format of an export.
namespace CrystalDecisions.Shared
{
    public class ExportOptions
    {
        public ExportFormatType ExportFormatType { get; set; }
    }
}
