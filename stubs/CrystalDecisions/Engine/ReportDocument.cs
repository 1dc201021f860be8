// Stand-in for CrystalDecisions.CrystalReports.Engine.ReportDocument (report engine runtime, not served by any registry).
// No layout file is read or rendered. The document keeps what it is given - table data, parameter values, texts of
// its text objects, subreports - and exports, prints and shows a plain listing of it (report name, parameters, texts,
// subreports, then each table's rows). A row that carries a per-recipient tag ("<@@@ ... @@@>") starts a new page
// with the tag on its first line, so that a personal-files split can cut the exported PDF per recipient.
// Typed reports declare their tables, subreports and report objects in their constructor (AddTable, AddSubreport,
// AddTextObject, AddFieldObject, AddBoxObject): that is the stand-in's layout.
using System;
using System.Collections;
using System.ComponentModel;
using System.IO;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDocument : Component
    {
        private string mNome;

        public ReportDocument()
        {
            Database = new Database();
            ReportDefinition = new ReportDefinition();
            Subreports = new Subreports();
            ParameterFields = new ParameterFields();
            PrintOptions = new PrintOptions { PrinterName = "" };
        }

        /// <summary>The subreport's name, or the class name of a main report.</summary>
        public string Name { get { return mNome ?? GetType().Name; } }

        public bool IsSubreport { get; private set; }
        public Database Database { get; private set; }
        public ReportDefinition ReportDefinition { get; private set; }
        public Subreports Subreports { get; private set; }
        public ParameterFields ParameterFields { get; private set; }
        public PrintOptions PrintOptions { get; private set; }

        /// <summary>The subreport of that name; the layout is absent, so any name opens (and keeps) one.</summary>
        public ReportDocument OpenSubreport(string subreportName)
        {
            ReportDocument r = Subreports[subreportName];
            if (r == null) r = AddSubreport(subreportName);
            return r;
        }

        /// <summary>Data for the report's first table (a table named "Table" when none is declared).</summary>
        public void SetDataSource(object val)
        {
            Table t = Database.Tables.Count > 0 ? Database.Tables[0] : Database.Tables["Table"];
            t.SetDataSource(val);
        }

        public void SetParameterValue(string name, object val)
        {
            ParameterField f = ParameterFields[name];
            f.CurrentValues.Clear();
            if (val is ICollection && !(val is string))
                foreach (object v in (ICollection)val) f.CurrentValues.AddValue(v);
            else
                f.CurrentValues.AddValue(val);
        }

        public void SetParameterValue(string name, object val, string subreport)
        {
            OpenSubreport(subreport).SetParameterValue(name, val);
        }

        /// <summary>
        /// Writes the listing to fileName: a PDF for PortableDocFormat, an RTF text for WordForWindows, a CSV
        /// (";"-separated, one block per table) for Excel. A file that cannot be written raises ExportException.
        /// </summary>
        public void ExportToDisk(ExportFormatType formatType, string fileName)
        {
            byte[] dati;
            switch (formatType)
            {
                case ExportFormatType.PortableDocFormat:
                    dati = EsportazionePdf.Crea(this);
                    break;
                case ExportFormatType.WordForWindows:
                    dati = EsportazioneTesto.CreaRtf(this);
                    break;
                case ExportFormatType.Excel:
                    dati = EsportazioneTesto.CreaCsv(this);
                    break;
                default:
                    throw new ExportException("Formato di esportazione non valido.");
            }
            try
            {
                File.WriteAllBytes(fileName, dati);
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is ArgumentException || ex is NotSupportedException)
            {
                throw new ExportException("Impossibile accedere al file di esportazione " + fileName + ". " + ex.Message, ex);
            }
        }

        /// <summary>Prints the listing on PrintOptions.PrinterName (the default printer when empty). Page numbers start at 1; 0 means all.</summary>
        public void PrintToPrinter(int nCopies, bool collated, int startPageN, int endPageN)
        {
            StampaSuStampante.Stampa(this, PrintOptions.PrinterName, nCopies, collated, startPageN, endPageN);
        }

        protected Table AddTable(string name)
        {
            return Database.Tables[name];
        }

        /// <summary>Declares a table of a subreport (opening the subreport).</summary>
        protected Table AddTable(string subreportName, string tableName)
        {
            return OpenSubreport(subreportName).Database.Tables[tableName];
        }

        protected ReportDocument AddSubreport(string name)
        {
            ReportDocument r = new ReportDocument { mNome = name, IsSubreport = true };
            Subreports.Add(r);
            return r;
        }

        protected TextObject AddTextObject(int section, string name, string text)
        {
            TextObject o = new TextObject(name, text);
            ReportDefinition.Sections[section].ReportObjects.Add(o);
            return o;
        }

        protected FieldObject AddFieldObject(int section, string name)
        {
            FieldObject o = new FieldObject(name);
            ReportDefinition.Sections[section].ReportObjects.Add(o);
            return o;
        }

        protected BoxObject AddBoxObject(int section, string name)
        {
            BoxObject o = new BoxObject(name);
            ReportDefinition.Sections[section].ReportObjects.Add(o);
            return o;
        }
    }
}
