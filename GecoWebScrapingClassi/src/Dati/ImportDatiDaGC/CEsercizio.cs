namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>A financial year of the import pack (esercizi.csv); dates as dd/MM/yyyy.</summary>
    public class CEsercizio
    {
        public string id { get; set; } = "";
        public string id_condominio { get; set; } = "";
        public string TipoEs { get; set; } = "";
        public string NomeBreve { get; set; } = "";
        public string NomeEsteso { get; set; } = "";
        public string DataInizio { get; set; } = "";
        public string DataFine { get; set; } = "";
    }
}
