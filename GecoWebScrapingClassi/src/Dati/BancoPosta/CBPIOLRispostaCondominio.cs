/*
 * Result side of a download: one condominium's code and description with the account documents
 * obtained, in a list that starts empty.
 */
using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>The documents downloaded for a condominium.</summary>
    public class CBPIOLRispostaCondominio
    {
        public string CodiceAzienda { get; set; } = "";
        public string Descrizione { get; set; } = "";
        public List<CBPIOLRispostaContoCorrente> ContiCorrenti { get; } = new List<CBPIOLRispostaContoCorrente>();
    }
}
