/*
 * Exercises the Geco import manager on CLPC files built in a temporary environment. The tests
 * cover reading the condominiums listed in a file, running a full import and inspecting the Ui.csv
 * it writes, and splitting a total pro rata. Each test builds its file with CFileClpcProva, hands
 * the path to CGestoreImportDatiGeco and checks the outcome it returns. The import test first asks
 * the manager for the file's condominiums and passes them back in the request.
 */
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using GecoWebScraping.Classi;
using GecoWebScraping.Classi.Dati.ImportDatiDaGC;
using Xunit;

namespace GecoWebScrapingClassi.Tests
{
    /// <summary>The import from a CLPC file: a second file read by the same manager, a unit held by an owner and a tenant, rounding.</summary>
    public class ImportDatiGecoCorrezioniTests
    {
        [Fact]
        public void ListaCondominiNelFile_UnSecondoFileDaSoloISuoi()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var gestore = new CGestoreImportDatiGeco(ambiente.Form);
                string primo = new CFileClpcProva().Condominio("2024", "ROSSI", "MARIO", "80012345676", "H501").Scrivi(ambiente.Cartella);
                // The first file's list is kept so the final assertion can show that reading a
                // second file leaves an earlier result unchanged.
                List<CCondominio> condominiPrimo = gestore.GetListaCondominiNelFile(primo).datoAggiuntivo;
                // The second file differs only in its tax code and is written into a subfolder, so
                // it does not sit in the same folder as the first.
                string secondo = new CFileClpcProva().Condominio("2024", "ROSSI", "MARIO", "91234567898", "H501").Scrivi(Directory.CreateDirectory(Path.Combine(ambiente.Cartella, "2")).FullName);

                CCondominio condominio = Assert.Single(gestore.GetListaCondominiNelFile(secondo).datoAggiuntivo);
                Assert.Equal("91234567898", condominio.c_fisc);
                Assert.Equal("80012345676", Assert.Single(condominiPrimo).c_fisc);
            }
        }

        [Fact]
        public async Task ImportazioneClpc_UnitaConProprietarioEInquilinoHaIMillesimiDiEntrambi()
        {
            using (var ambiente = new CAmbienteProva())
            {
                // 12/345/1: owner 40000 and tenant 10000; 12/345/2: owner 50000.
                string file = new CFileClpcProva()
                    .Condominio("2024", "ROSSI", "MARIO", "80012345676", "H501")
                    .Unita("12", "345", "1", "BNCLGU75C12F205Q", "0", "000040000")
                    .Unita("12", "345", "1", "VRDGPP60M10L219B", "1", "000010000")
                    .Unita("12", "345", "2", "AAABBB70A01H501X", "0", "000050000")
                    .Scrivi(ambiente.Cartella);
                var gestore = new CGestoreImportDatiGeco(ambiente.Form);
                var richiesta = new CReqImportDatiPerGeco
                {
                    TipoFile = OrigineDatiImportDatiGecoEnum.DaFileCLPC,
                    PercorsoFileDaImportare = file,
                    Condomini = gestore.GetListaCondominiNelFile(file).datoAggiuntivo,
                    EffettuaVerificheCatastoAdE = false,
                };
                // Cadastral checks are turned off in the request; on success datoAggiuntivo is
                // read as the folder holding the CSV files.
                CEsitoOperazione esito = await gestore.ImportazioneDatiDaAltroGestionale(richiesta, "", "", "", "", "", "", false, false, CancellationToken.None);

                Assert.True(esito.IsOk, esito.ToString());
                string[] righe = File.ReadAllLines(Path.Combine((string)esito.datoAggiuntivo, "Ui.csv"));
                // The column is looked up by its header name, so the check still holds if the
                // columns are reordered.
                int colonna = System.Array.IndexOf(righe[0].Split(';'), "mill_pr");
                string[] millesimi = righe.Skip(1).Select(r => r.Split(';')[colonna]).ToArray();
                // Millesimi are expected per unit, summed over all its rows, and written only on
                // the owner row. Unit 1 has 40000 + 10000 = 50000 and unit 2 has 50000, so each
                // gets 50000 / 100000 of 1000 = 500,00, and the tenant row stays empty.
                Assert.Equal(new[] { "500,00", "", "500,00" }, millesimi);
                // Values use the Italian comma decimal, hence the it-IT culture; the non-empty
                // shares must add up to exactly 1000.
                Assert.Equal(1000m, millesimi.Where(m => m != "").Sum(m => decimal.Parse(m, new CultureInfo("it-IT"))));
            }
        }

        [Fact]
        public void DistribuisciProRata_TrePartiUgualiRendonoIlTotale()
        {
            // 100 / 3 rounds to 33.33 three times, which totals 99.99; the missing cent is
            // expected on the first share so that the parts still sum to 100.
            List<decimal> parti = new CGestoreImportDatiGeco(new FrmEdge()).DistribuisciProRata(100m, new List<decimal> { 1m, 1m, 1m });
            Assert.Equal(100m, parti.Sum());
            Assert.Equal(new[] { 33.34m, 33.33m, 33.33m }, parti.ToArray());
        }
    }
}
