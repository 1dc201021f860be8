// Stand-in for Microsoft.Office.Interop.Outlook.Attachments (Outlook interop, not served by any registry).
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace Microsoft.Office.Interop.Outlook
{
    public class Attachments : IEnumerable
    {
        private readonly List<Attachment> mAllegati = new List<Attachment>();

        public int Count { get { return mAllegati.Count; } }

        /// <summary>Attaches the file at path Source (read when the message is written).</summary>
        public Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null)
        {
            string percorso = System.Convert.ToString(Source);
            if (!File.Exists(percorso)) throw new FileNotFoundException("Allegato non trovato", percorso);
            Attachment a = new Attachment(percorso, DisplayName == null ? Path.GetFileName(percorso) : System.Convert.ToString(DisplayName));
            mAllegati.Add(a);
            return a;
        }

        public IEnumerator GetEnumerator() { return mAllegati.GetEnumerator(); }
    }
}
