// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// gives PDFsharp the TrueType font of the listing (family "ListaReport"): Arial from the Windows fonts folder, or
// DejaVu Sans (Debian fonts-dejavu-core), or the first .ttf found under the usual font folders.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PdfSharp.Fonts;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal class RisolutoreFont : IFontResolver
    {
        public const string Famiglia = "ListaReport";
        private static readonly object mBlocco = new object();
        private static bool mRegistrato;
        private readonly string mRegolare;
        private readonly string mGrassetto;

        private RisolutoreFont(string regolare, string grassetto)
        {
            mRegolare = regolare;
            mGrassetto = grassetto;
        }

        /// <summary>Registers the resolver once, unless the program already set one that knows the family.</summary>
        public static void Registra()
        {
            lock (mBlocco)
            {
                if (mRegistrato) return;
                string regolare, grassetto;
                CercaFont(out regolare, out grassetto);
                if (regolare == null)
                    throw new ExportException("Nessun font TrueType trovato per creare il PDF (installare fonts-dejavu-core).");
                RisolutoreFont r = new RisolutoreFont(regolare, grassetto);
                if (GlobalFontSettings.FontResolver == null)
                    GlobalFontSettings.FontResolver = r;
                else if (GlobalFontSettings.FallbackFontResolver == null)
                    GlobalFontSettings.FallbackFontResolver = r;
                mRegistrato = true;
            }
        }

        private static void CercaFont(out string regolare, out string grassetto)
        {
            string win = Environment.GetFolderPath(Environment.SpecialFolder.Fonts);
            List<string[]> coppie = new List<string[]>();
            if (!string.IsNullOrEmpty(win))
                coppie.Add(new[] { Path.Combine(win, "arial.ttf"), Path.Combine(win, "arialbd.ttf") });
            foreach (string d in new[] { "/usr/share/fonts/truetype/dejavu", "/usr/share/fonts/TTF", "/usr/share/fonts/dejavu", "/usr/share/fonts/truetype" })
                coppie.Add(new[] { Path.Combine(d, "DejaVuSans.ttf"), Path.Combine(d, "DejaVuSans-Bold.ttf") });
            foreach (string[] c in coppie)
                if (File.Exists(c[0]))
                {
                    regolare = c[0];
                    grassetto = File.Exists(c[1]) ? c[1] : null;
                    return;
                }
            grassetto = null;
            regolare = null;
            foreach (string d in new[] { "/usr/share/fonts", "/usr/local/share/fonts", win })
            {
                if (string.IsNullOrEmpty(d) || !Directory.Exists(d)) continue;
                regolare = Directory.EnumerateFiles(d, "*.ttf", SearchOption.AllDirectories).OrderBy(f => f).FirstOrDefault();
                if (regolare != null) return;
            }
        }

        public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic)
        {
            if (!string.Equals(familyName, Famiglia, StringComparison.OrdinalIgnoreCase)) return null;
            if (isBold && mGrassetto != null) return new FontResolverInfo("LR-Grassetto");
            return new FontResolverInfo("LR-Regolare", isBold, isItalic);
        }

        public byte[] GetFont(string faceName)
        {
            return File.ReadAllBytes(faceName == "LR-Grassetto" ? mGrassetto : mRegolare);
        }
    }
}
