/*
 * Maps each AccediCome_Enum value to a display string: three labels equal their member names,
 * MeStesso gains a space, and any value outside the four cases falls back to the enum's ToString.
 */
namespace GecoWebScraping.Classi
{
    public static class AccediComeEstensioni
    {
        /// <summary>The role as the portal's change-of-user page names it.</summary>
        public static string DescrizioneAccediCome(this AccediCome_Enum pValore)
        {
            switch (pValore)
            {
                case AccediCome_Enum.Incaricato: return "Incaricato";
                case AccediCome_Enum.Delegato: return "Delegato";
                case AccediCome_Enum.MeStesso: return "Me stesso";
                case AccediCome_Enum.Intermediario: return "Intermediario";
                default: return pValore.ToString();
            }
        }
    }
}
