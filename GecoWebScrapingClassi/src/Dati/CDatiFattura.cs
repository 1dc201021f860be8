namespace GecoWebScraping.Classi.Dati
{
    /// <summary>An invoice downloaded from the portal: the row of the list, the files and the data read from the XML.</summary>
    public class CDatiFattura
    {
        public string CodiceSoggettoFiscale { get; set; } = "";
        public string TipoFattura { get; set; } = "";
        public string TipoDocumento { get; set; } = "";
        public string NumeroFattura { get; set; } = "";
        public string DataEmissione { get; set; } = "";
        public string IdentificativoFornitore { get; set; } = "";
        public string NomeFornitore { get; set; } = "";
        public string Imponibile { get; set; } = "";
        public string Imposta { get; set; } = "";
        public string FattureConsegnate { get; set; } = "";
        public string SdiFile { get; set; } = "";
        public string NomeCliente { get; set; } = "";
        public string PercorsoFileXmlScaricato { get; set; } = "";
        public string PercorsoFilePdfScaricato { get; set; } = "";
        public CDatiFatturaADE datiFatturaADE { get; set; }
    }
}
