namespace GecoWebScraping.Classi
{
    /// <summary>How the browser form logs in.</summary>
    public enum TipoLoginEnum
    {
        Credenziali = 0,
        SPID = 1,
        CNS = 2,
        BancoPostaOnline = 10,
    }
}
