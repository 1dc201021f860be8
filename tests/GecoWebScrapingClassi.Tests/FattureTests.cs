using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using GecoWebScraping.Classi;
using Xunit;

namespace GecoWebScrapingClassi.Tests
{
    public class FattureTests
    {
        [Fact]
        public async Task OttieniFattureXML_ScaricaLeFattureRicevuteDelCondominio()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var gestore = new CGestoreFatture(ambiente.Form);
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 1, 1), new DateTime(2025, 4, 15), new List<string> { "80012345676" }, new List<string>(), new List<string>(),
                    CancellationToken.None, "", "", false, pSalvaPdfFattura: true);

                Assert.True(esito.IsOk, esito + Environment.NewLine + string.Join(Environment.NewLine, ambiente.Form.Log));
                // 1 Jan - 15 Apr is searched in blocks of three months.
                Assert.Contains(ambiente.Form.Log, r => r.EndsWith("periodo: 01/01/2025 - 31/03/2025"));
                Assert.Contains(ambiente.Form.Log, r => r.EndsWith("periodo: 01/04/2025 - 15/04/2025"));
                Assert.Equal(new[] { "12/A", "345" }, gestore.listaFatture.Select(f => f.NumeroFattura).ToArray());
                var prima = gestore.listaFatture[0];
                Assert.Equal("09876543217", prima.IdentificativoFornitore);
                Assert.Equal("ASCENSORI ALFA SRL", prima.NomeFornitore);
                Assert.Equal("M5UXCR1", prima.SdiFile);
                Assert.Equal("CONDOMINIO VIA ROMA 1", prima.NomeCliente);
                Assert.Equal("2025-02-10", prima.datiFatturaADE.data);
                foreach (var f in gestore.listaFatture)
                {
                    Assert.True(File.Exists(f.PercorsoFileXmlScaricato), f.PercorsoFileXmlScaricato);
                    Assert.StartsWith("%PDF", File.ReadAllText(f.PercorsoFilePdfScaricato));
                }
                Assert.EndsWith("09876543217_12_A_10022025____IT09876543217_00001.xml", gestore.listaFatture[0].PercorsoFileXmlScaricato);
            }
        }

        [Fact]
        public async Task OttieniFattureXML_ElencaISoggettiCollegatiAllUtente()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var gestore = new CGestoreFatture(ambiente.Form) { estraiSoloCondominiAmministrati = true };
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 1, 1), new DateTime(2025, 1, 31), new List<string>(), new List<string>(), new List<string>(), CancellationToken.None, "", "", false);

                Assert.True(esito.IsOk, esito.ToString());
                // Only the 11-digit codes starting with 8 or 9 (condominiums) are kept.
                Assert.Equal(new[] { "80012345676", "91234567898" }, gestore.listaCondomini.ToArray());
            }
        }

        [Theory]
        [InlineData("09876543217 - ASCENSORI ALFA SRL", "09876543217", "ASCENSORI ALFA SRL")]
        [InlineData("0987654321709876543217 - ASCENSORI ALFA SRL", "09876543217", "ASCENSORI ALFA SRL")]
        [InlineData("RSSMRA80A01H501URSSMRA80A01H501U - MARIO ROSSI", "RSSMRA80A01H501U", "MARIO ROSSI")]
        [InlineData("ALFA - BETA - GAMMA", "ALFA - BETA - GAMMA", "")]
        public void SplitPartitaIVA_SeparaIdentificativoENomeDelFornitore(string pCella, string pId, string pNome)
        {
            Assert.Equal((pId, pNome), CGestoreFatture.splitPartitaIVA(pCella));
        }
    }
}
