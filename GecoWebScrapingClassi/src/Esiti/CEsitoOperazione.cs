/*
 * Collects the outcome of an operation and the outcomes per subject. Outcomes are ranked by
 * Gravita (errore 2, avviso 1, any other value 0), and Peggiora, used by both adding methods when
 * propagation is asked, only ever raises that rank; AssegnaEsito instead overwrites outright. IsOk
 * treats an avviso as success.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Result of an operation: outcome, kind of error, text, an optional datum and file, and the
    /// results per subject. Sub-results added with propagation make the whole result as grave as
    /// the gravest of them.
    /// </summary>
    public class CEsitoOperazione
    {
        public CEsitoOperazione()
        {
        }

        public CEsitoOperazione(EsitoOperazioneEnum pEsito, string pDescrizione)
        {
            esito = pEsito;
            descrizione = pDescrizione;
        }

        public CEsitoOperazione(EsitoOperazioneEnum pEsito, TipoErroreEnum pCodiceErrore, string pDescrizione)
        {
            esito = pEsito;
            codiceErrore = pCodiceErrore;
            descrizione = pDescrizione;
        }

        public EsitoOperazioneEnum esito { get; set; } = EsitoOperazioneEnum.ok;
        public TipoErroreEnum codiceErrore { get; set; } = TipoErroreEnum.nonDefinito;
        public string descrizione { get; set; } = "";
        public object datoAggiuntivo { get; set; }
        public string fileProdotto { get; set; } = "";
        public List<CEsitoSoggetto> listaEsitiSoggetti { get; set; } = new List<CEsitoSoggetto>();

        /// <summary>
        /// Derived from esito and kept out of Newtonsoft JSON output.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        public bool IsOk => esito != EsitoOperazioneEnum.errore;

        internal static int Gravita(EsitoOperazioneEnum pEsito)
        {
            return pEsito == EsitoOperazioneEnum.errore ? 2 : pEsito == EsitoOperazioneEnum.avviso ? 1 : 0;
        }

        private void Peggiora(EsitoOperazioneEnum pEsito, TipoErroreEnum pCodice, string pDescrizione)
        {
            // Equal rank leaves the first code and text: avviso over avviso changes nothing,
            // errore over avviso replaces both.
            if (Gravita(pEsito) <= Gravita(esito)) return;
            esito = pEsito;
            codiceErrore = pCodice;
            // Empty incoming text keeps the previous description while outcome and code still
            // change.
            if (!string.IsNullOrEmpty(pDescrizione)) descrizione = pDescrizione;
        }

        /// <summary>
        /// Overwrites without comparing rank, so it can turn an errore back into ok; returns this
        /// for chaining.
        /// </summary>
        public CEsitoOperazione AssegnaEsito(EsitoOperazioneEnum pEsito, TipoErroreEnum pCodiceErrore, string pDescrizione)
        {
            esito = pEsito;
            codiceErrore = pCodiceErrore;
            descrizione = pDescrizione;
            return this;
        }

        /// <summary>
        /// Only the exception's message goes into the text; its type and stack trace are dropped.
        /// </summary>
        public CEsitoOperazione AssegnaEsitoDaEccezione(Exception pEccezione, string pContesto)
        {
            return AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreImprevisto, $"Errore imprevisto in {pContesto}: {pEccezione.Message}");
        }

        /// <summary>Takes in the sub-result's subject results; with pPropaga its outcome too, when graver.</summary>
        public void AggiungiSottoEsito(CEsitoOperazione pSottoEsito, bool pPropaga)
        {
            // Null or this same instance is ignored.
            if (pSottoEsito == null || ReferenceEquals(pSottoEsito, this)) return;
            // Entries the list already Contains are skipped, so adding one sub-result twice adds
            // its subjects once.
            listaEsitiSoggetti.AddRange(pSottoEsito.listaEsitiSoggetti.Where(s => !listaEsitiSoggetti.Contains(s)));
            // Without pPropaga the outcome stays; with it, an ok result taking an errore
            // sub-result becomes errore with that code and text.
            if (pPropaga) Peggiora(pSottoEsito.esito, pSottoEsito.codiceErrore, pSottoEsito.descrizione);
        }

        /// <summary>
        /// Nulls become empty strings, and propagation is off by default.
        /// </summary>
        public CEsitoSoggetto AggiungiEsitoSoggetto(string pIdentificativo, EsitoOperazioneEnum pEsito, TipoErroreEnum pCodiceErrore, string pDescrizione, bool pPropaga = false, string pFileProdotto = "")
        {
            var soggetto = new CEsitoSoggetto
            {
                identificativoSoggetto = pIdentificativo ?? "",
                esito = pEsito,
                codiceErrore = pCodiceErrore,
                descrizione = pDescrizione ?? "",
                fileProdotto = pFileProdotto ?? "",
            };
            return AggiungiEsitoSoggetto(soggetto, pPropaga);
        }

        public CEsitoSoggetto AggiungiEsitoSoggetto(CEsitoSoggetto pSoggetto, bool pPropaga)
        {
            // Unlike AggiungiSottoEsito, this adds even when the same entry is already listed.
            listaEsitiSoggetti.Add(pSoggetto);
            if (pPropaga) Peggiora(pSoggetto.esito, pSoggetto.codiceErrore, pSoggetto.descrizione);
            return pSoggetto;
        }

        public override string ToString()
        {
            // First line is outcome name and text, then one line per subject, joined by
            // Environment.NewLine.
            var righe = new List<string> { $"{esito}: {descrizione}" };
            righe.AddRange(listaEsitiSoggetti.Select(s => s.ToString()));
            return string.Join(Environment.NewLine, righe);
        }
    }
}
