namespace GecoWebScraping.Classi
{
    /// <summary>Default credentials (Base64) for the internal CAF use; none are shipped.</summary>
    public static class CDefaultUserData
    {
        public static string UserName { get; set; } = "";
        public static string Password { get; set; } = "";
        public static string CodPin { get; set; } = "";
        public static string COD_SEG { get; set; } = "";
    }
}
