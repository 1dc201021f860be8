/*
 * Builds a BancoPosta download request as a list of condominiums, each added through
 * AggiungiCondominio and then filled with its accounts.
 */
using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>A BancoPosta download request: the condominiums and their accounts' documents.</summary>
    public class CBPIOLRichiesta
    {
        public List<CBPIOLRichiestaCondominio> Condomini { get; } = new List<CBPIOLRichiestaCondominio>();

        /// <summary>
        /// Appends a new entry and returns it so accounts can be added to it; a repeated code just
        /// adds another entry.
        /// </summary>
        public CBPIOLRichiestaCondominio AggiungiCondominio(string pCodiceAzienda, string pCodiceFiscale, string pDescrizione)
        {
            var condominio = new CBPIOLRichiestaCondominio { CodiceAzienda = pCodiceAzienda, CodiceFiscale = pCodiceFiscale, Descrizione = pDescrizione };
            Condomini.Add(condominio);
            return condominio;
        }
    }
}
