/*
 * nonDefinito is 0, so an unset value reads as undefined, and every later member is one more than
 * the member before it.
 */
namespace GecoWebScraping.Classi
{
    /// <summary>Kind of problem behind a result (values named by the library and by its callers).</summary>
    public enum TipoErroreEnum
    {
        nonDefinito = 0,
        /// <summary>
        /// Inserting a member anywhere above the end shifts every value after it, which changes any
        /// number that was stored or compared as a raw integer.
        /// </summary>
        erroreparametriLogin,
        erroreImprevisto,
        erroreNavigazioneSitoAdE,
        adesioneFattureNonEffettuata,
        adesioneFattureInElaborazioneAde,
        adesioneFattureEffettuata,
        licenzaCondominioNonPresente,
        operazioneAnnullata,
        nonEsistonoIncaricati,
        soggettoNonCollegato,
        erroreMancaPin,
        NessunCodiceSDIAssociato,
        CodiceSDIAssociatoNonCoerente,
        VerificaDatiCatastali_UI_SubalternoNonEsistente,
        VerificaDatiCatastali_UI_SubalternoPresenteMaNonACFPIndicato,
        VerificaDatiCatastali_Condominio_NonEsistente,
        VerificaDatiCatastali_UI_NonEsistente,
    }
}
