// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// reads the rows of a table's data source (IEnumerable of objects, DataTable, DataSet). The columns of an object are
// its public properties and fields of simple types (text, numbers, dates, booleans, enums, images as bytes);
// properties of other types are not read, so no getter with side effects runs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Reflection;
using System.Text.RegularExpressions;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal static class LetturaDati
    {
        /// <summary>The per-recipient tag that a report prints on each personal document.</summary>
        public static readonly Regex RegexTag = new Regex(@"<@@@.*?@@@>", RegexOptions.Singleline);

        public static List<List<CampoDati>> Righe(object sorgente)
        {
            List<List<CampoDati>> r = new List<List<CampoDati>>();
            if (sorgente == null) return r;
            foreach (object elemento in Elementi(sorgente)) r.Add(Campi(elemento));
            return r;
        }

        private static IEnumerable Elementi(object sorgente)
        {
            if (sorgente is DataSet)
            {
                DataSet ds = (DataSet)sorgente;
                return ds.Tables.Count > 0 ? (IEnumerable)ds.Tables[0].Rows : new object[0];
            }
            if (sorgente is DataTable) return ((DataTable)sorgente).Rows;
            if (sorgente is IEnumerable && !(sorgente is string)) return (IEnumerable)sorgente;
            return new[] { sorgente };
        }

        private static List<CampoDati> Campi(object elemento)
        {
            List<CampoDati> campi = new List<CampoDati>();
            if (elemento == null) return campi;
            if (elemento is DataRow)
            {
                DataRow dr = (DataRow)elemento;
                foreach (DataColumn c in dr.Table.Columns) Aggiungi(campi, c.ColumnName, dr[c]);
                return campi;
            }
            if (elemento is IDictionary)
            {
                foreach (DictionaryEntry de in (IDictionary)elemento) Aggiungi(campi, Convert.ToString(de.Key), de.Value);
                return campi;
            }
            Type t = elemento.GetType();
            if (IsSemplice(t))
            {
                Aggiungi(campi, "Valore", elemento);
                return campi;
            }
            foreach (PropertyInfo p in t.GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (!p.CanRead || p.GetIndexParameters().Length > 0 || !IsSemplice(p.PropertyType)) continue;
                object v;
                try { v = p.GetValue(elemento, null); }
                catch (Exception) { continue; }
                Aggiungi(campi, p.Name, v);
            }
            foreach (FieldInfo f in t.GetFields(BindingFlags.Public | BindingFlags.Instance))
            {
                if (!IsSemplice(f.FieldType)) continue;
                Aggiungi(campi, f.Name, f.GetValue(elemento));
            }
            return campi;
        }

        private static bool IsSemplice(Type t)
        {
            Type u = Nullable.GetUnderlyingType(t) ?? t;
            return u.IsPrimitive || u.IsEnum || u == typeof(string) || u == typeof(decimal) || u == typeof(DateTime)
                || u == typeof(Guid) || u == typeof(byte[]) || u == typeof(object);
        }

        private static void Aggiungi(List<CampoDati> campi, string nome, object v)
        {
            bool vuoto;
            string testo = Formatta(v, out vuoto);
            if (testo == null) return;
            campi.Add(new CampoDati(nome, testo, vuoto));
        }

        /// <summary>Text of a value; null for a value of no simple type (an object held in an Object column).</summary>
        private static string Formatta(object v, out bool vuoto)
        {
            vuoto = true;
            if (v == null || v is DBNull) return "";
            CultureInfo c = CultureInfo.CurrentCulture;
            if (v is string)
            {
                string s = (string)v;
                vuoto = s.Trim().Length == 0;
                return s;
            }
            if (v is DateTime)
            {
                DateTime d = (DateTime)v;
                if (d == DateTime.MinValue) return "";
                vuoto = false;
                return d.TimeOfDay == TimeSpan.Zero ? d.ToString("d", c) : d.ToString("g", c);
            }
            if (v is bool)
            {
                vuoto = !(bool)v;
                // Crystal Reports shows a boolean field as True or False by default; this listing
                // writes Sì or No.
                return (bool)v ? "Sì" : "No";
            }
            if (v is byte[])
            {
                int n = ((byte[])v).Length;
                vuoto = n == 0;
                // Crystal Reports can draw a byte-array field as a picture; here it is only a text
                // giving its length in bytes.
                return "[immagine, " + n + " byte]";
            }
            if (v is decimal || v is double || v is float)
            {
                double x = Convert.ToDouble(v, c);
                vuoto = x == 0;
                return ((IFormattable)v).ToString("#,##0.00###", c);
            }
            if (v is Enum || v is Guid)
            {
                vuoto = false;
                return v.ToString();
            }
            if (v.GetType().IsPrimitive)
            {
                vuoto = Convert.ToDouble(v, c) == 0;
                return Convert.ToString(v, c);
            }
            return null;
        }
    }
}
