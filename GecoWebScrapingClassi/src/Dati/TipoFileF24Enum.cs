namespace GecoWebScraping.Classi
{
    /// <summary>Which list of the tax drawer to download.</summary>
    public enum TipoFileF24Enum
    {
        /// <summary>F24 payments.</summary>
        VersamentiCassettoFiscale = 0,
        /// <summary>Payments together with the balances of tax credits.</summary>
        SaldiEstrail = 1,
    }
}
