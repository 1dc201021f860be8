// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// the Word export (the listing as RTF text) and the Excel export (CSV, ";"-separated, every column of every table).
using System.Collections.Generic;
using System.Text;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal static class EsportazioneTesto
    {
        /// <summary>
        /// Crystal Reports' Word export reproduces the designed layout; here the listing becomes
        /// RTF text in Arial at 9 points, with headings in bold and a page break before each tag.
        /// </summary>
        public static byte[] CreaRtf(ReportDocument documento)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(@"{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\fs18 ");
            foreach (RigaStampa r in ComposizioneReport.Componi(documento))
            {
                if (r.Tipo == TipoRiga.NuovaPagina) { sb.Append(@"\page "); continue; }
                string testo = new string(' ', r.Livello * 2) + r.Testo;
                if (r.Tipo == TipoRiga.Titolo || r.Tipo == TipoRiga.Intestazione) sb.Append(@"{\b ").Append(Rtf(testo)).Append("}");
                else sb.Append(Rtf(testo));
                sb.Append(@"\par ").Append("\r\n");
            }
            sb.Append("}");
            return Encoding.ASCII.GetBytes(sb.ToString());
        }

        private static string Rtf(string s)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in s)
            {
                if (c == '\\' || c == '{' || c == '}') sb.Append('\\').Append(c);
                else if (c == '\n') sb.Append(@"\line ");
                else if (c == '\r') continue;
                else if (c > 127) sb.Append(@"\u").Append((int)(short)c).Append('?');
                else sb.Append(c);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Crystal Reports' Excel export produces an Excel workbook of the report; this stub gives
        /// delimited text instead.
        /// </summary>
        public static byte[] CreaCsv(ReportDocument documento)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(Csv(documento.Name)).Append("\r\n");
            foreach (ParameterField f in documento.ParameterFields)
                if (f.HasCurrentValue) sb.Append(Csv(f.Name)).Append(';').Append(Csv(System.Convert.ToString(f.CurrentValues[0].Value))).Append("\r\n");
            Tabelle(documento, sb);
            if (!documento.IsSubreport)
                foreach (ReportDocument sub in documento.Subreports) Tabelle(sub, sb);
            return new UTF8Encoding(true).GetBytes(sb.ToString());
        }

        private static void Tabelle(ReportDocument doc, StringBuilder sb)
        {
            foreach (Table t in doc.Database.Tables)
            {
                List<List<CampoDati>> righe = LetturaDati.Righe(t.DataSource);
                sb.Append("\r\n").Append(Csv((doc.IsSubreport ? doc.Name + " - " : "") + t.Name)).Append("\r\n");
                List<string> colonne = new List<string>();
                foreach (List<CampoDati> r in righe)
                    foreach (CampoDati c in r)
                        if (!colonne.Contains(c.Nome)) colonne.Add(c.Nome);
                sb.Append(string.Join(";", colonne.ConvertAll(Csv))).Append("\r\n");
                foreach (List<CampoDati> r in righe)
                {
                    List<string> valori = new List<string>();
                    foreach (string col in colonne)
                    {
                        CampoDati campo = r.Find(c => c.Nome == col);
                        valori.Add(Csv(campo == null ? "" : campo.Valore));
                    }
                    sb.Append(string.Join(";", valori)).Append("\r\n");
                }
            }
        }

        private static string Csv(string s)
        {
            if (s == null) return "";
            if (s.IndexOfAny(new[] { ';', '"', '\r', '\n' }) < 0) return s;
            return "\"" + s.Replace("\"", "\"\"") + "\"";
        }
    }
}
