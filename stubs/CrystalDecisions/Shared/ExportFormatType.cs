// Stand-in for CrystalDecisions.Shared.ExportFormatType (report engine runtime, not served by any registry).
// Only the formats TalleRio names. NoFormat must be 0: the program assigns 0 to mean "no format".
namespace CrystalDecisions.Shared
{
    public enum ExportFormatType
    {
        NoFormat = 0,
        WordForWindows = 3,
        Excel = 4,
        PortableDocFormat = 5
    }
}
