// Stand-in for the shortcut object of IWshRuntimeLibrary (Windows Script Host COM interop, not served by any
// registry). A shortcut is a small UTF-8 text file at its path with the lines "TargetPath=..." and
// "Description=..."; it is read back when the file exists and written by Save.
using System;
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public class WshShortcut : IWshShortcut
    {
        private const string ChiaveTarget = "TargetPath=";
        private const string ChiaveDescrizione = "Description=";

        internal WshShortcut(string percorso)
        {
            FullName = percorso;
            TargetPath = "";
            Description = "";
            if (File.Exists(percorso))
            {
                foreach (string riga in File.ReadAllLines(percorso, Encoding.UTF8))
                {
                    if (riga.StartsWith(ChiaveTarget, StringComparison.Ordinal))
                        TargetPath = riga.Substring(ChiaveTarget.Length);
                    else if (riga.StartsWith(ChiaveDescrizione, StringComparison.Ordinal))
                        Description = riga.Substring(ChiaveDescrizione.Length);
                }
            }
        }

        public string FullName { get; private set; }
        public string TargetPath { get; set; }
        public string Description { get; set; }

        /// <summary>Writes target and description to the file (the folder must exist).</summary>
        public void Save()
        {
            File.WriteAllText(FullName, ChiaveTarget + (TargetPath ?? "") + "\n" + ChiaveDescrizione + (Description ?? "") + "\n", new UTF8Encoding(false));
        }
    }
}
