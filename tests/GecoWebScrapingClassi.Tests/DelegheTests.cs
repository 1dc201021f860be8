/*
 * Tests CGestoreFatture.InviaRichiesteDelegheAsync against the local portal of CAmbienteProva. One
 * test sends two requests and expects the portal to store only the valid one, while the result
 * lists the other as an error. The other logs in with a wrong PIN and expects a login error and no
 * stored delegation.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using GecoWebScraping.Classi;
using GecoWebScraping.Classi.Dati;
using Xunit;

namespace GecoWebScrapingClassi.Tests
{
    public class DelegheTests
    {
        [Fact]
        public async Task InviaRichiesteDeleghe_InviaLeValideESegnalaICodiciErrati()
        {
            using (var ambiente = new CAmbienteProva())
            {
                // The two condominium codes differ only in their last digit; the first is expected
                // to be stored and the second to be reported as an error.
                var richieste = new List<CRichiestaDelega>
                {
                    new CRichiestaDelega { CodiceFiscaleCondominio = "80012345676", CodiceFiscaleAmministratore = "RSSMRA80A01H501U" },
                    new CRichiestaDelega { CodiceFiscaleCondominio = "80012345670", CodiceFiscaleAmministratore = "RSSMRA80A01H501U" },
                };
                CEsitoOperazione esito = await new CGestoreFatture(ambiente.Form).InviaRichiesteDelegheAsync(
                    CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin, "", "", richieste, CancellationToken.None);

                var delega = Assert.Single(ambiente.Portale.Dati.Deleghe);
                Assert.Equal("80012345676", delega.CodiceFiscaleCondominio);
                Assert.Equal("RSSMRA80A01H501U", delega.CodiceFiscaleRappresentante);
                // Exactly one subject outcome may be an error, and it must name the rejected code.
                var errore = Assert.Single(esito.listaEsitiSoggetti, s => s.esito == EsitoOperazioneEnum.errore);
                Assert.Equal("80012345670", errore.identificativoSoggetto);
                Assert.Equal("", ambiente.Form.LastLoggedUserName);
            }
        }

        [Fact]
        public async Task InviaRichiesteDeleghe_PinErratoNonInviaNulla()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var richieste = new List<CRichiestaDelega> { new CRichiestaDelega { CodiceFiscaleCondominio = "80012345676", CodiceFiscaleAmministratore = "RSSMRA80A01H501U" } };
                // "0000000000" is not CAmbienteProva.Pin, so the login is expected to fail before
                // any request is sent.
                CEsitoOperazione esito = await new CGestoreFatture(ambiente.Form).InviaRichiesteDelegheAsync(
                    CAmbienteProva.Utente, CAmbienteProva.Password, "0000000000", "", "", richieste, CancellationToken.None);

                Assert.Equal(EsitoOperazioneEnum.errore, esito.esito);
                Assert.Equal(TipoErroreEnum.erroreparametriLogin, esito.codiceErrore);
                Assert.Empty(ambiente.Portale.Dati.Deleghe);
            }
        }
    }
}
