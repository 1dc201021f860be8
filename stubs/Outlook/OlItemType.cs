// Stand-in for Microsoft.Office.Interop.Outlook.OlItemType (Outlook interop, not served by any registry).
namespace Microsoft.Office.Interop.Outlook
{
    public enum OlItemType
    {
        olMailItem = 0
    }
}
