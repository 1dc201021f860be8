using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using GecoWebScraping.Classi;

namespace CodicePerDLL.Classi.Dati.ImportDati
{
    /// <summary>Helpers of the import towards the program's CSV pack.</summary>
    public static class CUtilityImportazione
    {
        /// <summary>Zips the folder's files into pFileZip (replaced when pSovrascrivi).</summary>
        public static CEsitoOperazione CreaZipDaCartella(string pCartella, string pFileZip, bool pSovrascrivi)
        {
            try
            {
                if (File.Exists(pFileZip))
                {
                    if (!pSovrascrivi)
                        return new CEsitoOperazione(EsitoOperazioneEnum.errore, TipoErroreEnum.nonDefinito, $"Il file {pFileZip} esiste già");
                    File.Delete(pFileZip);
                }
                ZipFile.CreateFromDirectory(pCartella, pFileZip, CompressionLevel.Optimal, false);
                return new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, pFileZip);
            }
            catch (Exception ex)
            {
                return new CEsitoOperazione().AssegnaEsitoDaEccezione(ex, "CreaZipDaCartella");
            }
        }

        /// <summary>Text fit for a ";"-separated field: no separator, no line breaks, trimmed; null becomes "".</summary>
        public static string PulisciTestoPerCsv(string pTesto)
        {
            if (pTesto == null) return "";
            return pTesto.Replace(";", ",").Replace("\r", " ").Replace("\n", " ").Trim();
        }

        /// <summary>
        /// Rounds the values to pDecimali decimals so that they add up exactly to pTotale: the
        /// difference left by rounding is handed out one unit of the last decimal at a time to the
        /// values with the largest remainders. The order of the list is kept.
        /// </summary>
        public static List<decimal> DistribuisciDifferenza(List<decimal> pValori, decimal pTotale, int pDecimali)
        {
            decimal unita = 1m;
            for (int i = 0; i < pDecimali; i++) unita /= 10m;
            var arrotondati = pValori.Select(v => Math.Floor(v / unita) * unita).ToList();
            decimal differenza = pTotale - arrotondati.Sum();
            int passi = (int)Math.Round(differenza / unita);
            var ordine = Enumerable.Range(0, pValori.Count)
                .OrderByDescending(i => pValori[i] - arrotondati[i])
                .ThenBy(i => i)
                .ToList();
            for (int k = 0; ordine.Count > 0 && k < Math.Abs(passi); k++)
                arrotondati[ordine[k % ordine.Count]] += passi > 0 ? unita : -unita;
            return arrotondati;
        }

        /// <summary>Copies every readable, writable public property that is not null in the source onto the target.</summary>
        public static void AggiornaOggettoConReflection<T>(T pDestinazione, T pOrigine)
        {
            foreach (PropertyInfo p in typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (!p.CanRead || !p.CanWrite || p.GetIndexParameters().Length > 0) continue;
                object valore = p.GetValue(pOrigine);
                if (valore != null) p.SetValue(pDestinazione, valore);
            }
        }
    }
}
