/*
 * Checks the rounding and validation rules the import relies on. DistribuisciDifferenza and
 * DistribuisciProRata must round to two places without losing the total, and VerificaCodiceFiscale
 * must reject codes whose check character is wrong.
 */
using System.Collections.Generic;
using System.Linq;
using CodicePerDLL.Classi.Dati.ImportDati;
using GecoWebScraping.Classi;
using Xunit;

namespace GecoWebScrapingClassi.Tests
{
    public class RegoleTests
    {
        [Fact]
        public void DistribuisciDifferenza_ArrotondaSenzaPerdereIlTotale()
        {
            var quote = new List<decimal> { 100m / 3, 100m / 3, 100m / 3 };
            List<decimal> arrotondate = CUtilityImportazione.DistribuisciDifferenza(quote, 100, 2);
            Assert.Equal(new[] { 33.34m, 33.33m, 33.33m }, arrotondate.ToArray());
            // Here rounding alone already gives 16.67 + 83.33 = 100, so no cent needs to be moved.
            Assert.Equal(new[] { 16.67m, 83.33m }, CUtilityImportazione.DistribuisciDifferenza(new List<decimal> { 100m / 6, 500m / 6 }, 100, 2).ToArray());
        }

        [Fact]
        public void DistribuisciProRata_RipartisceIlTotaleInProporzione()
        {
            var gestore = new CGestoreImportDatiGeco(new FrmEdge());
            Assert.Equal(new[] { 750m, 250m }, gestore.DistribuisciProRata(1000m, new List<decimal> { 30000m, 10000m }).ToArray());
            // 30000:10000 splits 1000 exactly into 750 and 250. One third and two thirds of 100
            // round to 33.33 and 66.67, which already total 100 with no adjustment.
            Assert.Equal(new[] { 33.33m, 66.67m }, gestore.DistribuisciProRata(100m, new List<decimal> { 1m, 2m }).ToArray());
        }

        [Theory]
        [InlineData("RSSMRA80A01H501U", true)]
        [InlineData("RSSMRA80A01H501X", false)]
        [InlineData("80012345676", true)]
        [InlineData("80012345670", false)]
        [InlineData("XXXXXXXXXX123457", false)]
        public void VerificaCodiceFiscale_ControllaIlCarattereDiControllo(string pCodice, bool pValido)
        {
            Assert.Equal(pValido, CUtility.VerificaCodiceFiscale(pCodice));
        }
    }
}
