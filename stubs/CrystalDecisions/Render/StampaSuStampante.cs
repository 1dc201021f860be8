// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// PrintToPrinter draws the same pages as the PDF export through System.Drawing.Printing.
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal static class StampaSuStampante
    {
        public static void Stampa(ReportDocument documento, string stampante, int copie, bool fascicola, int daPagina, int aPagina)
        {
            List<List<ElementoPagina>> tutte = EsportazionePdf.Impagina(documento);
            List<List<ElementoPagina>> pagine = new List<List<ElementoPagina>>();
            for (int i = 0; i < tutte.Count; i++)
            {
                int n = i + 1;
                if ((daPagina <= 0 || n >= daPagina) && (aPagina <= 0 || n <= aPagina)) pagine.Add(tutte[i]);
            }
            int indice = 0;
            using (PrintDocument pd = new PrintDocument())
            {
                pd.DocumentName = documento.Name;
                pd.PrintController = new StandardPrintController();
                if (!string.IsNullOrEmpty(stampante)) pd.PrinterSettings.PrinterName = stampante;
                pd.PrinterSettings.Copies = (short)(copie < 1 ? 1 : copie);
                pd.PrinterSettings.Collate = fascicola;
                pd.PrintPage += (s, e) =>
                {
                    e.Graphics.PageUnit = GraphicsUnit.Point;
                    if (indice < pagine.Count)
                        foreach (ElementoPagina el in pagine[indice])
                            using (Font f = new Font(FontFamily.GenericSansSerif, (float)el.Dimensione, el.Grassetto ? FontStyle.Bold : FontStyle.Regular, GraphicsUnit.Point))
                                e.Graphics.DrawString(el.Testo, f, Brushes.Black, (float)el.X, (float)el.Y);
                    indice++;
                    e.HasMorePages = indice < pagine.Count;
                };
                pd.Print();
            }
        }
    }
}
