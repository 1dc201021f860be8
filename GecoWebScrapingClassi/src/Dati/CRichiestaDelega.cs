namespace GecoWebScraping.Classi.Dati
{
    /// <summary>A request of delegation to the tax drawer of a condominium, made by its administrator.</summary>
    public class CRichiestaDelega
    {
        public string CodiceFiscaleCondominio { get; set; } = "";
        public string CodiceFiscaleAmministratore { get; set; } = "";
    }
}
