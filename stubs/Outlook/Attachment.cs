// Stand-in for Microsoft.Office.Interop.Outlook.Attachment (Outlook interop, not served by any registry).
namespace Microsoft.Office.Interop.Outlook
{
    public class Attachment
    {
        internal Attachment(string percorso, string nome)
        {
            PathName = percorso;
            DisplayName = nome;
            FileName = System.IO.Path.GetFileName(percorso);
        }

        public string PathName { get; private set; }
        public string FileName { get; private set; }
        public string DisplayName { get; set; }
    }
}
