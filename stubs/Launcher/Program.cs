// Stand-in for the launcher (tray) host program of TalleRio, which can't be had. It opens the named pipe the program
// is started with (--NPName / --NPClientID), answers the program's requests one JSON envelope a line (the format of
// DalriNixNamedPipes.CNamedPipesClient in the program), grants no licence and no licensed service, and can send the
// ApriListaAnagraficaUI message (command "apri <id>[,<id>...]" on standard input, or --apri <id> --dopo <seconds>).
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Launcher
{
    /// <summary>One line on the pipe (same fields as the program's CBustaNamedPipes).</summary>
    public class Busta
    {
        public string Id, RispostaA, ClientID, Tipo, Messaggio, Esito, CodiceErrore, Descrizione;
    }

    public static class Program
    {
        public const int AZIONE_APRI_LISTA_ANAGRAFICA_UI = 100;   // TipoMessaggioEnum.ApriListaAnagraficaUI
        const string NESSUNA_LICENZA = "Licenza non attiva: il launcher sostitutivo non rilascia licenze";

        static string NomePipe = "TalleRioLauncher_" + Process.GetCurrentProcess().Id;
        static Guid IdClient = Guid.NewGuid();
        static string CartellaDati = "launcher-dati";
        static StreamWriter Scrittore;
        static readonly object LockScrittura = new object();

        public static int Main(string[] args)
        {
            string avvia = null, apri = null;
            int dopo = 5;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--NPName": NomePipe = args[++i]; break;
                    case "--NPClientID": IdClient = Guid.Parse(args[++i]); break;
                    case "--dati": CartellaDati = args[++i]; break;
                    case "--avvia": avvia = args[++i]; break;
                    case "--apri": apri = args[++i]; break;
                    case "--dopo": dopo = int.Parse(args[++i]); break;
                }
            }
            Directory.CreateDirectory(CartellaDati);

            using (var pipe = new NamedPipeServerStream(NomePipe, PipeDirection.InOut, 1, PipeTransmissionMode.Byte))
            {
                string argomenti = $"--NPName {NomePipe} --NPClientID {IdClient}";
                Console.WriteLine($"Launcher: pipe '{NomePipe}', client {IdClient}");
                Console.WriteLine($"Avviare il programma con: {argomenti}");
                Console.Out.Flush();
                if (avvia != null)
                {
                    var psi = new ProcessStartInfo("mono", $"\"{avvia}\" {argomenti}") { UseShellExecute = false };
                    Process.Start(psi);
                }
                pipe.WaitForConnection();
                Console.WriteLine("Programma connesso");
                var lettore = new StreamReader(pipe, new UTF8Encoding(false));
                Scrittore = new StreamWriter(pipe, new UTF8Encoding(false)) { AutoFlush = true };

                var comandi = new Thread(LeggiComandi) { IsBackground = true };
                comandi.Start();
                if (apri != null)
                    new Thread(() => { Thread.Sleep(dopo * 1000); ApriListaAnagrafica(apri); }) { IsBackground = true }.Start();

                string riga;
                while ((riga = lettore.ReadLine()) != null)
                {
                    if (riga.Trim() == "") continue;
                    Busta richiesta;
                    try { richiesta = JsonConvert.DeserializeObject<Busta>(riga); }
                    catch (Exception ex) { Console.WriteLine("Riga non valida: " + ex.Message); continue; }
                    if (richiesta == null || richiesta.RispostaA != null) continue;
                    var risposta = Rispondi(richiesta);
                    risposta.Id = Guid.NewGuid().ToString();
                    risposta.RispostaA = richiesta.Id;
                    Console.WriteLine($"{richiesta.Tipo} -> {risposta.Esito} {risposta.Descrizione}");
                    Scrivi(risposta);
                }
                Console.WriteLine("Programma disconnesso");
            }
            return 0;
        }

        static void Scrivi(Busta b)
        {
            lock (LockScrittura) Scrittore.WriteLine(JsonConvert.SerializeObject(b));
        }

        static Busta Esito(string esito, string descrizione, string tipo = null, object messaggio = null) =>
            new Busta { Esito = esito, Descrizione = descrizione, Tipo = tipo, Messaggio = messaggio == null ? "" : JsonConvert.SerializeObject(messaggio) };

        static Busta Rispondi(Busta r)
        {
            if (r.Tipo == "Connessione")
            {
                if (!Guid.TryParse(r.ClientID, out var id) || id != IdClient)
                    return Esito("Errore", "Client non riconosciuto dal launcher");
                return Esito("Ok", "Connesso");
            }
            if (!Guid.TryParse(r.ClientID, out var mittente) || mittente != IdClient)
                return Esito("Errore", "Client non riconosciuto dal launcher");

            JObject msg = string.IsNullOrEmpty(r.Messaggio) ? new JObject() : JObject.Parse(r.Messaggio);
            switch (r.Tipo)
            {
                case "CMessaggioRichiestaDatiLicenza":
                    return Esito("Errore", "Nessuna licenza registrata nel launcher. " + NESSUNA_LICENZA);
                case "CMessaggioAggiornaConfigurazione":
                    // Records which archive the program uses; the reply has the same type.
                    File.WriteAllText(Path.Combine(CartellaDati, "configurazione.json"), msg.ToString());
                    return Esito("Ok", "", "CMessaggioAggiornaConfigurazione", msg);
                case "CMessaggioAggiornaNumeratoreDemo":
                    string file = Path.Combine(CartellaDati, "numeratore_demo.txt");
                    int numero = File.Exists(file) && int.TryParse(File.ReadAllText(file).Trim(), out var n) ? n + 1 : 1;
                    File.WriteAllText(file, numero.ToString());
                    msg["Numero"] = numero;
                    return Esito("Ok", "Avvio DEMO n. " + numero, "CMessaggioAggiornaNumeratoreDemo", msg);
                case "CMessaggioRegistraPostazione":
                case "CMessaggioRichiestaBackup":
                case "CMessaggioRichiestaDurc":
                case "CMessaggioRichiestaElencoFatture":
                case "CMessaggioRichiestaSaveFattura":
                case "CMessaggioRichiestaDownloadFatture":
                case "CMessaggioRichiestaSearchFattura":
                case "CMessaggioRichiestaUploadDatiPrivacy":
                case "CMessaggioRichiestaCFErrati":
                case "CMessaggioRichiestaStatoPagoPA":
                case "CMessaggioRichiestaStatoPagoPAUpdate":
                case "CMessaggioRichiestaAnnullaPagoPA":
                case "CMessaggioRichiestaDownloadPdfPagoPA":
                case "CMessaggioRichiestaInvioFlussoPA":
                    return Esito("Errore", "Servizio non disponibile. " + NESSUNA_LICENZA);
            }
            return Esito("Errore", "Richiesta non gestita dal launcher: " + r.Tipo);
        }

        /// <summary>Sends ApriListaAnagraficaUI with the people ids (the call pop-up of the VoIP integration).</summary>
        public static void ApriListaAnagrafica(string ids)
        {
            var anagrafiche = ids.Split(',').Select(s => s.Trim()).Where(s => s != "").Select(s => new { IdAnagrafica = int.Parse(s) }).ToArray();
            var dati = JsonConvert.SerializeObject(new { Anagrafiche = anagrafiche });
            var messaggio = new { Action = AZIONE_APRI_LISTA_ANAGRAFICA_UI, Dati = dati };
            Scrivi(new Busta { Id = Guid.NewGuid().ToString(), Tipo = "CMessaggioNamedPipesBase", Messaggio = JsonConvert.SerializeObject(messaggio) });
            Console.WriteLine("Inviato ApriListaAnagraficaUI: " + ids);
        }

        static void LeggiComandi()
        {
            string riga;
            while ((riga = Console.ReadLine()) != null)
            {
                var parti = riga.Trim().Split(new[] { ' ' }, 2);
                if (parti[0] == "apri" && parti.Length == 2) ApriListaAnagrafica(parti[1]);
                else if (parti[0] == "esci") Environment.Exit(0);
                else if (parti[0] != "") Console.WriteLine("Comandi: apri <id>[,<id>...] | esci");
            }
        }
    }
}
