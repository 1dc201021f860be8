namespace GecoWebScraping.Classi
{
    /// <summary>Credentials for the portal (Entratel/Fisconline user, password, PIN, intermediary secret code).</summary>
    public class CDatiLogin
    {
        public string UserName { get; set; } = "";
        public string Password { get; set; } = "";
        public string CodicePin { get; set; } = "";
        public string CodiceSegreto { get; set; } = "";
    }
}
