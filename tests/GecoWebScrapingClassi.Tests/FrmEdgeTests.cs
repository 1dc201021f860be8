using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using GecoWebScraping.Classi;
using PortaleAdE;
using PortaleBancoPosta;
using Xunit;

namespace GecoWebScrapingClassi.Tests
{
    /// <summary>The calls the program makes on the session's browser form.</summary>
    public class FrmEdgeTests
    {
        private static List<CSoggettoFiscale> Soggetti(params string[] pCf)
        {
            return pCf.Select(cf => new CSoggettoFiscale { cf_piva = cf }).ToList();
        }

        [Fact]
        public async Task IndirizzoTelematico_LeggeEImpostaIlCodiceDestinatario()
        {
            using (var ambiente = new CAmbienteProva())
            {
                CEsitoOperazione stato = await ambiente.Form.OttieniStatoAssociazioneSDIAsync(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    Soggetti("80012345676", "91234567898"), new CancellationTokenSource());
                Assert.Equal(TipoErroreEnum.NessunCodiceSDIAssociato, stato.listaEsitiSoggetti.Single(s => s.identificativoSoggetto == "80012345676").codiceErrore);
                CEsitoSoggetto altro = stato.listaEsitiSoggetti.Single(s => s.identificativoSoggetto == "91234567898");
                Assert.Equal(TipoErroreEnum.CodiceSDIAssociatoNonCoerente, altro.codiceErrore);
                Assert.Equal("ABC1234", altro.datoAggiuntivo);

                CEsitoOperazione imposta = await ambiente.Form.SettaAssociazioneSDIAsync(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    Soggetti("80012345676", "91234567898"), "xyz9876", new CancellationTokenSource());
                Assert.True(imposta.IsOk, imposta.ToString());
                Assert.Equal("XYZ9876", ambiente.Portale.Dati.IndirizziTelematici["80012345676"]);
                Assert.Equal("XYZ9876", ambiente.Portale.Dati.IndirizziTelematici["91234567898"]);
            }
        }

        [Fact]
        public void OttieniFileF24Sync_RestituisceIVersamentiDelDelegante()
        {
            using (var ambiente = new CAmbienteProva())
            {
                CEsitoOperazione senzaDelega = ambiente.Form.OttieniFileF24Sync(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin, "80012345676", "",
                    new DateTime(2025, 1, 1), new DateTime(2025, 12, 31), TipoFileF24Enum.VersamentiCassettoFiscale, FormatoFile.XLS, new CancellationTokenSource());
                Assert.Equal(EsitoOperazioneEnum.errore, senzaDelega.esito);
                Assert.Contains("delega", senzaDelega.descrizione);

                ambiente.Portale.Dati.Deleghe.Add(new CDelegaPortale { CodiceFiscaleCondominio = "80012345676", Intermediario = "RSSMRA80A01H501U" });
                CEsitoOperazione esito = ambiente.Form.OttieniFileF24Sync(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin, "80012345676", "",
                    new DateTime(2025, 1, 1), new DateTime(2025, 12, 31), TipoFileF24Enum.SaldiEstrail, FormatoFile.XLS, new CancellationTokenSource());
                Assert.Equal(EsitoOperazioneEnum.Completata, esito.esito);
                string[] righe = Encoding.UTF8.GetString(Convert.FromBase64String((string)esito.datoAggiuntivo)).Split(new[] { Environment.NewLine }, StringSplitOptions.None);
                Assert.Equal("17/02/2025;1040;2025;200,00;0,00", righe[1]);
                Assert.Equal(4, righe.TakeWhile(r => r.Length > 0).Count());
                Assert.Contains("6099;2024;80,00", righe);
            }
        }

        [Fact]
        public async Task VerificaDatiCatastaliAsync_RiportaGliIntestatariDelCatasto()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var richiesta = new CDatiCatastali_Richiesta { id_condominio = 1, cf_condominio = "80012345676" };
                richiesta.listaUI.Add(new CDatiCatastaliUI_Richiesta { id_richiesta = "U1", codice_catastale_comune = "H501", foglio = "12", particella = "345", sub = "1", cf_proprietario = "BNCLGU75C12F205Q" });
                richiesta.listaUI.Add(new CDatiCatastaliUI_Richiesta { id_richiesta = "U2", codice_catastale_comune = "H501", foglio = "12", particella = "345", sub = "9", cf_proprietario = "BNCLGU75C12F205Q" });
                CEsitoOperazione esito = await ambiente.Form.VerificaDatiCatastaliAsync(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin, "",
                    new List<CDatiCatastali_Richiesta> { richiesta }, new CancellationTokenSource());

                CEsitoSoggetto u1 = esito.listaEsitiSoggetti.Single(s => s.identificativoSoggetto == "U1");
                Assert.Equal(EsitoOperazioneEnum.ok, u1.esito);
                CRigaTabellaCatasto riga = Assert.Single((List<CRigaTabellaCatasto>)u1.datoAggiuntivo);
                Assert.Equal("BIANCHI", riga.cognome);
                Assert.Equal(TipoErroreEnum.VerificaDatiCatastali_UI_NonEsistente, esito.listaEsitiSoggetti.Single(s => s.identificativoSoggetto == "U2").codiceErrore);
            }
        }

        [Fact]
        public async Task DownloadDatiBPIOLAsync_ScaricaIDocumentiDopoLAccessoDellUtente()
        {
            using (var ambiente = new CAmbienteProva())
            using (var poste = new CPortaleBancoPosta(CDatiBancoPosta.Predefiniti()))
            {
                CIstanzaScraping.IndirizzoPortaleBancoPosta = poste.Indirizzo;
                try
                {
                    var richiesta = new CBPIOLRichiesta();
                    CBPIOLRichiestaCondominio condominio = richiesta.AggiungiCondominio("A0012345", "80012345676", "CONDOMINIO VIA ROMA 1");
                    string estratto = System.IO.Path.Combine(ambiente.Cartella, "RH.txt"), lista896 = System.IO.Path.Combine(ambiente.Cartella, "896.txt");
                    condominio.AggiungiContoCorrente(CDatiBancoPosta.IbanViaRoma, PosteBPIOLTipoDocumento.EstrattoDelConto, new DateTime(2025, 1, 15), new DateTime(2025, 2, 28), estratto);
                    condominio.AggiungiContoCorrente896(CDatiBancoPosta.IbanViaRoma, PosteBPIOLTipoDocumento.Mod896, new DateTime(2025, 1, 1), new DateTime(2025, 2, 28), lista896, "DataContabile");
                    Task<CEsitoOperazione> lavoro = ambiente.Form.DownloadDatiBPIOLAsync(richiesta, new CancellationTokenSource());

                    // The user logs in in the browser window.
                    Assert.True(await ambiente.Form.WaitForVisibility("#login", 30));
                    await ambiente.Form.ImpostaTestoCampoForm("username", "studio.rossi");
                    await ambiente.Form.ImpostaTestoCampoForm("password", "Poste.2025");
                    await ambiente.Form.querySelectorAllClick("#accedi");
                    CEsitoOperazione esito = await lavoro;

                    Assert.True(esito.IsOk, esito.ToString());
                    var risposta = (CBPIOLRisposta)esito.datoAggiuntivo;
                    Assert.Equal(new[] { estratto, lista896 }, risposta.Condomini.Single().ContiCorrenti.Select(c => c.FileOutput).ToArray());
                    string[] righe = System.IO.File.ReadAllLines(estratto);
                    Assert.Equal("SALDO INIZIALE;15/01/2025;350.00", righe[0]);
                    Assert.Equal("SALDO FINALE;28/02/2025;-460.00", righe.Last());
                    Assert.Equal(2, System.IO.File.ReadAllLines(lista896).Length);
                }
                finally
                {
                    CIstanzaScraping.IndirizzoPortaleBancoPosta = "";
                }
            }
        }
    }
}
