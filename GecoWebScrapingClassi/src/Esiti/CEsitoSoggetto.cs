/*
 * Holds the outcome of one subject within a larger operation. It starts as ok, with no error code
 * and empty texts.
 */
namespace GecoWebScraping.Classi
{
    /// <summary>Result of an operation for one subject (condominium, tax code, file...).</summary>
    public class CEsitoSoggetto
    {
        public string identificativoSoggetto { get; set; } = "";
        public EsitoOperazioneEnum esito { get; set; } = EsitoOperazioneEnum.ok;
        public TipoErroreEnum codiceErrore { get; set; } = TipoErroreEnum.nonDefinito;
        public string descrizione { get; set; } = "";
        public string fileProdotto { get; set; } = "";
        public object datoAggiuntivo { get; set; }

        public override string ToString()
        {
            // The identifier is a prefix only when present: identifier "A1" with description "x"
            // gives "A1: x", and an empty identifier gives just "x".
            return (string.IsNullOrEmpty(identificativoSoggetto) ? "" : identificativoSoggetto + ": ") + descrizione;
        }
    }
}
