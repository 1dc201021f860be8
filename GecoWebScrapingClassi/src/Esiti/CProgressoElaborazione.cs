namespace GecoWebScraping.Classi
{
    /// <summary>Progress report sent through IProgress while a job runs.</summary>
    public class CProgressoElaborazione
    {
        public int NumeroElemento { get; set; }
        public int TotaleElementi { get; set; }
        public int PercentualeAvanzamento { get; set; }
        public string MessaggioPersonalizzato { get; set; } = "";
        public object OggettoElaborato { get; set; }
    }
}
