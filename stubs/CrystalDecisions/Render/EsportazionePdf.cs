// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// writes the listing as a PDF with PDFsharp; each page ends with the report name and the page number.
using System.Collections.Generic;
using System.IO;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal static class EsportazionePdf
    {
        public static byte[] Crea(ReportDocument documento)
        {
            RisolutoreFont.Registra();
            using (PdfDocument pdf = new PdfDocument())
            {
                pdf.Info.Title = documento.Name;
                pdf.Info.Creator = "TalleRio";
                List<List<ElementoPagina>> pagine = Impagina(documento);
                int n = 0;
                foreach (List<ElementoPagina> elementi in pagine)
                {
                    n++;
                    PdfPage pagina = pdf.AddPage();
                    pagina.Width = XUnit.FromPoint(Impaginazione.Larghezza);
                    pagina.Height = XUnit.FromPoint(Impaginazione.Altezza);
                    using (XGraphics gfx = XGraphics.FromPdfPage(pagina))
                    {
                        foreach (ElementoPagina e in elementi)
                            gfx.DrawString(e.Testo, Font(e.Dimensione, e.Grassetto), XBrushes.Black, e.X, e.Y, XStringFormats.TopLeft);
                        // Crystal Reports prints only the page footer the report designs; this
                        // stub adds its own footer line on every page.
                        gfx.DrawString(documento.Name + " - pagina " + n + " di " + pagine.Count, Font(7, false), XBrushes.Gray,
                            Impaginazione.Margine, Impaginazione.Altezza - Impaginazione.Margine, XStringFormats.TopLeft);
                    }
                }
                using (MemoryStream ms = new MemoryStream())
                {
                    pdf.Save(ms, false);
                    return ms.ToArray();
                }
            }
        }

        /// <summary>Pages of the listing, measured with the PDF font.</summary>
        public static List<List<ElementoPagina>> Impagina(ReportDocument documento)
        {
            RisolutoreFont.Registra();
            using (PdfDocument prova = new PdfDocument())
            {
                PdfPage p = prova.AddPage();
                using (XGraphics gfx = XGraphics.FromPdfPage(p))
                {
                    return Impaginazione.Impagina(ComposizioneReport.Componi(documento),
                        (testo, dim, grassetto) => gfx.MeasureString(testo, Font(dim, grassetto)).Width);
                }
            }
        }

        private static readonly Dictionary<string, XFont> mFont = new Dictionary<string, XFont>();

        private static XFont Font(double dimensione, bool grassetto)
        {
            string k = dimensione + (grassetto ? "G" : "R");
            lock (mFont)
            {
                XFont f;
                if (!mFont.TryGetValue(k, out f))
                {
                    f = new XFont(RisolutoreFont.Famiglia, dimensione, grassetto ? XFontStyleEx.Bold : XFontStyleEx.Regular);
                    mFont[k] = f;
                }
                return f;
            }
        }
    }
}
