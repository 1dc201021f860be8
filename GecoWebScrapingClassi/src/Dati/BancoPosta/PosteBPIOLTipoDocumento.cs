namespace GecoWebScraping.Classi
{
    /// <summary>Documents that can be downloaded for a BancoPosta account.</summary>
    public enum PosteBPIOLTipoDocumento
    {
        EstrattoDelConto = 0,
        ListaMovimenti = 1,
        Mod896 = 2,
    }
}
