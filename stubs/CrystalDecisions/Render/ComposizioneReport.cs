// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// builds the plain listing of a document that replaces its layout: name, parameters, texts of the report objects,
// subreports, then each table with its rows. A row holding a per-recipient tag starts a new page whose first line
// is the tag alone; the tag is not repeated in the row.
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal static class ComposizioneReport
    {
        public static List<RigaStampa> Componi(ReportDocument documento)
        {
            List<RigaStampa> righe = new List<RigaStampa>();
            Aggiungi(documento, righe, 0);
            return righe;
        }

        private static void Aggiungi(ReportDocument doc, List<RigaStampa> righe, int livello)
        {
            if (livello == 0)
                righe.Add(new RigaStampa(TipoRiga.Titolo, doc.Name, 0));
            else
                righe.Add(new RigaStampa(TipoRiga.Intestazione, "Sottoreport " + doc.Name, livello));

            // Crystal Reports prints a parameter only where the layout places it; here every
            // parameter with a current value is listed, with several values joined by commas.
            foreach (ParameterField f in doc.ParameterFields)
            {
                if (!f.HasCurrentValue) continue;
                List<string> valori = new List<string>();
                foreach (ParameterDiscreteValue v in f.CurrentValues)
                    valori.Add(v.Value == null ? "" : System.Convert.ToString(v.Value, CultureInfo.CurrentCulture));
                righe.Add(new RigaStampa(TipoRiga.Testo, f.Name + " = " + string.Join(", ", valori), livello + 1));
            }

            foreach (Section s in doc.ReportDefinition.Sections)
                foreach (ReportObject o in s.ReportObjects)
                {
                    if (o.ObjectFormat.EnableSuppress) continue;
                    TextObject t = o as TextObject;
                    if (t != null && t.Text.Trim().Length > 0)
                        righe.Add(new RigaStampa(TipoRiga.Testo, t.Name + ": " + t.Text, livello + 1));
                }

            // Subreports come before the main report's tables here, whereas Crystal Reports prints
            // each one inside the section that holds it.
            if (!doc.IsSubreport)
                foreach (ReportDocument sub in doc.Subreports) Aggiungi(sub, righe, livello + 1);

            foreach (Table tab in doc.Database.Tables)
            {
                List<List<CampoDati>> dati = LetturaDati.Righe(tab.DataSource);
                righe.Add(new RigaStampa(TipoRiga.Intestazione, "Tabella " + tab.Name + " (" + dati.Count + " righe)", livello + 1));
                int n = 0;
                foreach (List<CampoDati> riga in dati)
                {
                    n++;
                    StringBuilder sb = new StringBuilder();
                    List<string> tags = new List<string>();
                    foreach (CampoDati c in riga)
                    {
                        string valore = c.Valore;
                        foreach (System.Text.RegularExpressions.Match m in LetturaDati.RegexTag.Matches(valore))
                        {
                            tags.Add(m.Value);
                            valore = valore.Replace(m.Value, "");
                        }
                        if (c.Vuoto || valore.Trim().Length == 0) continue;
                        if (sb.Length > 0) sb.Append(" | ");
                        sb.Append(c.Nome).Append(": ").Append(valore.Trim().Replace("\r\n", " / ").Replace("\n", " / ").Replace("\r", " / "));
                    }
                    if (tags.Count > 0)
                    {
                        righe.Add(new RigaStampa(TipoRiga.NuovaPagina, "", 0));
                        foreach (string tag in tags) righe.Add(new RigaStampa(TipoRiga.Tag, tag, 0));
                    }
                    righe.Add(new RigaStampa(TipoRiga.Testo, n + ". " + sb, livello + 2));
                }
            }
        }

        /// <summary>The listing as plain text, pages separated by a rule (for the viewer).</summary>
        public static string Testo(ReportDocument documento)
        {
            StringBuilder sb = new StringBuilder();
            int pagina = 1;
            sb.AppendLine("---- Pagina 1 ----");
            foreach (RigaStampa r in Componi(documento))
            {
                if (r.Tipo == TipoRiga.NuovaPagina)
                {
                    pagina++;
                    sb.AppendLine().AppendLine("---- Pagina " + pagina + " ----");
                    continue;
                }
                string rientro = new string(' ', r.Livello * 2);
                if (r.Tipo == TipoRiga.Titolo) sb.AppendLine(r.Testo.ToUpper(CultureInfo.CurrentCulture));
                else if (r.Tipo == TipoRiga.Intestazione) sb.AppendLine().AppendLine(rientro + r.Testo);
                else sb.AppendLine(rientro + r.Testo);
            }
            return sb.ToString();
        }
    }
}
