namespace GecoWebScraping.Classi
{
    /// <summary>Outcome of an operation or of one subject of it (callers compare ok with 10).</summary>
    public enum EsitoOperazioneEnum
    {
        ok = 10,
        /// <summary>Name the program's callers use for a completed (ok) outcome.</summary>
        Completata = ok,
        avviso = 20,
        errore = 30,
    }
}
