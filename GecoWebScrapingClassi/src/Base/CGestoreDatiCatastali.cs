/*
 * Verifies cadastral units against the portal's cadastre search. EffettuaVerifica resets the
 * result, stores the run data, login data and requests, then runs Verifica through the cancellable
 * start. Verifica logs in once, then calls VerificaUI for each unit of each request. VerificaUI
 * opens the search with the unit's municipality code, sheet, parcel and sub. It adds one subject
 * result per unit, keyed by id_richiesta; when the search succeeds, the holders read from the
 * table are attached as that result's datum.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Checks the cadastral data of the condominiums' units on the portal's cadastre search: for each
    /// unit the holders the cadastre lists (tax code, surname, name) come back in the subject result.
    /// </summary>
    public class CGestoreDatiCatastali : CGestoreBase
    {
        private const string _urlRicerca = "https://portale.agenziaentrate.gov.it/PortaleWeb/servizi/catasto/ricerca";
        private List<CDatiCatastali_Richiesta> _richieste;
        private CGestoreLogin _gestoreLogin;

        public CGestoreDatiCatastali(FrmEdge pFormRef) : base(pFormRef)
        {
            _gestoreLogin = new CGestoreLogin(pFormRef);
        }

        public async Task<CEsitoOperazione> EffettuaVerifica(string pUserName, string pPassword, string pCodPin, string pCodiceSegreto, List<CDatiCatastali_Richiesta> pRichieste, CancellationToken pCancellationToken, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser, IProgress<CProgressoElaborazione> pProgress)
        {
            try
            {
                esitoOperazione = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Verifica dati catastali");
                InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, pProgress);
                InizializzaDatiLogin(pUserName, pPassword, pCodPin, pCodiceSegreto);
                // A null list becomes empty, so Verifica returns early without opening the
                // browser.
                _richieste = pRichieste ?? new List<CDatiCatastali_Richiesta>();
                return esitoOperazione = await StartOperazioneAnnullabile(Verifica);
            }
            catch (Exception ex)
            {
                return AssegnaEsitoDaEccezione(ex, "CGestoreDatiCatastali - EffettuaVerifica");
            }
        }

        private async Task<CEsitoOperazione> Verifica()
        {
            int totale = 0;
            // Units are counted across all requests to give the progress total.
            _richieste.ForEach(r => totale += r.listaUI.Count);
            // With no units nothing is opened and the result stays as set at the start; this also
            // keeps the percentage from dividing by zero.
            if (totale == 0)
                return esitoOperazione;

            await InizializzaWebBrowser("https://portale.agenziaentrate.gov.it/PortaleWeb/home");
            CEsitoOperazione esitoLogin = await _gestoreLogin.EseguiLoginSeNecessario(loginData, true);
            if (!esitoLogin.IsOk)
                return esitoOperazione.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreparametriLogin, esitoLogin.descrizione);

            int numero = 0;
            foreach (CDatiCatastali_Richiesta richiesta in _richieste)
            {
                foreach (CDatiCatastaliUI_Richiesta ui in richiesta.listaUI)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    numero++;
                    // With 3 units the percentages are 33, 66 and 100.
                    progress?.Report(new CProgressoElaborazione { NumeroElemento = numero, TotaleElementi = totale, PercentualeAvanzamento = numero * 100 / totale, OggettoElaborato = ui });
                    await VerificaUI(ui);
                }
            }
            return esitoOperazione;
        }

        private async Task VerificaUI(CDatiCatastaliUI_Richiesta pUI)
        {
            // Null fields become empty query values, and each value is escaped.
            string url = _urlRicerca + "?comune=" + Uri.EscapeDataString(pUI.codice_catastale_comune ?? "")
                + "&foglio=" + Uri.EscapeDataString(pUI.foglio ?? "") + "&particella=" + Uri.EscapeDataString(pUI.particella ?? "")
                + "&sub=" + Uri.EscapeDataString(pUI.sub ?? "");
            await formRef.NavigaEAttendiPagina(url, 30);
            // A missing results area fails only this unit; the loop goes on with the next one.
            if (!await formRef.WaitForVisibility("#esito-ricerca", 30))
            {
                AggiungiSottoEsitoErrore(pUI.id_richiesta, TipoErroreEnum.erroreNavigazioneSitoAdE, "Ricerca catastale non riuscita");
                return;
            }
            // Each row becomes an object whose property names match CRigaTabellaCatasto, so
            // JsonConvert fills it by name. The first three cells are read as tax code, surname
            // and name.
            string json = await formRef.getBrowser().ExecuteScriptAsync(@"
                Array.prototype.map.call(document.querySelectorAll('table#intestatari tbody tr'), function(r) {
                    var c = r.querySelectorAll('td');
                    return { codice_fiscale: c[0].textContent.trim(), cognome: c[1].textContent.trim(), nome: c[2].textContent.trim() };
                });");
            // A "null" script result is treated as no holders.
            List<CRigaTabellaCatasto> righe = json == "null" ? new List<CRigaTabellaCatasto>() : JsonConvert.DeserializeObject<List<CRigaTabellaCatasto>>(json);

            CEsitoSoggetto esito;
            // Outcomes are checked in this order. No holders is a warning that the unit does not
            // exist. A given owner tax code that is missing from the holders is a warning.
            // Otherwise the unit counts as verified, including when no owner is given.
            if (righe.Count == 0)
                esito = esitoOperazione.AggiungiEsitoSoggetto(pUI.id_richiesta, EsitoOperazioneEnum.avviso, TipoErroreEnum.VerificaDatiCatastali_UI_NonEsistente, "Unità immobiliare non trovata al catasto");
            else if (!string.IsNullOrEmpty(pUI.cf_proprietario) && !righe.Exists(r => r.codice_fiscale == pUI.cf_proprietario))
                esito = esitoOperazione.AggiungiEsitoSoggetto(pUI.id_richiesta, EsitoOperazioneEnum.avviso, TipoErroreEnum.VerificaDatiCatastali_UI_SubalternoPresenteMaNonACFPIndicato, "Il codice fiscale indicato non risulta tra gli intestatari");
            else
                esito = esitoOperazione.AggiungiEsitoSoggetto(pUI.id_richiesta, EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Dati catastali verificati");
            // The holders go with every one of the three outcomes, even as an empty list.
            esito.datoAggiuntivo = righe;
        }
    }
}
