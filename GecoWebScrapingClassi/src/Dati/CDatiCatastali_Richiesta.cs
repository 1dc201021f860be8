using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>A condominium whose units are to be checked at the cadastre.</summary>
    public class CDatiCatastali_Richiesta
    {
        public object id_condominio { get; set; }
        public string cf_condominio { get; set; } = "";
        public List<CDatiCatastaliUI_Richiesta> listaUI { get; set; } = new List<CDatiCatastaliUI_Richiesta>();
    }
}
