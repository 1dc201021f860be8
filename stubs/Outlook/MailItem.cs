// Stand-in for Microsoft.Office.Interop.Outlook.MailItem (Outlook interop, not served by any registry).
// Display() writes the message with its attachments as an .eml file instead of opening Outlook.
using System;
using System.IO;
using System.Text;

namespace Microsoft.Office.Interop.Outlook
{
    public class MailItem
    {
        public MailItem()
        {
            Subject = "";
            Body = "";
            To = "";
            Attachments = new Attachments();
        }

        public string Subject { get; set; }
        public string Body { get; set; }
        public string To { get; set; }
        public Attachments Attachments { get; private set; }

        /// <summary>The .eml file written by the last Display() ("" before).</summary>
        public string PercorsoFile { get; private set; } = "";

        /// <summary>Writes the message as an .eml file (see README.md for the folder).</summary>
        public void Display(object Modal = null)
        {
            string cartella = Environment.GetEnvironmentVariable("TALLERIO_OUTLOOK_DIR");
            if (string.IsNullOrEmpty(cartella)) cartella = Path.Combine(Path.GetTempPath(), "TalleRio-Outlook");
            Directory.CreateDirectory(cartella);
            string nome = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") + "_" + NomeValido(Subject) + ".eml";
            string percorso = Path.Combine(cartella, nome);
            File.WriteAllText(percorso, ComponiMessaggio(), Encoding.ASCII);
            PercorsoFile = percorso;
        }

        private static string NomeValido(string s)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in s ?? "")
                sb.Append(Array.IndexOf(Path.GetInvalidFileNameChars(), c) >= 0 ? '_' : c);
            string r = sb.ToString().Trim();
            if (r.Length > 60) r = r.Substring(0, 60);
            return r == "" ? "messaggio" : r;
        }

        private static string Intestazione(string testo)
        {
            return "=?utf-8?B?" + Convert.ToBase64String(Encoding.UTF8.GetBytes(testo ?? "")) + "?=";
        }

        private static string NomeAllegato(string nome)
        {
            foreach (char c in nome ?? "")
                if (c > 126 || c < 32 || c == '"') return Intestazione(nome);
            return nome ?? "";
        }

        private static string Base64ARighe(byte[] dati)
        {
            return Convert.ToBase64String(dati, Base64FormattingOptions.InsertLineBreaks);
        }

        internal string ComponiMessaggio()
        {
            string confine = "----=_Parte_" + Guid.NewGuid().ToString("N");
            StringBuilder sb = new StringBuilder();
            sb.Append("X-Unsent: 1\r\n");
            sb.Append("To: ").Append(To ?? "").Append("\r\n");
            sb.Append("Subject: ").Append(Intestazione(Subject)).Append("\r\n");
            sb.Append("Date: ").Append(DateTime.Now.ToString("ddd, dd MMM yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture))
              .Append(DateTime.Now.ToString("zzz").Replace(":", "")).Append("\r\n");
            sb.Append("MIME-Version: 1.0\r\n");
            sb.Append("Content-Type: multipart/mixed; boundary=\"").Append(confine).Append("\"\r\n\r\n");

            sb.Append("--").Append(confine).Append("\r\n");
            sb.Append("Content-Type: text/plain; charset=utf-8\r\n");
            sb.Append("Content-Transfer-Encoding: base64\r\n\r\n");
            sb.Append(Base64ARighe(Encoding.UTF8.GetBytes(Body ?? ""))).Append("\r\n");

            foreach (Attachment a in Attachments)
            {
                sb.Append("--").Append(confine).Append("\r\n");
                sb.Append("Content-Type: application/octet-stream; name=\"").Append(NomeAllegato(a.DisplayName)).Append("\"\r\n");
                sb.Append("Content-Transfer-Encoding: base64\r\n");
                sb.Append("Content-Disposition: attachment; filename=\"").Append(NomeAllegato(a.DisplayName)).Append("\"\r\n\r\n");
                sb.Append(Base64ARighe(File.ReadAllBytes(a.PathName))).Append("\r\n");
            }
            sb.Append("--").Append(confine).Append("--\r\n");
            return sb.ToString();
        }
    }
}
