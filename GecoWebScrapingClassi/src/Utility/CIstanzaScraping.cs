using System;
using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>Settings shared by every run of the library.</summary>
    public static class CIstanzaScraping
    {
        public static bool modalitaDebug { get; set; } = false;

        /// <summary>SDI codes whose invoices are skipped when escludiSDITMax is on.</summary>
        public static List<string> ElencoSDITMax { get; set; } = new List<string>();

        /// <summary>
        /// Address that stands for the tax agency's hosts (e.g. http://127.0.0.1:8080 for a local
        /// stand-in); empty = the real hosts.
        /// </summary>
        public static string IndirizzoPortaleAdE { get; set; } = "";

        /// <summary>Address that stands for BancoPosta's hosts; empty = the real hosts.</summary>
        public static string IndirizzoPortaleBancoPosta { get; set; } = "";

        public const string DominioAdE = "agenziaentrate.gov.it";
        public const string DominioBancoPosta = "poste.it";

        public static long GetUnixTime()
        {
            return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        }

        /// <summary>The address a request for pIndirizzo really goes to.</summary>
        public static Uri IndirizzoEffettivo(Uri pIndirizzo)
        {
            string locale = pIndirizzo.Host.EndsWith(DominioAdE, StringComparison.OrdinalIgnoreCase) ? IndirizzoPortaleAdE
                : pIndirizzo.Host.EndsWith(DominioBancoPosta, StringComparison.OrdinalIgnoreCase) ? IndirizzoPortaleBancoPosta : "";
            if (string.IsNullOrEmpty(locale))
                return pIndirizzo;
            return new Uri(locale.TrimEnd('/') + pIndirizzo.PathAndQuery);
        }
    }
}
