namespace GecoWebScraping.Classi
{
    /// <summary>A holder of a unit as the cadastre lists it.</summary>
    public class CRigaTabellaCatasto
    {
        public string codice_fiscale { get; set; } = "";
        public string cognome { get; set; } = "";
        public string nome { get; set; } = "";
    }
}
