/*
 * Writes any list to a CSV file through reflection. The header and every row use the same public,
 * readable, non-indexed properties in the same order. Values are formatted with the Italian
 * culture and cleaned of separators and line breaks. Any exception becomes an error result.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using CodicePerDLL.Classi.Dati.ImportDati;
using GecoWebScraping.Classi;

namespace CodicePerDLL.Classi.Dati.ImportDati.TracciatiFiles
{
    /// <summary>Writes a list as a CSV file of the import pack: a header of the public property names, then one row each.</summary>
    public static class CGeneratoreCsvImportGeco
    {
        public static CEsitoOperazione GeneraCsvPerGeco<T>(List<T> pLista, string pPercorsoFile, string pSeparatore)
        {
            try
            {
                PropertyInfo[] proprieta = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                    .Where(p => p.CanRead && p.GetIndexParameters().Length == 0)
                    .ToArray();
                var culture = new CultureInfo("it-IT");
                using (var writer = new StreamWriter(pPercorsoFile, false, Encoding.UTF8))
                {
                    writer.WriteLine(string.Join(pSeparatore, proprieta.Select(p => p.Name)));
                    // A null list writes only the header line.
                    foreach (T elemento in pLista ?? new List<T>())
                    {
                        writer.WriteLine(string.Join(pSeparatore, proprieta.Select(p =>
                        {
                            object valore = p.GetValue(elemento);
                            // Formattable values use it-IT, so 1234.5m is written as "1234,5". A
                            // null value becomes "" in the cleaning step.
                            string testo = valore is IFormattable f ? f.ToString(null, culture) : valore?.ToString();
                            return CUtilityImportazione.PulisciTestoPerCsv(testo);
                        })));
                    }
                }
                return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
            }
            catch (Exception ex)
            {
                // An exception thrown while rows are being written leaves the rows already written
                // in the file. The error result names the path.
                return new CEsitoOperazione().AssegnaEsitoDaEccezione(ex, "GeneraCsvPerGeco " + pPercorsoFile);
            }
        }
    }
}
