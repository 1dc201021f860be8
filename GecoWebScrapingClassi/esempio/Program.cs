// Example of use of GecoWebScrapingClassi, the caller's part and no more: the condominiums of a CLPC file, the CSV
// import pack made from it, and one condominium's e-invoices, against the tax agency portal's stand-in (stubs/PortaleAdE,
// started here on 127.0.0.1 with its own data set and user).
// Run: mono EsempioGecoWebScraping.exe [file CLPC]   (default: clpc_esempio.txt beside this file)
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using GecoWebScraping.Classi;
using GecoWebScraping.Classi.Dati;
using GecoWebScraping.Classi.Dati.ImportDatiDaGC;
using PortaleAdE;

public static class Program
{
    public static async Task<int> Main(string[] args)
    {
        string fileClpc = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clpc_esempio.txt");
        using (var portale = new CPortale(CDatiPortale.Predefiniti()))
        {
            CIstanzaScraping.IndirizzoPortaleAdE = portale.Indirizzo;
            var form = new FrmEdge { CartellaDownloadFiles = Path.Combine(Path.GetTempPath(), "EsempioGecoWebScraping") };

            var import = new CGestoreImportDatiGeco(form);
            CEsitoOperazione<List<CCondominio>> condomini = import.GetListaCondominiNelFile(fileClpc);
            if (!condomini.IsOk) { Console.WriteLine(condomini); return 1; }
            foreach (CCondominio c in condomini.datoAggiuntivo)
                Console.WriteLine($"Condominio {c.codice}: codice fiscale {c.c_fisc}, {c.comune} ({c.sigla_provincia})");

            var richiesta = new CReqImportDatiPerGeco
            {
                TipoFile = OrigineDatiImportDatiGecoEnum.DaFileCLPC,
                PercorsoFileDaImportare = fileClpc,
                Condomini = condomini.datoAggiuntivo,
                EffettuaVerificheCatastoAdE = false,
            };
            CEsitoOperazione pacchetto = await import.ImportazioneDatiDaAltroGestionale(richiesta, "", "", "", "", "", "", false, false, CancellationToken.None);
            if (!pacchetto.IsOk) { Console.WriteLine(pacchetto); return 1; }
            foreach (string file in Directory.GetFiles((string)pacchetto.datoAggiuntivo))
                Console.WriteLine("Scritto " + file);
            Console.WriteLine("Scritto " + pacchetto.fileProdotto);

            // The stand-in's administrator (AMMINISTRATORE1) and the first condominium of the file.
            var fatture = new CGestoreFatture(form);
            CEsitoOperazione scarico = await fatture.OttieniFattureXML("AMMINISTRATORE1", "Password.2025", "1234567890", new DateTime(2025, 1, 1), new DateTime(2025, 3, 31),
                new List<string> { condomini.datoAggiuntivo[0].c_fisc }, new List<string>(), new List<string>(), CancellationToken.None, "", "", false);
            if (!scarico.IsOk) { Console.WriteLine(scarico); return 1; }
            foreach (CDatiFattura f in fatture.listaFatture)
                Console.WriteLine($"Fattura {f.NumeroFattura} di {f.NomeFornitore}: scritta {f.PercorsoFileXmlScaricato}");
        }
        return 0;
    }
}
