// Part of the stand-in for Microsoft.Web.WebView2 (WebView2 runtime is Windows-only): the engine behind
// the stand-in browser, Debian's chromium, with an empty profile of its own, started once per process at
// the first browser made and ended with the process. On a display each page has a window of its own, kept
// off screen until the page is shown (WebView2.Show); with no display chromium runs headless. The machine
// may have no network: the flags keep chromium from calling out on its own.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace Microsoft.Web.WebView2.Core
{
    internal static class CProcessoChromium
    {
        private static readonly object _blocco = new object();
        private static Process _processo;
        private static string _cartellaProfilo;
        private static CClienteCdp _browser;
        private static int _porta;

        public const string MessaggioMancante = "Browser non disponibile: chromium non è installato (apt-get install -y chromium)";

        /// <summary>The client of the browser's own DevTools endpoint (contexts, targets); starts chromium if needed.</summary>
        public static CClienteCdp Browser
        {
            get
            {
                lock (_blocco)
                {
                    if (_browser == null || _processo == null || _processo.HasExited) Avvia();
                    return _browser;
                }
            }
        }

        public static int Porta
        {
            get { lock (_blocco) return _porta; }
        }

        private static string Eseguibile()
        {
            foreach (string cartella in (Environment.GetEnvironmentVariable("PATH") ?? "").Split(Path.PathSeparator).Concat(new[] { "/usr/bin" }))
                foreach (string nome in new[] { "chromium", "chromium-browser" })
                {
                    string percorso = Path.Combine(cartella, nome);
                    if (File.Exists(percorso)) return percorso;
                }
            return null;
        }

        private static void Avvia()
        {
            Chiudi();
            string eseguibile = Eseguibile();
            if (eseguibile == null) throw new CEccezioneCdp(MessaggioMancante);
            _cartellaProfilo = Path.Combine(Path.GetTempPath(), "webview2-chromium-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_cartellaProfilo);
            var avvio = new ProcessStartInfo(eseguibile,
                (Environment.GetEnvironmentVariable("DISPLAY") == null ? "--headless" : "--no-startup-window --window-position=-32000,-32000") + " --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking " +
                "--disable-component-update --disable-sync --remote-debugging-port=0 --user-data-dir=\"" + _cartellaProfilo + "\" about:blank")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            _processo = Process.Start(avvio);
            _processo.OutputDataReceived += (s, e) => { };
            _processo.ErrorDataReceived += (s, e) => { };
            _processo.BeginOutputReadLine();
            _processo.BeginErrorReadLine();
            AppDomain.CurrentDomain.ProcessExit -= AllaChiusura;
            AppDomain.CurrentDomain.ProcessExit += AllaChiusura;
            AppDomain.CurrentDomain.DomainUnload -= AllaChiusura;
            AppDomain.CurrentDomain.DomainUnload += AllaChiusura;

            // chromium writes its port and the browser's endpoint into the profile once it listens.
            string file = Path.Combine(_cartellaProfilo, "DevToolsActivePort");
            DateTime limite = DateTime.Now.AddSeconds(30);
            string[] righe = null;
            while (DateTime.Now < limite && !_processo.HasExited)
            {
                try
                {
                    if (File.Exists(file)) righe = File.ReadAllLines(file);
                }
                catch (IOException)
                {
                }
                if (righe != null && righe.Length >= 2) break;
                Thread.Sleep(50);
            }
            if (righe == null || righe.Length < 2)
            {
                Chiudi();
                throw new CEccezioneCdp("Browser non disponibile: chromium non si è avviato");
            }
            _porta = int.Parse(righe[0].Trim());
            _browser = CClienteCdp.ConnettiAsync("ws://127.0.0.1:" + _porta + righe[1].Trim()).GetAwaiter().GetResult();
        }

        private static void AllaChiusura(object sender, EventArgs e)
        {
            lock (_blocco) Chiudi();
        }

        private static void Chiudi()
        {
            _browser = null;
            try
            {
                if (_processo != null && !_processo.HasExited)
                {
                    _processo.Kill();
                    _processo.WaitForExit(5000);
                }
            }
            catch (Exception)
            {
            }
            _processo = null;
            try
            {
                if (_cartellaProfilo != null) Directory.Delete(_cartellaProfilo, true);
            }
            catch (Exception)
            {
            }
            _cartellaProfilo = null;
        }
    }
}
