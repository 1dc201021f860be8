namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>An account of the chart of accounts of the import pack (piano_dei_conti.csv).</summary>
    public class CPianoDeiConti
    {
        public string id { get; set; } = "";
        public string id_condominio { get; set; } = "";
        public string codice { get; set; } = "";
        public string descrizione { get; set; } = "";
    }
}
