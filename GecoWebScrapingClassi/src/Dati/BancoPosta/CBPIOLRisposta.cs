using System.Collections.Generic;

namespace GecoWebScraping.Classi
{
    /// <summary>What a BancoPosta download produced, per condominium.</summary>
    public class CBPIOLRisposta
    {
        public List<CBPIOLRispostaCondominio> Condomini { get; } = new List<CBPIOLRispostaCondominio>();
    }
}
