namespace GecoWebScraping.Classi
{
    /// <summary>A subject the user works for, and the role the user has for it.</summary>
    public class CSoggettoFiscale
    {
        public string cf_piva { get; set; } = "";
        public AccediCome_Enum accedi_comeEnum { get; set; } = AccediCome_Enum.Incaricato;
    }
}
