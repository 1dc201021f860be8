// Stand-in for Microsoft.Office.Interop.Outlook.Application (Outlook interop, not served by any registry).
// Creates mail items; nothing is started or sent.
using System;

namespace Microsoft.Office.Interop.Outlook
{
    public class Application
    {
        /// <summary>A new item of the given type (only mail items exist here).</summary>
        public object CreateItem(OlItemType ItemType)
        {
            if (ItemType != OlItemType.olMailItem)
                throw new ArgumentException("Tipo di elemento non gestito: " + ItemType);
            return new MailItem();
        }
    }
}
