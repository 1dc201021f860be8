// Stand-in for the update server of TalleRio (URL_Aggiornamenti): serves the files of dati/versioni and computes
// the version files from them.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace ServiziServer
{
    public static class Aggiornamenti
    {
        static readonly Regex VersioneNelNome = new Regex(@"_(\d+(\.\d+){1,3})\.(exe|msi|zip)$", RegexOptions.IgnoreCase);

        public static Risposta Gestisci(Richiesta r)
        {
            string cartella = Path.Combine(Program.CartellaDati, "versioni");
            Directory.CreateDirectory(cartella);
            string nome = Path.GetFileName(r.Percorso);
            switch (nome.ToLowerInvariant())
            {
                case "ultima_versione.txt":
                    // The highest version among the program's packages named <name>_<version>.exe|msi|zip.
                    var versioni = Directory.GetFiles(cartella).Select(f => VersioneNelNome.Match(Path.GetFileName(f)))
                                            .Where(m => m.Success).Select(m => new Version(m.Groups[1].Value)).ToList();
                    if (versioni.Count == 0) return NonTrovato("nessun pacchetto del programma in " + cartella);
                    return Risposta.Testo(versioni.Max().ToString() + "\r\n", false);
                case "ultima_versione_dll_ade.txt":
                    string dll = Path.Combine(cartella, "GecoWebScraping.dll");
                    if (!File.Exists(dll)) return NonTrovato("GecoWebScraping.dll assente");
                    return Risposta.Testo(FileVersionInfo.GetVersionInfo(dll).FileVersion + "\r\n", false);
            }
            if (nome == "" || nome.Contains("..")) return NonTrovato(nome);
            string percorso = Path.Combine(cartella, nome);
            if (!File.Exists(percorso)) return NonTrovato(nome);
            return new Risposta { Corpo = File.ReadAllBytes(percorso), TipoContenuto = "application/octet-stream", Descrizione = nome };
        }

        static Risposta NonTrovato(string cosa) =>
            new Risposta { Stato = 404, Corpo = System.Text.Encoding.UTF8.GetBytes("non trovato: " + cosa), Descrizione = "404 " + cosa };
    }
}
