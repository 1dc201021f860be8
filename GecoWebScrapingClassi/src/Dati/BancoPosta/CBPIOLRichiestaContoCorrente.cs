using System;

namespace GecoWebScraping.Classi
{
    /// <summary>One document to download for one account of a condominium.</summary>
    public class CBPIOLRichiestaContoCorrente
    {
        private readonly CBPIOLRichiestaCondominio _condominio;

        public CBPIOLRichiestaContoCorrente(CBPIOLRichiestaCondominio pCondominio)
        {
            _condominio = pCondominio;
        }

        public string Iban { get; set; } = "";
        public PosteBPIOLTipoDocumento TipoFile { get; set; }
        public DateTime DataInizio { get; set; }
        public DateTime DataFine { get; set; }
        public string FileOutput { get; set; } = "";
        /// <summary>Kind of date the 896 list is filtered by (as the program passes it).</summary>
        public object TipoData { get; set; }

        public CBPIOLRichiestaCondominio GetCondominio()
        {
            return _condominio;
        }
    }
}
