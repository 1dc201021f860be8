/*
 * Lets a caller read the extra datum of an operation result as T. The static factories build the
 * usual error and success results with that datum already set.
 */
namespace GecoWebScraping.Classi
{
    /// <summary>Result carrying a typed datum.</summary>
    public class CEsitoOperazione<T> : CEsitoOperazione
    {
        public CEsitoOperazione()
        {
        }

        public CEsitoOperazione(EsitoOperazioneEnum pEsito, TipoErroreEnum pCodiceErrore, string pDescrizione) : base(pEsito, pCodiceErrore, pDescrizione)
        {
        }

        /// <summary>
        /// Hides the base datum. Reading it gives default(T) when the stored object is null or of
        /// another type, so a value stored through the base is only visible here if it is a T.
        /// </summary>
        public new T datoAggiuntivo
        {
            get => base.datoAggiuntivo is T valore ? valore : default(T);
            set => base.datoAggiuntivo = value;
        }

        public static CEsitoOperazione<T> CreaEsitoErrore(string pDescrizione)
        {
            return new CEsitoOperazione<T>(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, pDescrizione);
        }

        public static CEsitoOperazione<T> CreaEsitoOK(T pDato)
        {
            return new CEsitoOperazione<T>(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "") { datoAggiuntivo = pDato };
        }
    }
}
