/*
 * Runs CGestoreFatture.OttieniFattureXML against the local portal. Each async test gets a fresh
 * CAmbienteProva and logs in with its fixed user, password and PIN, then checks listaFatture, the
 * downloaded XML and PDF files, the search periods written to the form's log and the outcome for
 * each subject. The cases cover a condominium's invoices, a one-day range, a supplier filter, a
 * CAF user reaching a company or checking condominiums' enrolment, the subjects linked to the
 * user, reversed dates and ranges past today. A theory checks how splitPartitaIVA splits a
 * supplier cell.
 */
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
                // Searches one condominium from 1 Jan to 15 Apr 2025, with the two lists after it
                // empty; pSalvaPdfFattura: true also saves a PDF of each invoice, which is checked
                // below.
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 1, 1), new DateTime(2025, 4, 15), new List<string> { "80012345676" }, new List<string>(), new List<string>(),
                    CancellationToken.None, "", "", false, pSalvaPdfFattura: true);

                // On failure, the message carries the outcome and the whole form log, so the step
                // that broke can be seen.
                Assert.True(esito.IsOk, esito + Environment.NewLine + string.Join(Environment.NewLine, ambiente.Form.Log));
                // 1 Jan - 15 Apr is searched in blocks of three months.
                Assert.Contains(ambiente.Form.Log, r => r.EndsWith("periodo: 01/01/2025 - 31/03/2025"));
                // The second block stops at the range's end, 15 Apr, instead of running a full
                // three months to 30 Jun.
                Assert.Contains(ambiente.Form.Log, r => r.EndsWith("periodo: 01/04/2025 - 15/04/2025"));
                // Both invoices of the period are expected in the order found: "12/A", dated 10
                // Feb, then "345", dated 5 Mar (see the one-day test).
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
                // The expected name holds the supplier code, the number with "/" turned into "_",
                // and the date of 10 Feb 2025 written as 10022025.
                Assert.EndsWith("09876543217_12_A_10022025____IT09876543217_00001.xml", gestore.listaFatture[0].PercorsoFileXmlScaricato);
            }
        }

        [Fact]
        public async Task OttieniFattureXML_UnSoloGiornoEUnFiltroDiPiuFornitori()
        {
            using (var ambiente = new CAmbienteProva())
            {
                // A range of one day is searched: the invoice of 5 March alone.
                var gestore = new CGestoreFatture(ambiente.Form);
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 3, 5), new DateTime(2025, 3, 5), new List<string> { "80012345676" }, new List<string>(), new List<string>(), CancellationToken.None, "", "", false);
                Assert.True(esito.IsOk, esito.ToString());
                // A range whose start equals its end is accepted rather than refused as reversed.
                Assert.Equal(new[] { "345" }, gestore.listaFatture.Select(f => f.NumeroFattura).ToArray());

                // A filter of two suppliers keeps the invoices of either one, and only those.
                gestore = new CGestoreFatture(ambiente.Form);
                esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 1, 1), new DateTime(2025, 3, 31), new List<string> { "80012345676" }, new List<string> { "09876543217", "05566778899" }, new List<string>(), CancellationToken.None, "", "", false);
                Assert.True(esito.IsOk, esito.ToString());
                // "345", dated 5 Mar and so inside the range, is dropped by the filter. "12/A"
                // stays because its supplier, 09876543217, is in the list, while 05566778899 adds
                // no invoice.
                Assert.Equal(new[] { "12/A" }, gestore.listaFatture.Select(f => f.NumeroFattura).ToArray());
            }
        }

        [Fact]
        public async Task OttieniFattureXML_ScaricaLeFattureEmesseDallaConsultazione()
        {
            using (var ambiente = new CAmbienteProva())
            {
                // A CAF user downloads the invoices a company issued, from the professionals' consultation pages.
                var soggetti = new List<CSoggettoFiscale> { new CSoggettoFiscale { cf_piva = "01234567897", accedi_comeEnum = AccediCome_Enum.Incaricato } };
                var gestore = new CGestoreFatture(ambiente.Form);
                // The company is passed both as the searched code and as an Incaricato subject in
                // pListaSoggettiFiscali, with the user type "CAF".
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 1, 1), new DateTime(2025, 3, 31), new List<string> { "01234567897" }, new List<string>(), new List<string>(), CancellationToken.None, "", "", false,
                    pTipologiaUtente: "CAF", pListaSoggettiFiscali: soggetti, pSalvaPdfFattura: true, pFattureAcquisto: true);

                Assert.True(esito.IsOk, esito + Environment.NewLine + string.Join(Environment.NewLine, ambiente.Form.Log));
                var fattura = Assert.Single(gestore.listaFatture);
                Assert.Equal("345", fattura.NumeroFattura);
                Assert.Equal("80012345676", fattura.IdentificativoFornitore);
                Assert.Equal("0000000", fattura.SdiFile);
                // Here the name ends with the searched company's code, 01234567897, not the
                // supplier's 80012345676, and with 00002 rather than the first test's 00001.
                Assert.EndsWith("____IT01234567897_00002.xml", fattura.PercorsoFileXmlScaricato);
                Assert.StartsWith("%PDF", File.ReadAllText(fattura.PercorsoFilePdfScaricato));
            }
        }

        [Fact]
        public async Task OttieniFattureXML_ElencaISoggettiCollegatiAllUtente()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var gestore = new CGestoreFatture(ambiente.Form) { estraiSoloCondominiAmministrati = true };
                // No condominium code is passed, so the codes come from the subjects the portal
                // links to the user; the assertion below expects only the condominium codes to be
                // kept.
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 1, 1), new DateTime(2025, 1, 31), new List<string>(), new List<string>(), new List<string>(), CancellationToken.None, "", "", false);

                Assert.True(esito.IsOk, esito.ToString());
                // Only the 11-digit codes starting with 8 or 9 (condominiums) are kept.
                Assert.Equal(new[] { "80012345676", "91234567898" }, gestore.listaCondomini.ToArray());
            }
        }

        [Fact]
        public async Task OttieniFattureXML_VerificaLAdesioneDeiCondomini()
        {
            using (var ambiente = new CAmbienteProva())
            {
                // A CAF user goes through the professionals' pages, where the portal's home shows the enrolment state.
                var soggetti = new[] { "80012345676", "91234567898", "80098765438" }.Select(cf => new CSoggettoFiscale { cf_piva = cf, accedi_comeEnum = AccediCome_Enum.Incaricato }).ToList();
                var gestore = new CGestoreFatture(ambiente.Form);
                // The dates are left at default(DateTime) and pVerificaCondomini is set; the last
                // assertion expects no invoice to be downloaded.
                CEsitoOperazione esito = await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    default, default, soggetti.Select(x => x.cf_piva).ToList(), new List<string>(), new List<string>(), CancellationToken.None, "", "", false,
                    pVerificaCondomini: true, pTipologiaUtente: "CAF", pListaSoggettiFiscali: soggetti);

                // First throws when no outcome names the code, so a missing subject fails the test
                // at this point.
                CEsitoSoggetto aderito = esito.listaEsitiSoggetti.First(s => s.identificativoSoggetto == "80012345676");
                Assert.Equal(TipoErroreEnum.adesioneFattureEffettuata, aderito.codiceErrore);
                Assert.StartsWith("Hai aderito in data 01/02/2024", aderito.descrizione);
                CEsitoSoggetto inCorso = esito.listaEsitiSoggetti.First(s => s.identificativoSoggetto == "91234567898");
                // An enrolment that is still being processed is only a warning, not an error.
                Assert.Equal(EsitoOperazioneEnum.avviso, inCorso.esito);
                Assert.Equal(TipoErroreEnum.adesioneFattureInElaborazioneAde, inCorso.codiceErrore);
                // A subject the user is not linked to is refused by the portal's choice of work user.
                Assert.Contains(esito.listaEsitiSoggetti, s => s.identificativoSoggetto == "80098765438" && s.esito == EsitoOperazioneEnum.errore && s.descrizione.Contains("non consente di selezionare il soggetto fiscale"));
                Assert.Empty(gestore.listaFatture);
            }
        }

        [Fact]
        public async Task OttieniFattureXML_DateInBlocchiDiTreMesiFinoAOggi()
        {
            using (var ambiente = new CAmbienteProva())
            {
                // The start, 1 Mar, is after the end, 1 Feb, so an error with the message below is
                // expected.
                CEsitoOperazione invertite = await new CGestoreFatture(ambiente.Form).OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    new DateTime(2025, 3, 1), new DateTime(2025, 2, 1), new List<string> { "80012345676" }, new List<string>(), new List<string>(), CancellationToken.None, "", "", false);
                Assert.Equal(EsitoOperazioneEnum.errore, invertite.esito);
                Assert.Contains("La data iniziale è successiva alla data finale", invertite.ToString());

                // A range reaching past today ends today; the blocks follow each other without gaps.
                ambiente.Form.Log.Clear();
                // inizio is seven months and three days before today. The range therefore holds
                // two full three-month blocks and a third that would end at inizio + 9 months - 1
                // day but stops at today, since the end passed, a year ahead, is cut to today.
                DateTime oggi = DateTime.Today, inizio = oggi.AddMonths(-7).AddDays(-3);
                var gestore = new CGestoreFatture(ambiente.Form) { estraiSoloCondominiAmministrati = true };
                await gestore.OttieniFattureXML(CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin,
                    inizio, oggi.AddYears(1), new List<string>(), new List<string>(), new List<string>(), CancellationToken.None, "", "", false);
                // The text after "periodo: ", which is 9 characters long, is each block's period
                // in the form "dd/MM/yyyy - dd/MM/yyyy".
                string[] periodi = ambiente.Form.Log.Where(r => r.Contains(" periodo: ")).Select(r => r.Substring(r.IndexOf("periodo: ") + 9)).ToArray();
                // Months are added three at a time, as the blocks step. At month ends this can
                // differ from AddMonths(6): from 30 Nov in a non-leap year, two steps reach 28
                // May, while AddMonths(6) reaches 30 May.
                Assert.Equal(new[]
                {
                    inizio.ToString("dd/MM/yyyy") + " - " + inizio.AddMonths(3).AddDays(-1).ToString("dd/MM/yyyy"),
                    inizio.AddMonths(3).ToString("dd/MM/yyyy") + " - " + inizio.AddMonths(3).AddMonths(3).AddDays(-1).ToString("dd/MM/yyyy"),
                    inizio.AddMonths(3).AddMonths(3).ToString("dd/MM/yyyy") + " - " + oggi.ToString("dd/MM/yyyy"),
                }, periodi);
            }
        }

        /// <summary>
        /// The leading code may appear twice joined, whether a VAT number or a fiscal code, and
        /// comes back as one copy. A cell such as "ALFA - BETA - GAMMA", with no code in front, is
        /// expected back whole as the identifier, with an empty name.
        /// </summary>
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
