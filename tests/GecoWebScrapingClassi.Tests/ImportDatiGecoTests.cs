/*
 * Runs the CLPC and MrDoc imports end to end and checks the CSV package they produce. FileClpc
 * writes a shared sample into the test folder. Importa reads that file's condominiums and feeds
 * them back into an import request, and LeggiCsv turns each output CSV into one dictionary per row
 * keyed by header. Tests then compare roles, unit numbers, ownership percentages, millesimi and
 * exercise dates column by column. The environment returned by Importa is left open, so each
 * caller disposes it.
 */
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using GecoWebScraping.Classi;
using GecoWebScraping.Classi.Dati.ImportDatiDaGC;
using Xunit;

namespace GecoWebScrapingClassi.Tests
{
    public class ImportDatiGecoTests
    {
        // Unit 12/345/1: two owners (30000 + 10000) and a usufructuary; 12/345/2: three equal owners;
        // 12/345/3: no tax code (skipped).
        private static string FileClpc(string pCartella)
        {
            // Each Unita call is one row: sheet, parcel, unit number, tax code, role flag and a
            // nine-digit millesimi field. Unit 1 totals 45000 and unit 2 totals 30000; the unit 3
            // row carries 5000 but is expected to be left out.
            return new CFileClpcProva()
                .Condominio("2024", "ROSSI", "MARIO", "80012345676", "H501")
                .Unita("12", "345", "1", "BNCLGU75C12F205Q", "0", "000030000")
                .Unita("12", "345", "1", "VRDGPP60M10L219B", "0", "000010000")
                .Unita("12", "345", "1", "GGGHHH70A01H501W", "1", "000005000")
                .Unita("12", "345", "2", "AAABBB70A01H501X", "0", "000010000")
                .Unita("12", "345", "2", "CCCDDD70A01H501Y", "0", "000010000")
                .Unita("12", "345", "2", "EEEFFF70A01H501Z", "0", "000010000")
                .Unita("12", "345", "3", "", "0", "000005000")
                .Scrivi(pCartella);
        }

        /// <summary>
        /// Splits the header and every later line on ';' with no handling of quotes, pairing each
        /// value with the header at the same index. Empty fields become empty strings, and a
        /// repeated header name would make ToDictionary throw.
        /// </summary>
        private static List<Dictionary<string, string>> LeggiCsv(string pPercorso)
        {
            string[] righe = File.ReadAllLines(pPercorso);
            string[] intestazione = righe[0].Split(';');
            return righe.Skip(1).Select(r => r.Split(';').Select((v, i) => (intestazione[i], v)).ToDictionary(x => x.Item1, x => x.v)).ToList();
        }

        /// <summary>
        /// Creates the environment without disposing it and returns it with the outcome, so the
        /// caller owns it and must dispose it after reading the files in its folder.
        /// </summary>
        private static async Task<(CEsitoOperazione, CAmbienteProva)> Importa()
        {
            var ambiente = new CAmbienteProva();
            var gestore = new CGestoreImportDatiGeco(ambiente.Form);
            string file = FileClpc(ambiente.Cartella);
            // The request is filled with the condominiums the manager itself reads from the same
            // file, so the import works on exactly those.
            List<CCondominio> condomini = gestore.GetListaCondominiNelFile(file).datoAggiuntivo;
            var richiesta = new CReqImportDatiPerGeco
            {
                TipoFile = OrigineDatiImportDatiGecoEnum.DaFileCLPC,
                PercorsoFileDaImportare = file,
                Condomini = condomini,
                EffettuaVerificheCatastoAdE = false,
            };
            CEsitoOperazione esito = await gestore.ImportazioneDatiDaAltroGestionale(richiesta, "", "", "", "", "", "", false, false, CancellationToken.None);
            return (esito, ambiente);
        }

        [Fact]
        public void ListaCondominiNelFile_LeggeIlRecordB()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var esito = new CGestoreImportDatiGeco(ambiente.Form).GetListaCondominiNelFile(FileClpc(ambiente.Cartella));
                CCondominio condominio = Assert.Single(esito.datoAggiuntivo);
                Assert.Equal("80012345676", condominio.c_fisc);
                // The code is the tax code with a leading C; the export later uses this same value
                // as id_condominio.
                Assert.Equal("C80012345676", condominio.codice);
                Assert.Equal("ROMA", condominio.comune);
                Assert.Equal("RM", condominio.sigla_provincia);
            }
        }

        [Fact]
        public void ListaCondominiNelFile_FileMancanteSegnalato()
        {
            using (var ambiente = new CAmbienteProva())
            {
                string percorso = Path.Combine(ambiente.Cartella, "manca.txt");
                var esito = new CGestoreImportDatiGeco(ambiente.Form).GetListaCondominiNelFile(percorso);
                Assert.False(esito.IsOk);
                // The error text is expected to include the full path that was requested.
                Assert.Contains("File non trovato: " + percorso, esito.ToString());
            }
        }

        [Fact]
        public async Task ImportazioneClpc_ProduceIlPacchettoCsv()
        {
            var (esito, ambiente) = await Importa();
            using (ambiente)
            {
                Assert.True(esito.IsOk, esito.ToString());
                // fileProdotto points to the zip archive, while the CSV files are read from the
                // folder held in datoAggiuntivo.
                Assert.True(File.Exists(esito.fileProdotto));
                // Entry names are sorted before comparing, so archive order does not matter;
                // exactly these six files are expected.
                using (ZipArchive zip = ZipFile.OpenRead(esito.fileProdotto))
                    Assert.Equal(new[] { "Condomini.csv", "Esercizi.csv", "Nominativi.csv", "Piano_dei_conti.csv", "Tabelle_millesimali.csv", "Ui.csv" },
                        zip.Entries.Select(e => e.Name).OrderBy(n => n).ToArray());

                string cartella = (string)esito.datoAggiuntivo;
                var ui = LeggiCsv(Path.Combine(cartella, "Ui.csv"));
                // The six rows are the three of unit 1 and the three of unit 2; the unit 3 row,
                // which has no tax code, produces none.
                Assert.Equal(6, ui.Count);
                // In this data the single row with role flag 1 becomes IN, and every row with flag
                // 0 becomes PR.
                Assert.Equal(new[] { "PR", "PR", "IN", "PR", "PR", "PR" }, ui.Select(u => u["ruolo"]).ToArray());
                Assert.Equal(new[] { "1", "1", "1", "2", "2", "2" }, ui.Select(u => u["interno"]).ToArray());
                Assert.All(ui, u => Assert.Equal("12", u["foglio"]));
                // One name is expected per row that has a tax code, six in all.
                Assert.Equal(6, LeggiCsv(Path.Combine(cartella, "Nominativi.csv")).Count);
                var esercizio = Assert.Single(LeggiCsv(Path.Combine(cartella, "Esercizi.csv")));
                // The start date is the first of January of the year passed to Condominio,
                // formatted dd/MM/yyyy.
                Assert.Equal("01/01/2024", esercizio["DataInizio"]);
                Assert.Equal("C80012345676", esercizio["id_condominio"]);
                // The row with no tax code is not dropped silently: a warning that names its line
                // in the file is expected among the per-subject outcomes.
                Assert.Contains(esito.listaEsitiSoggetti, s => s.esito == EsitoOperazioneEnum.avviso && s.identificativoSoggetto == "Riga:8");
            }
        }

        [Fact]
        public async Task ImportazioneClpc_SenzaCondominiLiLeggeDalFile()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var richiesta = new CReqImportDatiPerGeco
                {
                    TipoFile = OrigineDatiImportDatiGecoEnum.DaFileCLPC,
                    PercorsoFileDaImportare = FileClpc(ambiente.Cartella),
                    Condomini = new List<CCondominio>(),
                    EffettuaVerificheCatastoAdE = false,
                };
                // With an empty Condomini list the import is expected to read the condominium from
                // the file itself, as the Condomini.csv check below shows.
                CEsitoOperazione esito = await new CGestoreImportDatiGeco(ambiente.Form).ImportazioneDatiDaAltroGestionale(richiesta, "", "", "", "", "", "", false, false, CancellationToken.None);

                Assert.True(esito.IsOk, esito.ToString());
                Assert.Equal("80012345676", Assert.Single(LeggiCsv(Path.Combine((string)esito.datoAggiuntivo, "Condomini.csv")))["c_fisc"]);
                Assert.Equal(6, LeggiCsv(Path.Combine((string)esito.datoAggiuntivo, "Ui.csv")).Count);
            }
        }

        [Fact]
        public async Task ImportazioneClpc_QuoteDiProprietaSommano100PerUnitaERuolo()
        {
            var (esito, ambiente) = await Importa();
            using (ambiente)
            {
                var ui = LeggiCsv(Path.Combine((string)esito.datoAggiuntivo, "Ui.csv"));
                decimal Quota(Dictionary<string, string> u) => decimal.Parse(u["percent_reg"], new System.Globalization.CultureInfo("it-IT"));
                // Percentages come from each row's share among the rows of the same unit and role.
                // 30000 and 10000 give 75 and 25, the lone flag-1 row gets 100, and three equal
                // owners get 33.34, 33.33 and 33.33, with the spare cent on the first.
                Assert.Equal(new[] { 75m, 25m }, ui.Take(2).Select(Quota).ToArray());
                Assert.Equal(100m, Quota(ui[2]));
                Assert.Equal(new[] { 33.34m, 33.33m, 33.33m }, ui.Skip(3).Select(Quota).ToArray());
                // mill_pr is the unit's share of 1000 over the units kept: 30000 / (45000 + 30000)
                // × 1000 = 400. Counting the skipped 5000 as well would give 375 instead.
                Assert.Equal("400,00", ui[3]["mill_pr"]);
            }
        }

        [Fact]
        public async Task ImportazioneMrDoc_CompletaINominativiDalCatasto()
        {
            using (var ambiente = new CAmbienteProva())
            {
                var condominio = new CCondominio { codice = "C80012345676", c_fisc = "80012345676", comune = "ROMA", cap = "00100", provincia = "RM", sigla_provincia = "RM", codice_catastale_comune = "H501" };
                var richiesta = new CReqImportDatiPerGeco
                {
                    TipoFile = OrigineDatiImportDatiGecoEnum.DaFileMrDoc,
                    PercorsoFileDaImportare = "dettaglio.xlsx",
                    Condomini = new List<CCondominio> { condominio },
                    Dettagli = new List<CRigaDettaglioExcelMrDoc>
                    {
                        new CRigaDettaglioExcelMrDoc { Foglio = "12", Particella = "345", Sub = "1", CodiceFiscale = "BNCLGU75C12F205Q", Titolarita = "Proprieta' per 1/1", Cognome = "BIANCO", Nome = "L.", PercentualeProprieta = 100m, Indirizzo = "VIA ROMA", Civico = "1", Piano = "2" },
                    },
                };
                // This path is given the environment's credentials, and the test expects a
                // cadastral result file plus names completed from it.
                CEsitoOperazione esito = await new CGestoreImportDatiGeco(ambiente.Form).ImportazioneDatiDaAltroGestionale(richiesta,
                    CAmbienteProva.Utente, CAmbienteProva.Password, CAmbienteProva.Pin, "", "", "", false, false, CancellationToken.None);

                Assert.True(esito.IsOk, esito.ToString());
                string cartella = (string)esito.datoAggiuntivo;
                Assert.True(File.Exists(Path.Combine(cartella, "verifica_catasto_result.json")));
                var nominativo = Assert.Single(LeggiCsv(Path.Combine(cartella, "Nominativi.csv")));
                // The detail row gives only BIANCO and L., so the expected full name has to come
                // from the cadastral lookup rather than from the spreadsheet.
                Assert.Equal("BIANCHI LUIGI", nominativo["RagioneSociale"]);
                // Civico and Piano are merged into one field: the civic number, then " - Piano: ",
                // then the floor.
                Assert.Equal("1 - Piano: 2", nominativo["NumeroCivico"]);
                // PercentualeProprieta 100 is expected to be written with the comma decimal and
                // two places.
                Assert.Equal("100,00", Assert.Single(LeggiCsv(Path.Combine(cartella, "Ui.csv")))["percent_reg"]);
            }
        }
    }
}
