namespace GecoWebScraping.Classi.Dati.ImportDatiDaGC
{
    /// <summary>Kind of file the import reads.</summary>
    public enum OrigineDatiImportDatiGecoEnum
    {
        NonDefinito,
        DaFileCLPC,
        DaFileMrDoc,
    }
}
