/*
 * Builds the CSV files and a zip for importing condominium data into Geco, either from a
 * fixed-width CLPC text file or from MrDoc rows in the request. ImportazioneDatiDaAltroGestionale
 * checks the browser and the input, then runs EseguiImportazione through
 * StartOperazioneAnnullabile. That method fixes the condominium list, deletes earlier CSVs, parses
 * the source into in-memory lists and can complete names through CGestoreDatiCatastali. It then
 * writes six CSVs and zips their folder. Parsing steps share the instance lists, _chiaviUI and
 * _annoRif, and the work folder comes from the first condominium, so that list must be filled
 * before any file step runs.
 */
using CodicePerDLL.Classi.Dati.ImportDati;
using CodicePerDLL.Classi.Dati.ImportDati.TracciatiFiles;
using GecoWebScraping.Classi.Dati.ImportDatiDaGC;
using Microsoft.Web.WebView2.Core;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;


namespace GecoWebScraping.Classi
{
    /// <summary>
    /// Its lists and _chiaviUI grow over the calls made on one instance. SvuotaListe clears the
    /// lists but leaves _chiaviUI and _annoRif unchanged.
    /// </summary>
    public class CGestoreImportDatiGeco : CGestoreBase
    {
        /// <summary>
        /// Set at the start of each import and read by every later step for the file type, path,
        /// extra records and options.
        /// </summary>
        private CReqImportDatiPerGeco _request = null;
        /// <summary>
        /// All three managers are built on this object's FrmEdge, so login, user switching and
        /// cadastral checks share one browser session.
        /// </summary>
        private CGestoreLogin gestoreLogin { get; set; }
        private CGestoreCassettoFiscale gestoreCassettoFiscale { get; set; }
        private CGestoreDatiCatastali gestoreDatiCatastali { get; set; }

        /// <summary>
        /// These names sit inside the per-condominium export folder. EliminaFiles deletes them and
        /// EsportaFilesCSV writes them again, so both must use the same names.
        /// </summary>
        private readonly string _nomeFileCondomini = "Condomini.csv";
        private readonly string _nomeFileUnitaImmobiliari = "Ui.csv";
        private readonly string _nomeFileNominativi = "Nominativi.csv";
        private readonly string _nomeFileMillesimi = "Tabelle_millesimali.csv";
        private readonly string _nomeFileEsercizi = "Esercizi.csv";
        private readonly string _nomeFilePianoDeiConti = "Piano_dei_conti.csv";
        /// <summary>
        /// Written after each live cadastral check. The IsTesting branch reads it back instead of
        /// querying the portal.
        /// </summary>
        private readonly string _nomeFileJsonVerificaCatasto = "verifica_catasto_result.json";

        /// <summary>
        /// Year used by CreaEsercizio for the initial fiscal year. It stays 0 until a CLPC B record
        /// or the MrDoc path sets it. With 0, the DateTime constructor in CreaEsercizio throws and
        /// the error is reported there.
        /// </summary>
        private int _annoRif = 0;

        /// <summary>
        /// Maps each unit id, an 18-digit hash, to the coordinates seen first for it, including the
        /// interno number given then. GetIdUI and GetProssimoInterno read it.
        /// </summary>
        private Dictionary<string, CCoordinateCatasto> _chiaviUI = new Dictionary<string, CCoordinateCatasto>();
        /// <summary>
        /// Each list below feeds one CSV file of the same kind. The parsing steps fill them and
        /// EsportaFilesCSV writes them out.
        /// </summary>
        private List<CCondominio> _listaCondomini = new List<CCondominio>();
        private List<CUnitaImmobiliare> _listaUnitaImmobiliari = new List<CUnitaImmobiliare>();
        private List<CNominativo> _listaNominativi = new List<CNominativo>();
        private List<CCondomininioTabelleMillesimali> _listaCondominiTabelleMillesimi = new List<CCondomininioTabelleMillesimali>();
        private List<CEsercizio> _listaEsercizi = new List<CEsercizio>();
        private List<CPianoDeiConti> _listaPianoDeiConti = new List<CPianoDeiConti>();

        /// <summary>
        /// Cadastral position of a unit. GetIdUI fills interno. The caller leaves it at 0.
        /// </summary>
        private class CCoordinateCatasto
        {
            public string sezione { get; set; }
            public string foglio { get; set; }
            public string particella { get; set; }
            public string est_particella { get; set; }
            public string sub { get; set; }
            public int interno { get; set; }
        }

        /// <summary>
        /// The managers are created once and reused for every condominium of the run.
        /// </summary>
        public CGestoreImportDatiGeco(FrmEdge pFormRef) : base(pFormRef)
        {
            gestoreLogin = new CGestoreLogin(formRef);
            gestoreCassettoFiscale = new CGestoreCassettoFiscale(formRef);
            gestoreDatiCatastali = new CGestoreDatiCatastali(formRef);
        }

        /// <summary>
        /// Runs a whole import in one call. Exceptions are caught and returned inside the result
        /// instead of being thrown.
        /// </summary>
        public async Task<CEsitoOperazione> ImportazioneDatiDaAltroGestionale(CReqImportDatiPerGeco pRequest, string pUserName, string pPassword, string pCodPin, string pCOD_SEG, string pUtenteLicenza, string pPasswordLicenza, bool pAttivaGestioneLicenze, bool pMostraBrowser, CancellationToken pCancellationToken, IProgress<CProgressoElaborazione> pProgress = null)
        {
            try
            {
                // The shared result is replaced at the start of every call, so sub-results from an
                // earlier import on the same instance are dropped.
                esitoOperazione = new CEsitoOperazione(EsitoOperazioneEnum.ok, "");
                _request = pRequest;

                if (pMostraBrowser)
                    formRef.MostraFinestraBrowser(false);

                // When a path is given, it is set on CComuneGeco before any lookup by cadastral
                // code, and it stays set for later lookups.
                if (!String.IsNullOrEmpty(pRequest.PercorsoFileComuni))
                    CComuneGeco.PercorsoFileComuni = pRequest.PercorsoFileComuni;

                // Licence checking is turned off only when both licence credentials are empty.
                if (string.IsNullOrEmpty(pUtenteLicenza) && string.IsNullOrEmpty(pPasswordLicenza))
                    pAttivaGestioneLicenze = false;

                // Only the browser's readiness is checked here. On failure, the method returns
                // that check's own result rather than the combined one.
                CEsitoOperazione esitoAuth = formRef.Autorizzazione();
                esitoOperazione.AggiungiSottoEsito(esitoAuth, true);
                if (!esitoOperazione.IsOk)
                    return esitoAuth;

                InizializzaDatiGenerali(pUtenteLicenza, pPasswordLicenza, pAttivaGestioneLicenze, pMostraBrowser, pCancellationToken, pProgress);

                formRef.InizioLavoro();

                InizializzaDatiLogin(pUserName, pPassword, pCodPin, pCOD_SEG);

                _listaCondomini = _request.Condomini;

                // Validation runs after the browser check and before any navigation or file work.
                CEsitoOperazione esitoValidazioneInput = Validazione();
                esitoOperazione.AggiungiSottoEsito(esitoValidazioneInput, true);
                if (!esitoOperazione.IsOk)
                {
                    return AssegnaEsitoErrore(TipoErroreEnum.erroreparametriLogin, $"Errore nei parametri di lancio {esitoValidazioneInput}");
                }

                // EseguiImportazione adds to the same esitoOperazione field and returns it.
                esitoOperazione = await StartOperazioneAnnullabile(() => EseguiImportazione());
            }
            catch (Exception ex)
            {
                esitoOperazione.AssegnaEsitoDaEccezione(ex, CUtility.GetFunzioneChiamante() ?? "");
            }

            return esitoOperazione;
        }

        #region Metodi interni operazioni specifiche

        /// <summary>
        /// Runs the steps in a fixed order: condominium list, cleanup, parsing, optional cadastral
        /// check, CSV export and zip. Cleanup and export need the condominium list for their
        /// folder, and the cadastral check needs the parsed units.
        /// </summary>
        private async Task<CEsitoOperazione> EseguiImportazione()
        {
            try
            {
                // An exception from this browser setup is caught below and ends the import before
                // any file is touched.
                await InizializzaWebBrowser("https://portale.agenziaentrate.gov.it/PortaleWeb/home");

                // Condominiums are read from the B records only when the caller supplied none. The
                // work folder and ParsingFileCLPC then need at least one entry.
                if (_request.TipoFile == OrigineDatiImportDatiGecoEnum.DaFileCLPC && _listaCondomini.Count == 0)
                {
                    CEsitoOperazione<List<CCondominio>> esitoCondominiFile = GetListaCondominiNelFile(_request.PercorsoFileDaImportare);
                    esitoOperazione.AggiungiSottoEsito(esitoCondominiFile, true);
                    if (!esitoOperazione.IsOk)
                        return esitoOperazione;
                }

                // Leftover CSVs from an earlier run on the same day are removed next. A file that
                // is locked stops the import before the main parsing happens.
                CEsitoOperazione esitoElimina = await EliminaFiles();
                if (!esitoElimina.IsOk)
                {
                    esitoOperazione.AggiungiSottoEsito(new CEsitoOperazione(EsitoOperazioneEnum.errore, $"Errore nell'eliminazione dei file di lavoro in\n\n{GetCartellaExportCSV()}\n\nverificare che non ci siano file in uso.\n\nDettaglio errore: {esitoElimina.descrizione}"), true);
                    return esitoOperazione;
                }
                CEsitoOperazione esitoImport = new CEsitoOperazione(EsitoOperazioneEnum.ok, "EseguiImportazione");
                // Exactly one import path runs. Any other TipoFile value passes through with an OK
                // result and no data, since Validazione has already rejected NonDefinito.
                if (_request.TipoFile == OrigineDatiImportDatiGecoEnum.DaFileCLPC)
                {
                    esitoImport = EseguiImportDaCLPC();
                }
                else if (_request.TipoFile == OrigineDatiImportDatiGecoEnum.DaFileMrDoc)
                {
                    esitoImport = EseguiImportDaMrDoc();
                }
                esitoOperazione.AggiungiSottoEsito(esitoImport, true);
                // Only an overall errore stops here. Other outcomes from parsing go on to the
                // cadastral step and the export.
                if (esitoOperazione.esito == EsitoOperazioneEnum.errore)
                    return esitoOperazione;
                if (_request.EffettuaVerificheCatastoAdE)
                {
                    CEsitoOperazione esitoCompletaUI = await CompletaUnitaImmobiliariTramiteCatastoAdE();
                    // The cadastral outcome is recorded as a subject entry with an empty name, and
                    // the export goes on whatever that outcome was.
                    esitoOperazione.AggiungiEsitoSoggetto("", esitoCompletaUI.esito, esitoCompletaUI.codiceErrore, esitoCompletaUI.descrizione, true);
                }
                // The CSV result is not checked here, so the zip is still built even if a file
                // failed to write.
                CEsitoOperazione esitoExportCsv = await EsportaFilesCSV();

                // This assumes at least one condominium. An empty list would already have thrown
                // inside EliminaFiles through GetCartellaExportCSV.
                CCondominio condominio = _listaCondomini[0];
                string pPercorsoImportDatiGeco = GetCartellaLavoro();
                string pPercorsoCartellaFilesCsv = GetCartellaExportCSV();
                // The name is the first condominium's tax code, "_ImportGeco_" and today's date as
                // yyyyMMdd. A second run on the same day targets the same zip path.
                string percorsoZip = Path.Combine(pPercorsoImportDatiGeco, condominio.c_fisc + "_ImportGeco_" + DateTime.Now.ToString("yyyyMMdd") + ".zip");
                // The zip is written to the parent work folder, not inside the CSV folder being
                // zipped.
                CEsitoOperazione esitoCreazioneZip = CUtilityImportazione.CreaZipDaCartella(pPercorsoCartellaFilesCsv, percorsoZip, true);
                if (esitoCreazioneZip.esito != EsitoOperazioneEnum.ok)
                    throw new Exception($"Errore nella creazione del file zip {esitoCreazioneZip.descrizione}");
                // The caller gets the CSV folder in datoAggiuntivo and the zip path in
                // fileProdotto.
                esitoOperazione.datoAggiuntivo = pPercorsoCartellaFilesCsv;
                esitoOperazione.fileProdotto = percorsoZip;
                // The success entry carries the overall esito at this point, so it can show avviso
                // from earlier steps next to its success text.
                CEsitoSoggetto subEsito = esitoOperazione.AggiungiEsitoSoggetto("File CLPC", esitoOperazione.esito, TipoErroreEnum.nonDefinito, "File csv per importazione dati geco generati con successo", false, percorsoZip);
            }
            catch (Exception ex)
            {
                esitoOperazione.AssegnaEsitoDaEccezione(ex, CUtility.GetFunzioneChiamante() ?? "");
            }

            return esitoOperazione;
        }

        protected override CEsitoOperazione Validazione()
        {
            // Both checks always run, so both errors can be reported together. The file path is
            // required for the MrDoc type too, although that path reads its rows from the request.
            CEsitoOperazione esitoValidazione = new CEsitoOperazione(EsitoOperazioneEnum.ok, "Validazione dati");
            if (string.IsNullOrEmpty(_request.PercorsoFileDaImportare))
                esitoValidazione.AggiungiSottoEsito(new CEsitoOperazione(EsitoOperazioneEnum.errore, "Il file CLPC non è stato specificato"), true);
            if (_request.TipoFile == OrigineDatiImportDatiGecoEnum.NonDefinito)
                esitoValidazione.AggiungiSottoEsito(new CEsitoOperazione(EsitoOperazioneEnum.errore, "Il tipo di file non è stato specificato"), true);

            return esitoValidazione;
        }

        private CEsitoOperazione EseguiImportDaCLPC()
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, "Import da CLPC");
            try
            {
                // The whole file is read into one string, and ParsingFileCLPC works on that text.
                CEsitoOperazione<string> esitoLetturaFile = CUtility.GetTestoDelFile(_request.PercorsoFileDaImportare);
                result.AggiungiSottoEsito(esitoLetturaFile, true);
                if (!result.IsOk)
                    return result;
                string testoFileCLPC = esitoLetturaFile.datoAggiuntivo;

                CEsitoOperazione esitoParsing = ParsingFileCLPC(testoFileCLPC);
                result.AggiungiSottoEsito(esitoParsing, true);
                if (!result.IsOk)
                    return result;
            }
            catch (Exception ex)
            {
                result.AggiungiSottoEsito(new CEsitoOperazione(EsitoOperazioneEnum.errore, $"Errore imprevisto nell'importazione da CLPC: {ex.Message}"), true);
            }
            return result;
        }

        private CEsitoOperazione EseguiImportDaMrDoc()
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, "Import da MrDoc");
            try
            {
                // MrDoc data carries no year, so the initial fiscal year is the previous calendar
                // year.
                _annoRif = DateTime.Now.Year - 1;
                // The list has at least one entry here, because EliminaFiles has already failed on
                // an empty list. Every row is attached to this first condominium.
                CCondominio condominio = _listaCondomini[0];

                // riga counts every input row, skipped rows included, so the row numbers in
                // warnings match the source.
                int riga = 0;
                foreach (CRigaDettaglioExcelMrDoc eRiga in _request.Dettagli)
                {
                    riga++;
                    CUnitaImmobiliare ui = new CUnitaImmobiliare();
                    // MrDoc rows have no section or extension, so both are empty. The unit's
                    // identity rests on foglio, particella and sub.
                    ui.sezione = "";
                    ui.foglio = eRiga.Foglio;
                    ui.particella = eRiga.Particella;
                    ui.est_particella = "";
                    ui.sub = eRiga.Sub;
                    ui.codice_fiscale = eRiga.CodiceFiscale;

                    // CodiceFiscalePresente keeps the original state even after a fallback code
                    // has been put in codice_fiscale.
                    ui.CodiceFiscalePresente = true;
                    if (String.IsNullOrEmpty(ui.codice_fiscale))
                    {
                        ui.CodiceFiscalePresente = false;
                        // With CreaAnagraficheSenzaCF set, the unit is kept under a code from
                        // getCfSconosciuto. Without it, the row is dropped with a warning and no
                        // unit or contact is created.
                        if (_request.CreaAnagraficheSenzaCF)
                        {
                            ui.codice_fiscale = getCfSconosciuto(ui.sezione, ui.foglio, ui.particella, ui.est_particella, ui.sub);
                            AggiungiSottoEsitoWarning($"Riga:{riga}", TipoErroreEnum.nonDefinito, $"Mancanza di Codice fiscale dell'unità immobiliare {ui.codice_fiscale} sarà usato il codice fiscale fittizio {ui.codice_fiscale}");
                        }
                        else
                        {
                            AggiungiSottoEsitoWarning($"Riga:{riga}", TipoErroreEnum.nonDefinito, $"Impossibile completare i dati in mancanza di Codice fiscale dell'unità immobiliare {ui.codice_fiscale}");
                            continue;
                        }
                    }
                    // Building, stair, floor and the two types are fixed values here, the same for
                    // every row.
                    ui.id_condominio = condominio.codice;
                    ui.cod_edificio = "A";
                    ui.nome_edificio = "Edificio";
                    ui.cod_scala = "A";
                    ui.nome_scala = "Scala A";
                    ui.tipo_cat = "F";
                    ui.tipo_ui = "APP";
                    ui.piano = "1";
                    ui.tipo_abit = "A";

                    CCoordinateCatasto coordinateUICatasto = new CCoordinateCatasto()
                    {
                        sezione = ui.sezione,
                        foglio = ui.foglio,
                        particella = ui.particella,
                        est_particella = ui.est_particella,
                        sub = ui.sub,
                    };
                    // Rows with the same foglio, particella and sub get the same id and interno,
                    // so several holders of one unit share them.
                    string idUI = GetIdUI(coordinateUICatasto);
                    if (!String.IsNullOrEmpty(idUI))
                        ui.Id = idUI;
                    else
                        throw new Exception($"Errore nel recupero dell'id univoco per l'unità immobiliare {ui.codice_fiscale}");
                    ui.interno = coordinateUICatasto.interno.ToString();
                    // The title is lower-cased before matching, so case does not matter. A null
                    // title throws, and the catch below turns that into an error result.
                    string titolarita = eRiga.Titolarita;
                    // An empty title, or any ownership or bare-ownership title, counts as owner.
                    // Usufruct and habitation count as IN, and anything else aborts the import.
                    if (titolarita.ToLower().Contains("proprieta") || titolarita.ToLower().Contains("nuda") || titolarita == "")
                        ui.ruolo = "PR";
                    else if (titolarita.ToLower().Contains("usufrutto") || titolarita.ToLower().Contains("abitazione"))
                        ui.ruolo = "IN";
                    else
                        throw new Exception($"Errore nel parsing del tipo soggetto nella riga {eRiga}");

                    ui.id_nominativo = "";
                    ui.cognome = eRiga.Cognome;
                    ui.nome = eRiga.Nome;

                    string ragioneSociale = "";
                    // When both name parts are empty, the row's full name or company name is used.
                    // Otherwise the value is the surname, a space and the first name.
                    if (String.IsNullOrEmpty(ui.cognome) && String.IsNullOrEmpty(ui.nome))
                        ragioneSociale = eRiga.NominativoODenominazione;
                    else
                        ragioneSociale = ui.cognome + " " + ui.nome;

                    ui.ragione_sociale = ragioneSociale;
                    ui.partita_iva = "";
                    ui.importo_spesa = 0;

                    // The cadastral data and the percentage are copied as given. Unlike the CLPC
                    // path, no percentage is calculated from amounts here.
                    ui.categoria = eRiga.Categoria;
                    ui.classe = eRiga.Classe;
                    ui.consistenza = eRiga.Consistenza;
                    ui.rendita = eRiga.Rendita;
                    ui.partita_catastale = eRiga.Partita;
                    ui.percentuale_proprieta = eRiga.PercentualeProprieta;

                    // The same formatted percentage is written to the regular, detail and balance
                    // share fields.
                    ui.percent_reg = FormattaDecimal(ui.percentuale_proprieta);
                    ui.percent_det = ui.percent_reg;
                    ui.percent_bil = ui.percent_reg;

                    // The unit is added before its contact is created, so a contact failure still
                    // leaves the unit in the list with an empty id_nominativo.
                    _listaUnitaImmobiliari.Add(ui);
                    CCondominio condominioTemp = _listaCondomini[0];
                    // Contacts are deduplicated on tax code, so several units of the same holder
                    // point at one contact.
                    CEsitoOperazione<CNominativo> esitoNominativo = CreaNominativoDaUI(ui);
                    if (esitoNominativo.esito == EsitoOperazioneEnum.ok)
                    {
                        CNominativo nominativo = esitoNominativo.datoAggiuntivo;
                        ui.id_nominativo = nominativo.Id;
                        // The lookup is repeated in the list so the address is written to the
                        // stored contact, which for duplicates is not the same instance that was
                        // returned.
                        nominativo = _listaNominativi.FirstOrDefault(n => n.Id == ui.id_nominativo);
                        if (nominativo != null)
                        {
                            // The address is written again for each row, so for a holder of
                            // several units the last row's street wins.
                            nominativo.Indirizzo = eRiga.Indirizzo;
                            // An empty civico leaves NumeroCivico as it was. The floor is added
                            // only when a civico exists, as in "12 - Piano: 3".
                            if(!string.IsNullOrEmpty(eRiga.Civico))
                                if (!string.IsNullOrEmpty(eRiga.Piano))
                                    nominativo.NumeroCivico = eRiga.Civico + " - Piano: " + eRiga.Piano;
                                else
                                    nominativo.NumeroCivico = eRiga.Civico;
                            // Town, postcode and province come from the first condominium rather
                            // than from the row.
                            nominativo.Citta = condominioTemp.comune;                                    
                            nominativo.Cap = condominioTemp.cap;                                    
                            nominativo.Provincia = condominioTemp.provincia;                                    
                            // This flag makes AssegnaIndirizzoCondominioANominativo leave the
                            // address alone later.
                            nominativo.CompletatoDaSorgentiEsterne = true;                                    
                        }
                    }
                }
                // Runs once after all rows. A failure is logged as an error entry, but result
                // stays ok and the import goes on.
                CEsitoOperazione esitoCreazioneEsercizio = CreaEsercizio(condominio);
                if (esitoCreazioneEsercizio.esito != EsitoOperazioneEnum.ok)
                {
                    AggiungiSottoEsitoErrore("Creazione esercizio", TipoErroreEnum.erroreImprevisto, $"Errore nella creazione dell'esercizio {esitoCreazioneEsercizio.descrizione}");
                }
                // Extra records are merged after all units exist, so for matching tax codes their
                // data replaces the address set above.
                CEsitoOperazione esitoCompletaAnagraficheDaAltreSorgenti = CompletaAnagraficheDaAltreSorgenti(condominio);
                if (esitoCompletaAnagraficheDaAltreSorgenti.esito != EsitoOperazioneEnum.ok)
                {
                    AggiungiSottoEsitoErrore("Completamento dati anagrafici da altre sorgenti", TipoErroreEnum.erroreImprevisto, $"Errore nell'elaborazione {esitoCompletaAnagraficheDaAltreSorgenti.descrizione}");
                }
            }
            catch (Exception ex)
            {
                result.AggiungiSottoEsito(new CEsitoOperazione(EsitoOperazioneEnum.errore, $"Errore imprevisto nell'importazione da CLPC: {ex.Message}"), true);
            }
            return result;
        }


        #region Messe prima in Utility

        private string GetIdUIDaCoordinateCatastali(CCoordinateCatasto pCoordinate)
        {
            // The fields are joined with no separator before hashing, so "1" + "23" and "12" + "3"
            // give the same text and therefore the same id.
            string coordinateString = pCoordinate.sezione + pCoordinate.foglio + pCoordinate.particella + pCoordinate.est_particella + pCoordinate.sub;
            return CUtility.GeneraHashNumerico(coordinateString, 18);
        }

        private int GetProssimoInterno()
        {
            // The first unit gets 1. With interni 1, 2 and 5 stored, for example, the next one is
            // 6.
            if (_chiaviUI == null || _chiaviUI.Count == 0)
                return 1;
            else
            {
                // The maximum is taken over all stored units, so interno stays unique even when
                // GetIdUI is called for several files in a row without clearing _chiaviUI.
                int maxValue = _chiaviUI.Max(x => x.Value.interno);
                return maxValue + 1;
            }        
        }

        private string GetIdUI(CCoordinateCatasto pCoordinate)
        {
            // Null coordinates return an empty string, which both callers turn into an exception.
            string chiave = string.Empty;
            if (pCoordinate != null)
            {
                // The match ignores est_particella, so two units that differ only in that field
                // share one id and one interno. The new id, however, is hashed from all five
                // fields.
                var kvp = _chiaviUI.FirstOrDefault(x => x.Value.sezione == pCoordinate.sezione && x.Value.foglio == pCoordinate.foglio && x.Value.particella == pCoordinate.particella && x.Value.sub == pCoordinate.sub);
                // FirstOrDefault on a dictionary returns a default pair with a null Key when
                // nothing matches, and that null is what signals a new unit.
                if (string.IsNullOrEmpty(kvp.Key))
                {
                    chiave = GetIdUIDaCoordinateCatastali(pCoordinate);
                    // Interno numbering is 1, 2, 3… in the order in which new cadastral units are
                    // first seen. It must be assigned before Add, because GetProssimoInterno reads
                    // the current maximum from the dictionary.
                    pCoordinate.interno = GetProssimoInterno();
                    // Add throws if two different coordinate sets hash to the same 18-digit key.
                    _chiaviUI.Add(chiave, pCoordinate);
                }
                else
                {
                    // An existing unit reuses the stored id and interno. The interno is written
                    // back into the caller's object so that ui.interno matches.
                    chiave = kvp.Key;
                    pCoordinate.interno = kvp.Value.interno;
                }

            }
            return chiave;
        }

        private bool IsTesting()
        {
            // Always false, so the live cadastral check and the deletion of the JSON file always
            // run.
            return false;
        }

        private void SvuotaListe()
        {
            // _chiaviUI and _annoRif are not reset here.
            _listaNominativi.Clear();
            _listaCondomini.Clear();
            _listaEsercizi.Clear();
            _listaCondominiTabelleMillesimi.Clear();
            _listaPianoDeiConti.Clear();
            _listaUnitaImmobiliari.Clear();
        }

        public void ImpostaPercorsoFileComuniCaronte()
        {
            // Sets a global path on CComuneGeco: Dati\770_codici_comuni.txt under the
            // application's base directory. Every later lookup uses it.
            string basePath = AppDomain.CurrentDomain.BaseDirectory;
            string percorsoFileComuni = Path.Combine(basePath, "Dati");
            percorsoFileComuni = Path.Combine(percorsoFileComuni, "770_codici_comuni.txt");
            CComuneGeco.PercorsoFileComuni = percorsoFileComuni;
        }

        private string GetCartellaLavoro()
        {
            // Both folder levels are created when missing, so the returned folder always exists.
            string pDirectoryBase = formRef.CartellaDownloadFiles;
            if (!Directory.Exists(pDirectoryBase))
                Directory.CreateDirectory(pDirectoryBase);
            pDirectoryBase = Path.Combine(pDirectoryBase, "ImportDatiGeco");
            if (!Directory.Exists(pDirectoryBase))
                Directory.CreateDirectory(pDirectoryBase);
            return pDirectoryBase;
        }

        private string GetCartellaExportCSV()
        {
            // The export folder is keyed on the first condominium only. With several condominiums,
            // everything goes under the first one's tax code.
            if (_listaCondomini.Count == 0)
                throw new Exception($"Errore nel recupero della cartella di lavoro, la lista dei condomini è vuota");
            CCondominio condominio = _listaCondomini[0];
            if (condominio == null)
                throw new Exception($"Errore nel recupero della cartella di lavoro, il condominio è nullo");
            string dirBase = GetCartellaLavoro();
            // The folder name depends on today's date, so a run that crosses midnight writes to a
            // different folder than it cleaned.
            string pDirectoryBase = Path.Combine(dirBase, condominio.c_fisc + "_ImportDatiGeco_" + DateTime.Now.ToString("yyyyMMdd"));
            if (!Directory.Exists(pDirectoryBase))
                Directory.CreateDirectory(pDirectoryBase);      
            return pDirectoryBase;
        }

        private async Task<CEsitoOperazione> EliminaFiles()
        {
            CEsitoOperazione esito = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");

            try
            {
                await Task.Delay(10);
                string pPercorsoImportDatiGeco = GetCartellaExportCSV();
                // File.Delete does nothing for a missing file, so a first run succeeds. A file in
                // use throws, and the remaining deletions are skipped.
                File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFileCondomini));
                File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFileUnitaImmobiliari));
                File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFileNominativi));
                File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFileEsercizi));
                File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFileMillesimi));
                File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFilePianoDeiConti));
                if (!IsTesting())
                    File.Delete(Path.Combine(pPercorsoImportDatiGeco, _nomeFileJsonVerificaCatasto));
            }
            catch (Exception ex)
            {
                esito.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - EliminaFiles");
            }

            return esito;
        }

        /// <summary>
        /// Flattens each condominium's millesimal tables into CSV groups, one per condominium,
        /// building, table code and name. Each group holds the detail rows of every table that
        /// shares that key.
        /// </summary>
        private List<CMillesimiPerCsv> TrasformaPerCsv()
        {
            List<CMillesimiPerCsv> listaPerCsv = new List<CMillesimiPerCsv>();
            foreach (var condTab in _listaCondominiTabelleMillesimi)
            {
                {
                    // Read per condominium entry, so a group keeps the exercise name of the entry
                    // that first created it.
                    string NomeEsercizio = condTab.NomeEsercizio;
                    string CodEdificio = condTab.CodEdificio;

                    // assegna l'ultimo valore trovato in una delle tab tanto sono uguali
                    string CodTab = "";
                    string NomeTab = "";
                    string CodScala = "";
                    string Interno = "";

                    foreach (CTabellaMillesimale tabella in condTab.TabelleMillesimali)
                    {
                        CodTab = tabella.CodTab;
                        NomeTab = tabella.NomeTab;
                        foreach (CMillesimiDettaglio dettaglio in tabella.Dettagli)
                        {
                            CodScala = dettaglio.CodScala;
                            Interno = dettaglio.Interno;

                            CMillesimiDettaglioCsv millesimiCsv = new CMillesimiDettaglioCsv()
                            {
                                id_ui = dettaglio.id_ui,
                                CodScala = dettaglio.CodScala,
                                Interno = dettaglio.Interno,
                                PercentPR = dettaglio.PercentPR,
                                PercentIN = dettaglio.PercentIN,
                                PercentUSU = dettaglio.PercentUSU,
                                PercentNP = dettaglio.PercentNP,
                                Mill = dettaglio.Mill,
                            };

                            // Details from tables with the same condominium, building, table code
                            // and name are merged into one CSV group. The id and id_bilancio of
                            // the first table are the ones kept.
                            CMillesimiPerCsv millesimiCsvSpez = listaPerCsv.FirstOrDefault(x => x.CodCond == condTab.CodCond && x.CodEdificio == CodEdificio && x.CodTab == CodTab && x.NomeTab == NomeTab);

                            if (millesimiCsvSpez == null)
                            {
                                millesimiCsvSpez = new CMillesimiPerCsv()
                                {
                                    id = tabella.id,
                                    id_bilancio = condTab.id_bilancio,
                                    CodCond = condTab.CodCond,
                                    NomeEsercizio = NomeEsercizio,
                                    CodEdificio = CodEdificio,
                                    CodTab = CodTab,
                                    NomeTab = NomeTab,
                                };

                                millesimiCsvSpez.Dettagli.Add(millesimiCsv);
                                listaPerCsv.Add(millesimiCsvSpez);
                            }
                            else
                            {
                                millesimiCsvSpez.Dettagli.Add(millesimiCsv);
                            }
                        }


                    }
                }

            }
            return listaPerCsv;
        }

        /// <summary>
        /// Each line joins one group's fields with one detail's fields, fifteen columns in the
        /// order of the header. A group without details writes no line.
        /// </summary>
        private CEsitoOperazione GeneraCsvMillesimiPerGeco(string filePath, string separator = ";")
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
            try
            {
                List<CMillesimiPerCsv> listaPerCsv = TrasformaPerCsv();

                // Encoding.UTF8 makes StreamWriter write a byte-order mark at the start of the
                // file.
                using (var writer = new StreamWriter(filePath, false, Encoding.UTF8)) // Sovrascrive il file se esiste
                {
                    // Scrittura dell'intestazione (prima riga)
                    string intestazione = "Id" + separator +
                    "Id_Bilancio" + separator +
                    "Cod_Condominio" + separator +
                    "NomeBreveEsercizio" + separator +
                    "Cod_Tab" + separator +
                    "Nome_Tab" + separator +
                    "Id_ui" + separator +
                    "Cod_Edificio" + separator +
                    "Cod_Scala" + separator +
                    "Interno" + separator +
                    "%PR" + separator +
                    "%IN" + separator +
                    "%USU" + separator +
                    "%NP" + separator +
                    "mill.";
                    writer.WriteLine(intestazione);

                    // Scrittura dei dati
                    foreach (var item in listaPerCsv)
                    {
                        // Rows are sorted by stair and then interno, as strings, so "10" comes
                        // before "2".
                        item.Dettagli = item.Dettagli
                            .OrderBy(x => x.CodScala)
                            .ThenBy(x => x.Interno)
                            .ToList();

                        foreach (var riga in item.Dettagli)
                        {
                            // Every value passes through PulisciTestoPerCsv before being joined
                            // with the separator.
                            string line = string.Join(separator, new string[]{
                            CUtilityImportazione.PulisciTestoPerCsv(item.id),
                            CUtilityImportazione.PulisciTestoPerCsv(item.id_bilancio),
                            CUtilityImportazione.PulisciTestoPerCsv(item.CodCond),
                            CUtilityImportazione.PulisciTestoPerCsv(item.NomeEsercizio),
                            CUtilityImportazione.PulisciTestoPerCsv(item.CodTab),
                            CUtilityImportazione.PulisciTestoPerCsv(item.NomeTab),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.id_ui),
                            CUtilityImportazione.PulisciTestoPerCsv(item.CodEdificio),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.CodScala),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.Interno),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.PercentPR),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.PercentIN),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.PercentUSU),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.PercentNP),
                            CUtilityImportazione.PulisciTestoPerCsv(riga.Mill),
                        });
                            writer.WriteLine(line);
                        }

                    }
                }

            }
            catch (Exception ex)
            {
                result.AssegnaEsitoDaEccezione(ex, $"{System.Reflection.MethodBase.GetCurrentMethod()} : {ex}");
            }

            return result;
        }

        private async Task<CEsitoOperazione> EsportaFilesCSV()
        {
            CEsitoOperazione esito = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");

            try
            {
                await Task.Delay(10);
                // All six writers run even when an earlier one fails, so the folder can end up
                // with some files new and others missing.
                string pPercorsoCartellaFilesCsv = GetCartellaExportCSV();
                CEsitoOperazione esito1 = CGeneratoreCsvImportGeco.GeneraCsvPerGeco<CCondominio>(_listaCondomini, Path.Combine(pPercorsoCartellaFilesCsv, _nomeFileCondomini), ";");
                CEsitoOperazione esito2 = CGeneratoreCsvImportGeco.GeneraCsvPerGeco<CUnitaImmobiliare>(_listaUnitaImmobiliari, Path.Combine(pPercorsoCartellaFilesCsv, _nomeFileUnitaImmobiliari), ";");
                CEsitoOperazione esito3 = CGeneratoreCsvImportGeco.GeneraCsvPerGeco<CNominativo>(_listaNominativi, Path.Combine(pPercorsoCartellaFilesCsv, _nomeFileNominativi), ";");
                CEsitoOperazione esito4 = CGeneratoreCsvImportGeco.GeneraCsvPerGeco<CEsercizio>(_listaEsercizi, Path.Combine(pPercorsoCartellaFilesCsv, _nomeFileEsercizi), ";");
                CEsitoOperazione esito5 = GeneraCsvMillesimiPerGeco(Path.Combine(pPercorsoCartellaFilesCsv, _nomeFileMillesimi), ";");
                CEsitoOperazione esito6 = CGeneratoreCsvImportGeco.GeneraCsvPerGeco<CPianoDeiConti>(_listaPianoDeiConti, Path.Combine(pPercorsoCartellaFilesCsv, _nomeFilePianoDeiConti), ";");

                // Any of the six results not being OK makes the whole export an error.
                if (!((esito1.esito == EsitoOperazioneEnum.ok) && (esito2.esito == EsitoOperazioneEnum.ok) && (esito3.esito == EsitoOperazioneEnum.ok) && (esito4.esito == EsitoOperazioneEnum.ok) && (esito5.esito == EsitoOperazioneEnum.ok)) || (esito6.esito != EsitoOperazioneEnum.ok))
                {
                    esito.descrizione = "Errore nella generazione dei file csv " + esito1.descrizione + esito2.descrizione + esito3.descrizione + esito4.descrizione + esito5.descrizione + esito6.descrizione;
                    esito = AssegnaEsitoErrore(TipoErroreEnum.erroreparametriLogin, "Errore nella generazione dei file csv", "");
                }
            }
            catch (Exception ex)
            {
                esito.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - EliminaFiles");
            }

            return esito;
        }

        /// <summary>
        /// For tax code 12345678901 the code is C12345678901. Units (id_condominio) and fiscal
        /// years point at the condominium through this code.
        /// </summary>
        private void AssegnaCodiceCondominio(CCondominio pCondominio)
        {
            // The ?? applies to the whole concatenation, so a null c_fisc produces just "C".
            pCondominio.codice = "C" + pCondominio.c_fisc?.ToUpper() ?? "";
        }

        /// <summary>
        /// Null parts count as empty strings in the concatenation.
        /// </summary>
        private void AssegnaCodiceNominativo(CNominativo pNominativo)
        {
            // The id is a 9-digit numeric hash of the tax code, VAT number, name and address, so
            // identical data always produces the same id, as in "N" followed by the digits.
            string checkString = pNominativo.CodiceFiscale + pNominativo.PartitaIva + pNominativo.RagioneSociale + pNominativo.Indirizzo;
            string hash = CUtility.GeneraHashNumerico(checkString, 9);

            // The ?? applies to the whole concatenation, which is never null, so it has no effect.
            pNominativo.Id = "N" + hash?.ToUpper() ?? "";
        }

        /// <summary>
        /// The id hashes the condominium code, both names and both dates, so the same condominium
        /// and year always give the same E-prefixed id.
        /// </summary>
        private void AssegnaCodiceEsercizio(CEsercizio pEsercizio)
        {
            string checkString = pEsercizio.id_condominio + pEsercizio.NomeBreve + pEsercizio.NomeEsteso + pEsercizio.DataInizio + pEsercizio.DataFine;
            string hash = CUtility.GeneraHashNumerico(checkString, 18);

            pEsercizio.id = "E" + hash?.ToUpper() ?? "";
        }

        #endregion


        /// <summary>
        /// Besides returning the list, it replaces _listaCondomini and sets _annoRif, and later
        /// steps use both.
        /// </summary>
        public CEsitoOperazione<List<CCondominio>> GetListaCondominiNelFile(string pPercorsoFileCLPC)
        {
            CEsitoOperazione<List<CCondominio>> esitoOperazione = new CEsitoOperazione<List<CCondominio>>(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Rilevazione condomini presenti nel file");

            try
            {
                CEsitoOperazione<string> esitoLetturaFile = CUtility.GetTestoDelFile(pPercorsoFileCLPC);
                esitoOperazione.AggiungiSottoEsito(esitoLetturaFile, true);
                if (!esitoOperazione.IsOk)
                    return esitoOperazione;
                string testoFileCLPC = esitoLetturaFile.datoAggiuntivo;
                // A new list is started here. On error, whatever was read before the failure is
                // still returned in datoAggiuntivo.
                _listaCondomini = new List<CCondominio>();

                // Splitting only on Environment.NewLine means a file with bare LF endings is read
                // as a single line.
                string[] righe = testoFileCLPC.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);

                int countCondomini = 0;
                int indexRiga = 0;
                foreach (var riga in righe)
                {
                    indexRiga++;
                    // Only lines beginning with B are read here, and all other record types are
                    // ignored.
                    if (riga.StartsWith("B"))
                    {
                        countCondomini++;
                        CCondominio condominio = new CCondominio();
                        // Field offsets are 1-based, matching ValoreCampo: the tax code starts at
                        // column 245 and is 11 characters long.
                        condominio.c_fisc = ValoreCampo(riga, 245, 11);
                        // Four characters from column 259 give a municipality code. An unknown
                        // code leaves the place fields empty instead of failing.
                        CComuneGeco comune = CComuneGeco.GetComuneDaCatastale(ValoreCampo(riga, 259, 4));
                        condominio.comune = comune == null ? string.Empty : comune.Descrizione;
                        condominio.provincia = comune == null ? string.Empty : comune.CodiceProvincia;
                        condominio.codice_catastale_comune = comune == null ? string.Empty : comune.CodiceCatastale;
                        // provincia and sigla_provincia both get CodiceProvincia.
                        condominio.sigla_provincia = comune == null ? string.Empty : comune.CodiceProvincia;
                        condominio.nome_cassa1 = "Cassa Contanti presso amministratore";
                        condominio.nome_fondo1 = "Fondo Accantonamento";
                        AssegnaCodiceCondominio(condominio);
                        _listaCondomini.Add(condominio);
                        // The reference year is taken from every B record, so with several
                        // condominiums the last one read sets the year of the initial fiscal year.
                        _annoRif = Int32.Parse(ValoreCampo(riga, 26, 4));
                    }
                }
            }
            catch (Exception ex)
            {
                // A short line or a non-numeric year lands here. Both the returned result and the
                // shared esitoOperazione get the error.
                esitoOperazione.AssegnaEsitoDaEccezione(ex, CUtility.GetFunzioneChiamante() ?? "");
                AggiungiSottoEsitoErrore("Lettura file CLPC", TipoErroreEnum.erroreImprevisto, ex.Message);
            }
            esitoOperazione.datoAggiuntivo = _listaCondomini;
            return esitoOperazione;
        }

        private string getCfSconosciuto(string pSezione, string pFoglio, string pParticella, string pEstParticella, string pSubalterno)
        {
            string coordinateString = pSezione + pFoglio + pParticella + pEstParticella + pSubalterno;
            // The fallback code pads the joined coordinates on the left with X up to 16
            // characters, for example "12" + "345" + "7" becomes "XXXXXXXXXX123457". Codes that
            // begin with XX are later skipped during the registry check. Joined coordinates of 16
            // characters or more are returned unchanged.
            if (coordinateString.Length < 16)
                coordinateString = coordinateString.PadLeft(16, 'X');
            return coordinateString;
        }

        /// <summary>
        /// Reads the B and C records into the first condominium and the unit and contact lists. It
        /// then derives percentages and millesimi from the expense amounts, builds the initial
        /// fiscal year and merges extra records.
        /// </summary>
        private CEsitoOperazione ParsingFileCLPC(string pTestoFileCLPC)
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Parsing file CLPC");
            try
            {
                decimal totaleImportoSpese = 0;
                // Every unit is attached to this first condominium, even when the file holds
                // several B records.
                CCondominio condominio = _listaCondomini[0];

                string[] righe = pTestoFileCLPC.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);

                int indexRiga = 0;
                foreach (var riga in righe)
                {
                    indexRiga++;

                    if (riga.StartsWith("B"))
                    {
                        //RAPPRESENTANTE (cognome)	0	4.1.1	CARATTERE	47	24	70
                        //RAPPRESENTANTE (nome)	0	4.1.1	CARATTERE	71	20	90
                        string cognomeRappresentante = ValoreCampo(riga, 47, 24);
                        string nomeRappresentante = ValoreCampo(riga, 71, 20);
                        string denominazione = ValoreCampo(riga, 142, 60);
                        // The year is read again here, replacing the value from
                        // GetListaCondominiNelFile when the caller supplied the condominiums.
                        _annoRif = Int32.Parse(ValoreCampo(riga, 26, 4));
                        // Each B record writes the first condominium's administrator, so the last
                        // B record wins. With both name parts the value is "nome cognome".
                        // Otherwise the name at column 142 is used, and if that is empty the value
                        // stays unchanged.
                        if(!String.IsNullOrEmpty(cognomeRappresentante) && !String.IsNullOrEmpty(nomeRappresentante))
                            condominio.amministratore = nomeRappresentante + " " + cognomeRappresentante;
                        else if(!string.IsNullOrEmpty(denominazione))
                            condominio.amministratore = ValoreCampo(riga, 142, 60);

                    }
                    else if (riga.StartsWith("C"))
                    {
                        //Unità immobiliare
                        CUnitaImmobiliare ui = new CUnitaImmobiliare();
                        //NCU (Sezione Principale)	0	4.2.1	CARATTERE	72	4	101
                        //NCU (Foglio)	0	4.2.1	CARATTERE	76	5	106
                        //NCU (Particella)	0	4.2.1	CARATTERE	81	5	111
                        //NCU (Estensione particella)	0	4.2.1	CARATTERE	86	4	115
                        //NCU (Subalterno)	0	4.2.1	CARATTERE	90	4	119
                        ui.sezione = ValoreCampo(riga, 72, 4);
                        ui.foglio = ValoreCampo(riga, 76, 5);
                        ui.particella = ValoreCampo(riga, 81, 5);
                        ui.est_particella = ValoreCampo(riga, 86, 4);
                        ui.sub = ValoreCampo(riga, 90, 4);
                        //Codice Fiscale del Proprietario	1	4.4.1	CARATTERE	104	16	119
                        ui.codice_fiscale = ValoreCampo(riga, 104, 16);

                        ui.CodiceFiscalePresente = true;
                        if (String.IsNullOrEmpty(ui.codice_fiscale))
                        {
                            ui.CodiceFiscalePresente = false;
                            if (_request.CreaAnagraficheSenzaCF)
                            {
                                ui.codice_fiscale = getCfSconosciuto(ui.sezione, ui.foglio, ui.particella, ui.est_particella, ui.sub);
                                AggiungiSottoEsitoWarning($"Riga:{indexRiga}", TipoErroreEnum.nonDefinito, $"Mancanza di Codice fiscale dell'unità immobiliare {ui.codice_fiscale} sarà usato il codice fiscale fittizio {ui.codice_fiscale}");
                            }
                            else
                            {
                                AggiungiSottoEsitoWarning($"Riga:{indexRiga}", TipoErroreEnum.nonDefinito, $"Impossibile completare i dati in mancanza di Codice fiscale dell'unità immobiliare {ui.codice_fiscale}");
                                continue;
                            }
                        }
                        ui.id_condominio = condominio.codice;
                        ui.cod_edificio = "A";
                        ui.nome_edificio = "Edificio";
                        ui.cod_scala = "A";
                        ui.nome_scala = "Scala A";
                        // Unlike the MrDoc path, the cadastral type and dwelling type are read
                        // from the record here, while building, stair and floor are fixed
                        // defaults.
                        ui.tipo_cat = ValoreCampo(riga, 71, 1);
                        ui.tipo_ui = "APP";
                        ui.piano = "1";
                        // One character at column 31 gives the dwelling type.
                        ui.tipo_abit = ValoreCampo(riga, 31, 1);

                        CCoordinateCatasto coordinateUICatasto = new CCoordinateCatasto()
                        {
                            sezione = ui.sezione,
                            foglio = ui.foglio,
                            particella = ui.particella,
                            est_particella = ui.est_particella,
                            sub = ui.sub,
                        };
                        // Several C records for one unit, one per holder, share the id and interno
                        // through _chiaviUI.
                        string idUI = GetIdUI(coordinateUICatasto);
                        if (!String.IsNullOrEmpty(idUI))
                            ui.Id = idUI;
                        else
                            throw new Exception($"Errore nel recupero dell'id univoco per l'unità immobiliare {ui.codice_fiscale}");

                        //0 - Proprietario completo(o primo proprietario) 1 - Usufruttuario 2 - Fabbricato in uso gratuito
                        string NCI = ValoreCampo(riga, 120, 1);
                        ui.interno = coordinateUICatasto.interno.ToString();
                        // An empty NCI counts as full owner. Codes 1 (usufruct) and 2 (free use)
                        // both map to IN, and any other value aborts the parse.
                        if (NCI == "0" || NCI == "")
                            ui.ruolo = "PR";
                        else if (NCI == "1")
                            ui.ruolo = "IN";
                        else if (NCI == "2")
                            ui.ruolo = "IN";
                        else
                            throw new Exception($"Errore nel parsing del tipo soggetto nella riga {riga}");

                        ui.id_nominativo = "";
                        ui.cognome = "";
                        ui.nome = "";
                        // Placeholder names show the condominium and coordinates when there is no
                        // tax code, and the code when there is one. They are used for the contact
                        // and then cleared from the unit.
                        if (!ui.CodiceFiscalePresente)
                            ui.ragione_sociale = "NON DEFINITO (cond: " + condominio.c_fisc + " sez:" + ui.sezione + " foglio:" + ui.foglio + " part:" + ui.particella + " sub:" + ui.sub + ")";
                        else
                            ui.ragione_sociale = "NON DEFINITO (" + ui.codice_fiscale + ")";
                        ui.partita_iva = "";

                        // The expense amount comes from column 121 when a tax code is present and
                        // from column 95 otherwise. A parse failure leaves the amount at zero
                        // without any error.
                        if (ui.CodiceFiscalePresente)
                        {
                            // Nine characters from column 121. TryParse uses the current culture,
                            // so which decimal separator is accepted depends on the machine's
                            // settings.
                            string importoSpesaString = ValoreCampo(riga, 121, 9);
                            decimal importoSpesa;
                            decimal.TryParse(importoSpesaString, out importoSpesa);
                            ui.importo_spesa = importoSpesa;
                        }
                        else
                        {
                            string importoSpesaString = ValoreCampo(riga, 95, 9);
                            decimal importoSpesa;
                            decimal.TryParse(importoSpesaString, out importoSpesa);
                            ui.importo_spesa = importoSpesa;
                        }

                        totaleImportoSpese += ui.importo_spesa;

                        // Each unit is stored with its amount. The percentage pass later groups
                        // the whole list.
                        _listaUnitaImmobiliari.Add(ui);

                        // The contact is created from the code and the placeholder name before
                        // they are cleared below. A fallback X code also gets a contact.
                        CEsitoOperazione<CNominativo> esitoNominativo = CreaNominativoDaUI(ui);
                        if (esitoNominativo.esito == EsitoOperazioneEnum.ok)
                        {
                            CNominativo nominativo = esitoNominativo.datoAggiuntivo;
                            ui.id_nominativo = nominativo.Id;
                        }
                        //Non deve più esserci anagrafica unificata
                        ui.codice_fiscale = "";
                        // From here on, id_nominativo is the unit's only link to its holder's
                        // contact.
                        ui.partita_iva = "";
                        ui.ragione_sociale = "";
                        ui.cognome = "";
                        ui.nome = "";
                    }
                }

                // Percentages are calculated only after every C record is read, because each share
                // depends on the totals of all rows for the same unit.
                CEsitoOperazione esitoCalcoloPercentualiProprietà = CalcolaPercentualiProprietaUI();
                // Failures in the follow-up steps are logged as error entries, but result stays ok
                // and the parse still counts as done.
                if (esitoCalcoloPercentualiProprietà.esito != EsitoOperazioneEnum.ok)
                {
                    AggiungiSottoEsitoErrore("Calcolo percentuali proprietà", TipoErroreEnum.erroreImprevisto, $"Errore nel calcolo delle percentuali di proprietà {esitoCalcoloPercentualiProprietà.descrizione}");
                }
                CEsitoOperazione esitoCreazioneEsercizio = CreaEsercizio(condominio);
                if (esitoCreazioneEsercizio.esito != EsitoOperazioneEnum.ok)
                {
                    AggiungiSottoEsitoErrore("Creazione esercizio", TipoErroreEnum.erroreImprevisto, $"Errore nella creazione dell'esercizio {esitoCreazioneEsercizio.descrizione}");
                }

                foreach (var ui in _listaUnitaImmobiliari)
                {
                    AssegnaIndirizzoCondominioANominativo(ui);
                }

                CEsitoOperazione esitoCompletaAnagraficheDaAltreSorgenti = CompletaAnagraficheDaAltreSorgenti(condominio);
                if (esitoCompletaAnagraficheDaAltreSorgenti.esito != EsitoOperazioneEnum.ok)
                {
                    AggiungiSottoEsitoErrore("Completamento dati anagrafici da altre sorgenti", TipoErroreEnum.erroreImprevisto, $"Errore nell'elaborazione {esitoCompletaAnagraficheDaAltreSorgenti.descrizione}");
                }

            }
            catch (Exception ex)
            {
                // A throw from any record, such as a short line, a bad year, an unknown NCI or a
                // missing id, abandons the remaining lines. Units already added stay in the lists.
                result.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - ParsingFileCLPC");
                AggiungiSottoEsitoErrore("Lettura file CLPC", TipoErroreEnum.erroreImprevisto, ex.Message);
            }

            return result;
        }

        /// <summary>
        /// Merges the caller's extra contact records by tax code. Matching contacts are
        /// overwritten, matching units get the name, and unmatched records are added as new
        /// contacts.
        /// </summary>
        private CEsitoOperazione CompletaAnagraficheDaAltreSorgenti(CCondominio pCondominio)
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
            try
            {
                if (_request.AnagraficheUlteriori == null || _request.AnagraficheUlteriori.Count == 0)
                    return result;

                // cfAggiunti collects the extra codes already used, so each extra record is either
                // merged or added, never both.
                List<string> cfAggiunti = new List<string>();
                foreach (var nominativo in _listaNominativi)
                {
                    // Extra records are matched on tax code, ignoring case. Every contact field is
                    // overwritten, including with empty values from the extra record.
                    CNominativo nominativoUlteriori = _request.AnagraficheUlteriori.FirstOrDefault(x => x.CodiceFiscale.Equals(nominativo.CodiceFiscale, StringComparison.OrdinalIgnoreCase));
                    if (nominativoUlteriori != null)
                    {
                        nominativo.Titolo = nominativoUlteriori.Titolo;
                        nominativo.RagioneSociale = nominativoUlteriori.RagioneSociale;
                        nominativo.Indirizzo = nominativoUlteriori.Indirizzo;
                        nominativo.NumeroCivico = nominativoUlteriori.NumeroCivico;
                        nominativo.Cap = nominativoUlteriori.Cap;
                        nominativo.Citta = nominativoUlteriori.Citta;
                        nominativo.Provincia = nominativoUlteriori.Provincia;
                        nominativo.CodiceNazione = nominativoUlteriori.CodiceNazione;
                        nominativo.Email1 = nominativoUlteriori.Email1;
                        nominativo.Email2 = nominativoUlteriori.Email2;
                        nominativo.Tel1 = nominativoUlteriori.Tel1;
                        nominativo.Tel2 = nominativoUlteriori.Tel2;
                        nominativo.Tel3 = nominativoUlteriori.Tel3;
                        nominativo.Fax = nominativoUlteriori.Fax;
                        nominativo.Pec = nominativoUlteriori.Pec;
                        nominativo.IndirizzoPostale = nominativoUlteriori.IndirizzoPostale;
                        nominativo.NumeroCivicoPostale = nominativoUlteriori.NumeroCivicoPostale;
                        nominativo.CapPostale = nominativoUlteriori.CapPostale;
                        nominativo.CittaPostale = nominativoUlteriori.CittaPostale;
                        nominativo.ProvinciaPostale = nominativoUlteriori.ProvinciaPostale;
                        nominativo.CodiceNazionePostale = nominativoUlteriori.CodiceNazionePostale;
                        nominativo.CompletatoDaSorgentiEsterne = true;
                        if (!cfAggiunti.Contains(nominativoUlteriori.CodiceFiscale))
                            cfAggiunti.Add(nominativoUlteriori.CodiceFiscale);
                    }

                }

                foreach (var ui in _listaUnitaImmobiliari)
                {
                    // A null CodiceFiscale in an extra record throws on Equals, and the whole
                    // merge is reported as an error.
                    CNominativo nominativoUlteriori = _request.AnagraficheUlteriori.FirstOrDefault(x => x.CodiceFiscale.Equals(ui.codice_fiscale, StringComparison.OrdinalIgnoreCase));
                    if (nominativoUlteriori != null)
                    {
                        // Only the display name is copied to the unit. Only units that still hold
                        // a tax code can match here.
                        ui.ragione_sociale = nominativoUlteriori.RagioneSociale;
                        if (!cfAggiunti.Contains(nominativoUlteriori.CodiceFiscale))
                            cfAggiunti.Add(nominativoUlteriori.CodiceFiscale);
                    }
                }

                // Extra records whose tax code matched neither a nominativo nor a unit are added
                // as separate contacts with their own hashed id.
                List<CNominativo> nominativiNonCondomini = _request.AnagraficheUlteriori.Where(x => !cfAggiunti.Contains(x.CodiceFiscale)).ToList();
                foreach (var nominativo in nominativiNonCondomini)
                {
                    AssegnaCodiceNominativo(nominativo);
                    _listaNominativi.Add(nominativo);
                }

            }
            catch (Exception ex)
            {
                result.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - CompletaAnagraficheDaAltreSorgenti");
            }

            return result;
        }

        /// <summary>
        /// Splits a cadastral address shaped like "COMUNE(XX) VIA NOME n. 12/A Piano 2" into its
        /// parts. Any other shape, including a street not starting with VIA, returns (false, null).
        /// A null input is caught and gives the same result.
        /// </summary>
        private (bool, CDatiIndirizzo) DecodificaIndirizzoCatasto(string indirizzo)
        {
            (bool, CDatiIndirizzo) result = (false, null);

            string pattern = @"^(?<comune>[\w\s`]+)\((?<provincia>[A-Z]+)\)\s(?<indirizzo>VIA[\w`\s]+)\sn\.\s(?<civico>\d+\/?[A-Z]?)\sPiano\s(?<piano>[\w-]+)$";

            try
            {
                Match match = Regex.Match(indirizzo, pattern);

                if (match.Success)
                {
                    result.Item1 = true;
                    result.Item2 = new CDatiIndirizzo()
                    {
                        comune = match.Groups["comune"].Value,
                        sigla_provincia = match.Groups["provincia"].Value,
                        indirizzo = match.Groups["indirizzo"].Value,
                        civico = match.Groups["civico"].Value,
                        piano = match.Groups["piano"].Value,
                    };
                }
            }
            catch (Exception)
            {                
                result.Item1 = false;
                result.Item2 = null;
            }



            return result;
        }


        /// <summary>
        /// From the CLPC expense amounts, derives each holder's percentage within one unit and
        /// role, and each unit's millesimi of the whole condominium.
        /// </summary>
        private CEsitoOperazione CalcolaPercentualiProprietaUI()
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");
            try
            {
                decimal totImportoSpese = 0;
                foreach (var item in _listaUnitaImmobiliari)
                    totImportoSpese += item.importo_spesa;
                // Debug-only entries go to the shared esitoOperazione, not to result.
                if(CIstanzaScraping.modalitaDebug)
                    esitoOperazione.AggiungiEsitoSoggetto("Totale", EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Spesa complessiva = " + totImportoSpese.ToString("N"));
                // Raggruppa per coordinate catastali e ruolo e somma le spese delle unità immobiliari
                var totaliPerUI = _listaUnitaImmobiliari.GroupBy(unita => new { unita.sezione, unita.foglio, unita.particella, unita.est_particella, unita.sub, unita.ruolo })
                    .Select(gruppo => new {
                        gruppo.Key.sezione,
                        gruppo.Key.foglio,
                        gruppo.Key.particella,
                        gruppo.Key.est_particella,
                        gruppo.Key.sub,
                        gruppo.Key.ruolo,
                        totale_spesa_ui = gruppo.Sum(unita => unita.importo_spesa)
                    })
                    .ToList();

                foreach (var item in totaliPerUI)
                {
                    string uicat = $"{item.sezione}/{item.foglio}/{item.particella}/{item.est_particella}/{item.sub}";
                    if (CIstanzaScraping.modalitaDebug)
                        esitoOperazione.AggiungiEsitoSoggetto(uicat, EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Spesa complessiva per UI " + uicat + " = " + item.totale_spesa_ui.ToString("N"));
                    // Units with a zero or negative total are skipped and keep whatever percentage
                    // they had before, which is zero for CLPC rows.
                    if (item.totale_spesa_ui <= 0)
                        continue;
                    // The rows of this group, in list order, are the holders whose amounts add up
                    // to item.totale_spesa_ui.
                    List<CUnitaImmobiliare> unitaInCondominio = _listaUnitaImmobiliari
                        .Where(x => x.sezione.Equals(item.sezione) && x.foglio.Equals(item.foglio) && x.particella.Equals(item.particella) && x.est_particella.Equals(item.est_particella) && x.sub.Equals(item.sub) && x.ruolo.Equals(item.ruolo))
                        .ToList();

                    // Share of the whole condominium's expense held by this cadastral unit (all
                    // its roles), in thousandths: e.g. 250 out of a total of 1000 gives 250 millesimi.
                    // totImportoSpese is above zero here, since this group's total is positive and
                    // every amount parsed through TryParse is added in.
                    decimal millesimiDellaMaggioreProprietà = totaliPerUI.Where(x => x.sezione == item.sezione && x.foglio == item.foglio && x.particella == item.particella && x.est_particella == item.est_particella && x.sub == item.sub).Sum(x => x.totale_spesa_ui) / totImportoSpese * 1000;

                    // Only the first unit matching the coordinates receives mill_pr: the unit's
                    // share over all its roles (PR and IN groups write the same value).
                    MettiMillesimiProprietaInListesAMillesimi(item.sezione, item.foglio, item.particella, item.est_particella, item.sub, millesimiDellaMaggioreProprietà);

                    decimal totalePerCheck = 0;
                    foreach (CUnitaImmobiliare unita in unitaInCondominio)
                    {
                        // Each holder's share of the unit's total for the same role, as a
                        // percentage: with amounts 300 and 100 the shares are 75 and 25. The value
                        // keeps full decimal precision, so for example three equal holders each
                        // get 33.333…, which sums to 99.999… and is then passed to redistribution.
                        unita.percentuale_proprieta = unita.importo_spesa / item.totale_spesa_ui * 100;
                        totalePerCheck = totalePerCheck + unita.percentuale_proprieta;
                        // The strings are written at this step, and written again after any
                        // redistribution below.
                        AssegnaStringheAMillesimi(unita);
                    }
                    // Arrotonda le percentuali alla seconda cifra decimale se non equivalgono a 100
                    if (totalePerCheck != 100.00M)
                    {
                        // Se la differenza è maggiore di 1% significa che c'è stato un errore altrimenti è per gli arrotondamenti delle cifre decimali
                        if (Math.Abs(100 - totalePerCheck) > 1)
                            throw new Exception($"Errore nel calcolo delle percentuali di proprietà per l'unità catastale {item.sezione} {item.foglio} {item.particella} {item.est_particella} {item.sub} " + $"la somma delle percentuali di proprietà è {totalePerCheck} invece di 100");
                        // DistribuisciDifferenza is expected to return values to two decimals that
                        // sum to exactly 100, in the same order as unitaInCondominio, because the
                        // results are written back by index.
                        List<decimal> percentualiAggiustate_1 = CUtilityImportazione.DistribuisciDifferenza(unitaInCondominio.Select(x => x.percentuale_proprieta).ToList(), 100, 2);
                        for (int i = 0; i < percentualiAggiustate_1.Count; i++)
                        {
                            unitaInCondominio[i].percentuale_proprieta = percentualiAggiustate_1[i];
                            AssegnaStringheAMillesimi(unitaInCondominio[i]);
                        }
                    }

                    decimal totaleFinaleVerifica = unitaInCondominio.Sum(x => x.percentuale_proprieta);
                    // If the adjusted values still do not add up to 100 exactly, the calculation
                    // stops with an error instead of exporting inconsistent shares.
                    if (totaleFinaleVerifica != 100.00M)
                        throw new Exception($"Errore nel calcolo delle percentuali di proprietà per l'unità catastale {item.sezione} {item.foglio} {item.particella} {item.est_particella} {item.sub} " +
                                $"la somma delle percentuali di proprietà è {totaleFinaleVerifica}% invece di 100%");
                }
            }
            catch (Exception ex)
            {
                result.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - CalcolaPercentualiProprietaUI");
            }
            return result;
        }

        /// <summary>
        /// Scales the values so they add up to pValoreTotale, each rounded to two decimals. For
        /// example, 1, 1, 1 scaled to 100 gives 33.33 each, and the missing 0.01 goes to the first
        /// largest value, giving 33.34, 33.33, 33.33. An empty or all-zero list throws
        /// DivideByZeroException. decimal.Round uses banker's rounding, so 0.125 becomes 0.12.
        /// </summary>
        public List<decimal> DistribuisciProRata(decimal pValoreTotale, List<decimal> pListaValori)
        {
            // Sommiamo i valori originali
            decimal totale = pListaValori.Sum();

            // Calcoliamo un fattore di correzione
            decimal fattoreCorrezione = pValoreTotale / totale;

            // Distribuiamo il valore totale in base ai fattori e arrotondiamo a due decimali
            List<decimal> listaCorretti = pListaValori
                .Select(x => decimal.Round(x * fattoreCorrezione, 2))
                .ToList();

            // Correzione dell'eventuale differenza dovuta agli arrotondamenti
            decimal totaleCorretti = listaCorretti.Sum();

            if(totaleCorretti != pValoreTotale)
            {
                decimal differenzaDaDistibuire = pValoreTotale - totaleCorretti;

                // La differenza (pochi centesimi) va tutta al valore maggiore
                listaCorretti[listaCorretti.IndexOf(listaCorretti.Max())] += differenzaDaDistibuire;
            }
            return listaCorretti;
        }

        /// <summary>
        /// Adds one initial fiscal year covering all of _annoRif, written as dd/MM/yyyy. The / in
        /// that format is replaced by the current culture's date separator.
        /// </summary>
        private CEsitoOperazione CreaEsercizio(CCondominio pCondominio)
        {
            CEsitoOperazione result = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");

            try
            {
                CEsercizio esercizio = new CEsercizio()
                {
                    id_condominio = pCondominio.codice,
                    TipoEs = "INI",
                    NomeBreve = "INIZIALE",
                    NomeEsteso = "INIZIALE",
                    DataInizio = new DateTime(_annoRif, 1, 1).ToString("dd/MM/yyyy"),
                    DataFine = new DateTime(_annoRif, 12, 31).ToString("dd/MM/yyyy"),
                };
                // The id is assigned after the fields are set, because it is hashed from them.
                AssegnaCodiceEsercizio(esercizio);
                _listaEsercizi.Add(esercizio);
            }
            catch (Exception ex)
            {
                result.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - CreaEsercizio");
            }

            return result;
        }


        private CEsitoOperazione<CNominativo> CreaNominativoDaUI(CUnitaImmobiliare pUI)
        {
            CEsitoOperazione<CNominativo> result;
            try
            {
           
                // Only the identity fields are copied. Address and contact fields start empty and
                // are filled later by the callers or by the extra-record merge.
                CNominativo nominativo = new CNominativo()
                {                
                    CodiceFiscale = pUI.codice_fiscale,
                    Cognome = pUI.cognome,
                    Nome = pUI.nome,
                    RagioneSociale = pUI.ragione_sociale,
                    PartitaIva = pUI.partita_iva,
                };

                if (String.IsNullOrEmpty(nominativo.CodiceFiscale))
                {
                    // A missing tax code returns an error result, so callers leave id_nominativo
                    // empty for that unit.
                    return CEsitoOperazione<CNominativo>.CreaEsitoErrore("Codice fiscale non valorizzato");
                }

                // Nominativi are deduplicated on an exact, case-sensitive tax code match. A repeat
                // keeps the existing Id, and the repeat's values are copied onto the stored entry
                // through reflection.
                CNominativo nominativoCheck = _listaNominativi.FirstOrDefault(x => x.CodiceFiscale.Equals(nominativo.CodiceFiscale));
                if (nominativoCheck == null)
                {
                    AssegnaCodiceNominativo(nominativo);
                    _listaNominativi.Add(nominativo);
                }
                else
                {
                    nominativo.Id = nominativoCheck.Id;
                    CUtilityImportazione.AggiornaOggettoConReflection(nominativoCheck, nominativo);                    
                }
                result = CEsitoOperazione<CNominativo>.CreaEsitoOK(nominativo);

            }
            catch (Exception ex)
            {
                result = CEsitoOperazione<CNominativo>.CreaEsitoErrore($"Errore imprevisto in {CUtility.GetFunzioneChiamante("CreaNominativoDaUI")} - '{ex}'");
            }
            return result;
        }

        /// <summary>
        /// For each condominium, goes to the home page, logs in if needed and switches to acting
        /// for its tax code. The name returned by the switch is stored in condominio.nome.
        /// </summary>
        private async Task<CEsitoOperazione> CompletaCondomini()
        {
            CEsitoOperazione esito = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "");

            try
            {
                foreach (CCondominio condominio in _listaCondomini)
                {
                    // Cancellation is checked only before each condominium, so one already in
                    // progress finishes its steps.
                    if (cancellationToken.IsCancellationRequested)
                    {
                        AssegnaEsitoErrore(TipoErroreEnum.erroreNavigazioneSitoAdE, "Procedura interrotta dall'utente");
                        break;
                    }

                    // Each condominium starts again from the portal home page, so the login check
                    // and user switch run in a known state.
                    await formRef.NavigaVersoPagina("https://portale.agenziaentrate.gov.it/PortaleWeb/home", 30);

                    CEsitoOperazione esitoLogin = await gestoreLogin.EseguiLoginSeNecessario(loginData, true);
                    if (esitoLogin.esito != EsitoOperazioneEnum.ok)
                    {
                        // A login failure is recorded through AssegnaEsitoErrore, and the loop
                        // moves on to the next condominium, which tries the login again.
                        AssegnaEsitoErrore(TipoErroreEnum.erroreparametriLogin, esitoLogin.descrizione);
                    }
                    else
                    {
                        CEsitoOperazione esitoCambioUtenza = await gestoreCassettoFiscale.SelezionaTipoUtenzaComeIncaricato(condominio.c_fisc, true);
                        if (esitoCambioUtenza.esito != EsitoOperazioneEnum.ok)
                        {
                            // A failed switch marks the returned result as errore, but the
                            // remaining condominiums are still processed.
                            esito.AssegnaEsito(EsitoOperazioneEnum.errore, TipoErroreEnum.erroreNavigazioneSitoAdE, esitoCambioUtenza.descrizione);
                        }
                        else
                            condominio.nome = esitoCambioUtenza.datoAggiuntivo as string;
                    }

                }
            }
            catch (Exception ex)
            {
                esito.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - CompletaCondomini ");
            }

            return esito;
        }

        private string GetFoglioCatastoPerVerifica(CUnitaImmobiliare ui)
        {
            if (!String.IsNullOrEmpty(ui.sezione) && !String.IsNullOrEmpty(ui.foglio))
            {
                // When the section resolves as a cadastral municipality code, it is left out of
                // the sheet. Otherwise it is sent as "sezione/foglio", for example "B/12".
                CComuneGeco comune = CComuneGeco.GetComuneDaCatastale(ui.sezione);
                if(comune != null)
                    return ui.foglio ?? "";
                else
                    return ui.sezione + "/" + ui.foglio;
            }
            else
            if (!String.IsNullOrEmpty(ui.foglio))
                return ui.foglio ?? "";
            else
            if (!String.IsNullOrEmpty(ui.sezione))
                return ui.sezione ?? "";
            else
                return string.Empty;
        }

        private string GetParticellaCatastoPerVerifica(CUnitaImmobiliare ui)
        {
            // The particella "0000" is treated as absent. When an extension is present it is
            // appended as "particella/estensione", for example "123/4".
            string particella = ui.particella == "0000" ? "" : ui.particella;
            if (!String.IsNullOrEmpty(particella) && !String.IsNullOrEmpty(ui.est_particella))
                return particella + "/" + ui.est_particella;
            else
            if (!String.IsNullOrEmpty(particella))
                return particella ?? "";
            else
            if (!String.IsNullOrEmpty(ui.est_particella))
                return ui.est_particella ?? "";
            else
                return string.Empty;
        }

        // metodo di comodo per rilevare il soggetto per fare debug
        private string GetRiferimentoNominativo(CUnitaImmobiliare ui)
        {
            // The result is the id, " - " and the tax code. When the unit has an id, the surname
            // and first name of the first contact with the same code are appended.
            string result = "";
            result = ui.Id + " - " + ui.codice_fiscale;
            if(!string.IsNullOrEmpty(ui.Id))
            {
                CNominativo temp = _listaNominativi.FirstOrDefault(x=>x.CodiceFiscale == ui.codice_fiscale);
                if (temp != null)
                    result = result + " " + temp.Cognome + " " + temp.Nome;
            }
            return result;
        }

        /// <summary>
        /// Reads the subject results of the cadastral check, whose datoAggiuntivo holds registry
        /// rows. Each row's surname and first name are written onto every unit with the same tax
        /// code and onto that unit's contact.
        /// </summary>
        private void CompletaDatiAnagraficiDaEsitiCatasto(CEsitoOperazione esitoVerifica)
        {
            foreach (CEsitoSoggetto soggetto in esitoVerifica.listaEsitiSoggetti)
            {
                if (soggetto.datoAggiuntivo != null)
                {
                    // Subjects whose datoAggiuntivo has another type are skipped. That is why the
                    // test branch deserializes it back into this list type.
                    if (soggetto.datoAggiuntivo is List<CRigaTabellaCatasto> dati)
                    {
                        foreach (CRigaTabellaCatasto dato in dati)
                        {
                            // Registry rows without a tax code cannot be linked to any unit.
                            if (String.IsNullOrEmpty(dato.codice_fiscale))
                                continue;
                            {
                                foreach (CUnitaImmobiliare ui in _listaUnitaImmobiliari)
                                {
                                    if (ui.codice_fiscale == "AAABBB00A01Z000Z")
                                    {
                                        Console.Write("AAABBB00A01Z000Z");
                                    }
                                    // Matching relies on ui.codice_fiscale. CLPC units have this
                                    // cleared during parsing, so only units that still keep their
                                    // code get updated.
                                    if (ui.codice_fiscale != dato.codice_fiscale)
                                        continue;
                                    ui.cognome = dato.cognome;
                                    ui.nome = dato.nome;
                                    // ragione_sociale becomes the surname, a space and the first
                                    // name, for both the unit and its contact, replacing any
                                    // placeholder or company name.
                                    ui.ragione_sociale = ui.cognome + " " + ui.nome;
                                    // Aggiornare anche eventuale nominativo collegato
                                    CNominativo nominativo = _listaNominativi.FirstOrDefault(x => x.Id == ui.id_nominativo);
                                    if (nominativo != null)
                                    {
                                        nominativo.Cognome = dato.cognome;
                                        nominativo.Nome = dato.nome;
                                        nominativo.RagioneSociale = nominativo.Cognome + " " + nominativo.Nome;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        private void AssegnaIndirizzoCondominioANominativo(CUnitaImmobiliare ui)
        {
            if (String.IsNullOrEmpty(ui.codice_fiscale))
                return;
            CNominativo nominativo = _listaNominativi.FirstOrDefault(x => x.CodiceFiscale == ui.codice_fiscale);
            // Contacts filled from external sources keep their own address. FirstOrDefault can
            // return null here, and that null is dereferenced before the later null check is
            // reached.
            if (nominativo.CompletatoDaSorgentiEsterne)//Se il nominativo ha completamento favorevole da sorgenti esterne non lo valorizzo
                return;
            CCondominio condominio = _listaCondomini.FirstOrDefault(x => x.codice == ui.id_condominio);
            if(condominio == null || nominativo == null)
            {
                SegnalaAnomalia("In 'AssegnaIndirizzoCondominioANominativo' non trovato condominio e/o nominativo");
            }
            else
            {
                // The contact gets the condominium's street, number, postcode, town and province
                // with country IT. The condominium is found through the unit's id_condominio.
                nominativo.Indirizzo = condominio.indirizzo;
                nominativo.NumeroCivico = condominio.civico;
                nominativo.Cap = condominio.cap;
                nominativo.Citta = condominio.comune;
                nominativo.Provincia = condominio.provincia;
                nominativo.CodiceNazione = "IT";
            }
        }

        /// <summary>
        /// Builds one request per condominium listing the units with a usable tax code, then runs
        /// the check with this run's login and licence data and saves the result as JSON. It then
        /// copies registry names onto units and contacts and adds every subject result to
        /// esitoOperazione.
        /// </summary>
        private async Task<CEsitoOperazione> CompletaUnitaImmobiliariTramiteCatastoAdE()
        {
            CEsitoOperazione esito = new CEsitoOperazione(EsitoOperazioneEnum.ok, TipoErroreEnum.nonDefinito, "Verifica con catasto Ade");

            try
            {
                List<CDatiCatastali_Richiesta> listaCondominiDaVerificare = new List<CDatiCatastali_Richiesta>();
                foreach (CCondominio condominio in _listaCondomini)
                {
                    CDatiCatastali_Richiesta richiestaCondominio = new CDatiCatastali_Richiesta()
                    {
                        id_condominio = condominio.codice,
                        cf_condominio = condominio.c_fisc,
                    };
                    listaCondominiDaVerificare.Add(richiestaCondominio);
                    // The inner loop goes over all units without filtering on id_condominio, so
                    // each request lists every unit that passes the code checks.
                    foreach (CUnitaImmobiliare ui in _listaUnitaImmobiliari)
                    {
                        AssegnaIndirizzoCondominioANominativo(ui);
                        // Fallback codes made from coordinates start with XX and are not sent to
                        // the registry, and neither are codes that fail the format check.
                        if (ui.codice_fiscale.StartsWith("XX"))
                            continue;
                        if (!CUtility.VerificaCodiceFiscale(ui.codice_fiscale))
                            continue;
                        CDatiCatastaliUI_Richiesta richiestaUI = new CDatiCatastaliUI_Richiesta()
                        {
                            id_richiesta = ui.GetChiave(),
                            codice_catastale_comune = condominio.codice_catastale_comune,
                            cf_proprietario = ui.codice_fiscale.Trim(),
                            sezione = ui.sezione,
                            foglio = GetFoglioCatastoPerVerifica(ui),
                            particella = GetParticellaCatastoPerVerifica(ui),
                            sub = ui.sub,
                            tipoUnita = ui.tipo_cat,
                            sigla_provincia = condominio.sigla_provincia,
                            percentuale_proprieta = ui.percentuale_proprieta,
                        };
                        // A condominium whose units are all skipped is still sent, with an empty
                        // unit list.
                        richiestaCondominio.listaUI.Add(richiestaUI);
                    }
                }
                // The JSON sits in the export folder that is zipped later, so it is included in
                // the zip.
                string fileName = Path.Combine(GetCartellaExportCSV(), _nomeFileJsonVerificaCatasto);
                CEsitoOperazione esitoVerifica;
                // When IsTesting is false, a real verification runs and its result is saved as
                // JSON. Otherwise the result is read back from that file, and each datoAggiuntivo
                // is deserialized again into catasto rows, because after the JSON round trip it is
                // no longer typed.
                if (!IsTesting())
                {
                    // Without a username there is no login, so the check returns a warning instead
                    // of an error and the import continues.
                    if (string.IsNullOrEmpty(loginData.UserName))
                    {
                        esito = new CEsitoOperazione(EsitoOperazioneEnum.avviso, TipoErroreEnum.nonDefinito, $"Impossibile effettuare verifiche catasto con AdE senza dati di login.");
                        return esito;
                    }
                    esitoVerifica = await gestoreDatiCatastali.EffettuaVerifica(loginData.UserName, loginData.Password, loginData.CodicePin, loginData.CodiceSegreto, listaCondominiDaVerificare, cancellationToken,
                        CodiceLicenza, PasswordLicenza, AttivaVerificaLicenza, MostraBrowser, progress);
                    // A failed check is thrown and caught below. Nothing is saved and no names
                    // change, and the caller records the error and still goes on to the export.
                    if (!esitoVerifica.IsOk)
                    {
                        throw new Exception($"Errore nella verifica catastale {esitoVerifica.descrizione}");
                    }    
                    var json = JsonConvert.SerializeObject(esitoVerifica, Formatting.Indented);
                    File.WriteAllText(fileName, json);
                }
                else
                {
                    var json = File.ReadAllText(fileName);        
                    esitoVerifica = JsonConvert.DeserializeObject<CEsitoOperazione>(json);
                    foreach (var esitoSoggetto in esitoVerifica.listaEsitiSoggetti)
                    {
                        if(esitoSoggetto.datoAggiuntivo != null)
                            esitoSoggetto.datoAggiuntivo = JsonConvert.DeserializeObject<List<CRigaTabellaCatasto>>(esitoSoggetto.datoAggiuntivo.ToString());
                    }
                }
                
                CompletaDatiAnagraficiDaEsitiCatasto(esitoVerifica);

                foreach (var item in esitoVerifica.listaEsitiSoggetti)
                {
                    // Subject results go to the run's esitoOperazione, while the esito returned
                    // here stays the summary for the caller.
                    esitoOperazione.AggiungiEsitoSoggetto(item, true);
                }
            }
            catch (Exception ex)
            {
                esito.AssegnaEsitoDaEccezione(ex, "CGestoreImportDatiGeco - CompletaCondomini ");
            }

            return esito;
        }

        #endregion

        #region Utilities
        private string ValoreCampo(string pRiga, int pPosizioneInizio, int pLunghezza)
        {
            // Positions follow the 1-based fixed-record layout of the file. Substring throws if a
            // line is shorter than start plus length, and the caller's catch then aborts the whole
            // parse.
            return pRiga.Substring(pPosizioneInizio - 1, pLunghezza).Trim();
        }

        private string FormattaDecimal(decimal pValore)
        {
            // A new CultureInfo is created on each call, so changing its NumberFormat does not
            // affect any other code.
            CultureInfo culture = new CultureInfo("it-IT");
            NumberFormatInfo format = culture.NumberFormat;
            format.NumberDecimalSeparator = ",";
            format.NumberGroupSeparator = "";
            // Format "N" gives two decimals with a comma and no grouping, so 1234.5 becomes
            // "1234,50". Redefining NumberDecimalSeparator restates the existing it-IT value.
            return pValore.ToString("N", format);
        }

        /// <summary>
        /// Puts the same two-decimal text into the three share fields. For example, 33.3333 gives
        /// "33,33".
        /// </summary>
        private void AssegnaStringheAMillesimi(CUnitaImmobiliare pUnita)
        {
            pUnita.percent_reg = FormattaDecimal(pUnita.percentuale_proprieta);
            pUnita.percent_det = pUnita.percent_reg;
            pUnita.percent_bil = pUnita.percent_reg;
        }

        private void MettiMillesimiProprietaInListesAMillesimi(string pSezione, string pFoglio, string pParticella, string pEstParticella, string pSubalterno, decimal pMillesimiUI)
        {
            // Coordinates are compared with ==, so null and empty values differ. The role plays no
            // part in the match.
            CUnitaImmobiliare unita = _listaUnitaImmobiliari.Where(x => x.sezione == pSezione && x.foglio == pFoglio &&
                x.particella == pParticella && x.est_particella == pEstParticella && x.sub == pSubalterno).FirstOrDefault();
            if(unita!=null)
                unita.mill_pr = FormattaDecimal(pMillesimiUI);
        }

        #endregion

    }
}
