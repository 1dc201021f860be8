/*
 * Turns an invoice file into readable outputs. A .p7m is unwrapped from its CMS signed envelope,
 * raw or Base64, and its XML is written out. Every leaf element of the XML becomes a "path: value"
 * line in a minimal PDF built by hand. The paths written are kept in nomeFileXml and nomeFilePdf,
 * and failures come back as error results.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Turns a downloaded invoice into its readable forms: the XML inside a signed .p7m, and a PDF
    /// that lists the invoice's fields as written in the XML.
    /// </summary>
    public class CStampaPdfFatture
    {
        public string nomeFileXml { get; set; } = "";
        public string nomeFilePdf { get; set; } = "";

        /// <summary>Extracts the signed XML of a .p7m into pCartellaDestinazione ("" = beside it); pSovrascrivi replaces an existing file.</summary>
        public async Task<CEsitoOperazione> convertiP7mToXml(string pPercorsoP7m, string pCartellaDestinazione, bool pSovrascrivi)
        {
            await Task.Yield();
            try
            {
                byte[] dati = File.ReadAllBytes(pPercorsoP7m);
                string testo = Encoding.ASCII.GetString(dati).Trim();
                // A file that is entirely Base64 characters and does not start with "<" is decoded
                // from Base64 first; any other file is decoded as raw bytes.
                if (!testo.StartsWith("<") && testo.All(c => char.IsLetterOrDigit(c) || c == '+' || c == '/' || c == '=' || char.IsWhiteSpace(c)))
                    dati = Convert.FromBase64String(testo);
                var cms = new SignedCms();
                cms.Decode(dati);
                string cartella = string.IsNullOrEmpty(pCartellaDestinazione) ? Path.GetDirectoryName(pPercorsoP7m) : pCartellaDestinazione;
                string nome = Path.GetFileNameWithoutExtension(pPercorsoP7m);
                // "IT01_001.xml.p7m" gives "IT01_001.xml", and "doc.p7m" gives "doc.xml".
                if (!nome.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)) nome += ".xml";
                string destinazione = Path.Combine(cartella, nome);
                if (File.Exists(destinazione) && !pSovrascrivi)
                    return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, "File già presente: " + destinazione);
                File.WriteAllBytes(destinazione, cms.ContentInfo.Content);
                nomeFileXml = destinazione;
                return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "") { datoAggiuntivo = destinazione };
            }
            catch (Exception ex)
            {
                return new CEsitoOperazione().AssegnaEsitoDaEccezione(ex, "convertiP7mToXml " + pPercorsoP7m);
            }
        }

        /// <summary>Writes beside the invoice a PDF with its fields; a .p7m is opened first.</summary>
        public async Task<CEsitoOperazione> ConvertXMLtoPdf(string pPercorsoFile)
        {
            try
            {
                // The given path is replaced by convertiP7mToXml with the extracted file, so the
                // load below reads XML in both cases.
                nomeFileXml = pPercorsoFile;
                if (Path.GetExtension(pPercorsoFile).Equals(".p7m", StringComparison.OrdinalIgnoreCase))
                {
                    CEsitoOperazione esitoP7m = await convertiP7mToXml(pPercorsoFile, "", true);
                    if (!esitoP7m.IsOk) return esitoP7m;
                }
                XDocument doc = XDocument.Load(nomeFileXml);
                var righe = new List<string> { "Fattura elettronica - " + Path.GetFileName(nomeFileXml), "" };
                foreach (XElement e in doc.Descendants().Where(x => !x.HasElements))
                {
                    // Skip(1) drops the root, so <Root><Header><Id>5</Id> gives the line "Header /
                    // Id: 5".
                    string percorso = string.Join(" / ", e.AncestorsAndSelf().Reverse().Skip(1).Select(a => a.Name.LocalName));
                    righe.Add(percorso + ": " + e.Value.Trim());
                }
                nomeFilePdf = Path.ChangeExtension(nomeFileXml, ".pdf");
                File.WriteAllBytes(nomeFilePdf, CreaPdf(righe));
                return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "") { datoAggiuntivo = nomeFilePdf };
            }
            catch (Exception ex)
            {
                return new CEsitoOperazione().AssegnaEsitoDaEccezione(ex, "ConvertXMLtoPdf " + pPercorsoFile);
            }
        }

        /// <summary>
        /// Escapes text for a PDF literal. Parentheses and backslash get a backslash, control
        /// characters become spaces, characters 127 to 255 become three-digit octal escapes (é
        /// becomes \351), and anything above 255 becomes "?".
        /// </summary>
        private static string TestoPdf(string s)
        {
            var sb = new StringBuilder();
            foreach (char c in s)
            {
                if (c == '(' || c == ')' || c == '\\') sb.Append('\\').Append(c);
                else if (c < 32) sb.Append(' ');
                else if (c > 255) sb.Append('?');
                else if (c > 126) sb.Append('\\').Append(Convert.ToString(c, 8).PadLeft(3, '0'));
                else sb.Append(c);
            }
            return sb.ToString();
        }

        /// <summary>A plain PDF 1.4 of A4 pages in Helvetica 9, 70 lines a page.</summary>
        private static byte[] CreaPdf(List<string> pRighe)
        {
            var pagine = new List<List<string>>();
            // Lines are cut to 110 characters and grouped 70 to a page, so 141 lines make pages of
            // 70, 70 and 1.
            for (int i = 0; i < pRighe.Count; i += 70) pagine.Add(pRighe.Skip(i).Take(70).Select(r => r.Length > 110 ? r.Substring(0, 110) : r).ToList());
            // With no lines, one empty page is still written, so the page tree is never empty.
            if (pagine.Count == 0) pagine.Add(new List<string>());
            // Objects 1 to 3 are fixed. Page i is object 4 + 2i and its content stream is 5 + 2i,
            // which lets the Kids list be written before the pages exist.
            var oggetti = new List<string>
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" + string.Join(" ", pagine.Select((p, i) => (4 + i * 2) + " 0 R")) + "] /Count " + pagine.Count + " >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            };
            foreach (var pagina in pagine)
            {
                // Text starts 40 points from the left and 800 from the bottom, and each T* moves
                // down 11 points.
                var flusso = new StringBuilder("BT /F1 9 Tf 11 TL 40 800 Td\n");
                foreach (string riga in pagina) flusso.Append("(").Append(TestoPdf(riga)).Append(") Tj T*\n");
                flusso.Append("ET");
                int numero = oggetti.Count + 1;
                oggetti.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (numero + 1) + " 0 R >>");
                // The stream is plain ASCII after TestoPdf, so its character count is also its
                // byte length.
                oggetti.Add("<< /Length " + flusso.Length + " >>\nstream\n" + flusso + "\nendstream");
            }
            var pdf = new StringBuilder("%PDF-1.4\n");
            var posizioni = new List<int>();
            for (int i = 0; i < oggetti.Count; i++)
            {
                posizioni.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(oggetti[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            // Object 0 is the free-list head. One 10-digit offset per object follows in object
            // order, and startxref points at this table.
            pdf.Append("xref\n0 ").Append(oggetti.Count + 1).Append("\n0000000000 65535 f \n");
            foreach (int p in posizioni) pdf.Append(p.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(oggetti.Count + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            // The offsets above are character counts, and every character written is ASCII, so
            // they are also byte counts.
            return Encoding.GetEncoding(28591).GetBytes(pdf.ToString());
        }
    }
}
