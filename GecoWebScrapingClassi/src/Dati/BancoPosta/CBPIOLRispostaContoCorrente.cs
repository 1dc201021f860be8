namespace GecoWebScraping.Classi
{
    /// <summary>A document downloaded for an account.</summary>
    public class CBPIOLRispostaContoCorrente
    {
        public string Iban { get; set; } = "";
        public PosteBPIOLTipoDocumento TipoFile { get; set; }
        public string FileOutput { get; set; } = "";
    }
}
