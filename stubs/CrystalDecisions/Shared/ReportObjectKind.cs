// Stand-in for CrystalDecisions.Shared.ReportObjectKind (report engine runtime, not served by any registry).
namespace CrystalDecisions.Shared
{
    public enum ReportObjectKind
    {
        FieldObject = 1,
        TextObject = 2,
        BoxObject = 4
    }
}
