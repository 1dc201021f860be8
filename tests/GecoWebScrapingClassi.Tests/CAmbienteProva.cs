/*
 * Gives each test a fresh setting and removes it afterwards. The constructor makes a CPortale from
 * CDatiPortale.Predefiniti(), points the static CIstanzaScraping.IndirizzoPortaleAdE at its
 * address and creates a download folder with a unique name for a new FrmEdge; Dispose disposes the
 * portal, clears the address and deletes the folder. Because the address is static, the assembly
 * attribute below runs tests one at a time.
 */
using System;
using System.IO;
using GecoWebScraping.Classi;
using PortaleAdE;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace GecoWebScrapingClassi.Tests
{
    /// <summary>A run's surroundings: the stand-in portal on 127.0.0.1, the browser form and an empty download folder.</summary>
    public sealed class CAmbienteProva : IDisposable
    {
        public CAmbienteProva()
        {
            Portale = new CPortale(CDatiPortale.Predefiniti());
            CIstanzaScraping.IndirizzoPortaleAdE = Portale.Indirizzo;
            Cartella = Path.Combine(Path.GetTempPath(), "GecoWebScrapingTest_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Cartella);
            Form = new FrmEdge { CartellaDownloadFiles = Cartella };
        }

        public const string Utente = "AMMINISTRATORE1";
        public const string Password = "Password.2025";
        public const string Pin = "1234567890";

        public CPortale Portale { get; }
        public FrmEdge Form { get; }
        public string Cartella { get; }

        public void Dispose()
        {
            Portale.Dispose();
            CIstanzaScraping.IndirizzoPortaleAdE = "";
            // An IOException while deleting is swallowed, so a file still in use does not fail the
            // test.
            try { Directory.Delete(Cartella, true); } catch (IOException) { }
        }
    }
}
