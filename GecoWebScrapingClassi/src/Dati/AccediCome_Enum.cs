namespace GecoWebScraping.Classi
{
    /// <summary>Role the user has for a subject on the portal.</summary>
    public enum AccediCome_Enum
    {
        Incaricato,
        Delegato,
        MeStesso,
        Intermediario,
    }
}
