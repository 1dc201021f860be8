namespace GecoWebScraping.Classi
{
    /// <summary>Kind of account the program logs in with.</summary>
    public enum TipologiaUtenza_Enum
    {
        Fisconline = 10,
        Entratel = 20,
        SPID = 30,
        BancoPostaOnline = 40,
    }
}
