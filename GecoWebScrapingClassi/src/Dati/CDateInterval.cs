/*
 * Holds two settable dates and prints them as a range.
 */
using System;

namespace GecoWebScraping.Classi.Dati
{
    /// <summary>A period of days, both ends included.</summary>
    public class CDateInterval
    {
        public CDateInterval(DateTime pInizio, DateTime pFine)
        {
            Inizio = pInizio;
            Fine = pFine;
        }

        public DateTime Inizio { get; set; }
        public DateTime Fine { get; set; }

        public override string ToString()
        {
            // Time of day is dropped, and each / becomes the current culture's date separator.
            return Inizio.ToString("dd/MM/yyyy") + " - " + Fine.ToString("dd/MM/yyyy");
        }
    }
}
