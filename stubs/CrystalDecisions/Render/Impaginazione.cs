// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// lays the listing out on A4 pages (points). Long lines wrap; a tag line never wraps (its size shrinks to fit).
using System;
using System.Collections.Generic;
using System.Text;

namespace CrystalDecisions.CrystalReports.Engine
{
    internal static class Impaginazione
    {
        /// <summary>
        /// Every page is A4 portrait here; Crystal Reports uses the paper size and orientation set
        /// in the report.
        /// </summary>
        public const double Larghezza = 595.28;
        public const double Altezza = 841.89;
        public const double Margine = 40;

        /// <summary>misura(testo, dimensione, grassetto) gives the width of a text in points.</summary>
        public static List<List<ElementoPagina>> Impagina(List<RigaStampa> righe, Func<string, double, bool, double> misura)
        {
            List<List<ElementoPagina>> pagine = new List<List<ElementoPagina>>();
            List<ElementoPagina> pagina = new List<ElementoPagina>();
            pagine.Add(pagina);
            double y = Margine;
            double fondo = Altezza - Margine - 20;

            foreach (RigaStampa r in righe)
            {
                if (r.Tipo == TipoRiga.NuovaPagina)
                {
                    if (pagina.Count > 0)
                    {
                        pagina = new List<ElementoPagina>();
                        pagine.Add(pagina);
                        y = Margine;
                    }
                    continue;
                }
                double x = Margine + r.Livello * 10;
                double larghezza = (Larghezza - Margine - x) * 0.97;
                // Sizes are fixed for each kind of line here; Crystal Reports uses the font each
                // object has in the design.
                double dim = r.Tipo == TipoRiga.Titolo ? 13 : r.Tipo == TipoRiga.Intestazione ? 10 : r.Tipo == TipoRiga.Tag ? 7 : 8.5;
                bool grassetto = r.Tipo == TipoRiga.Titolo || r.Tipo == TipoRiga.Intestazione;
                List<string> linee;
                if (r.Tipo == TipoRiga.Tag)
                {
                    while (dim > 3 && misura(r.Testo, dim, false) > larghezza) dim -= 0.5;
                    linee = new List<string> { r.Testo };
                }
                else
                {
                    linee = AVaCapo(r.Testo, dim, grassetto, larghezza, misura);
                }
                if (r.Tipo == TipoRiga.Intestazione) y += dim * 0.6;
                foreach (string l in linee)
                {
                    if (y + dim * 1.3 > fondo)
                    {
                        pagina = new List<ElementoPagina>();
                        pagine.Add(pagina);
                        y = Margine;
                    }
                    pagina.Add(new ElementoPagina { X = x, Y = y, Testo = l, Dimensione = dim, Grassetto = grassetto });
                    y += dim * 1.3;
                }
            }
            return pagine;
        }

        private static List<string> AVaCapo(string testo, double dim, bool grassetto, double larghezza, Func<string, double, bool, double> misura)
        {
            List<string> r = new List<string>();
            foreach (string paragrafo in testo.Replace("\r\n", "\n").Split('\n'))
            {
                StringBuilder linea = new StringBuilder();
                foreach (string parola in paragrafo.Split(' '))
                {
                    string prova = linea.Length == 0 ? parola : linea + " " + parola;
                    if (misura(prova, dim, grassetto) <= larghezza)
                    {
                        linea.Clear().Append(prova);
                        continue;
                    }
                    if (linea.Length > 0) r.Add(linea.ToString());
                    linea.Clear();
                    string resto = parola;
                    while (resto.Length > 1 && misura(resto, dim, grassetto) > larghezza)
                    {
                        int n = resto.Length - 1;
                        while (n > 1 && misura(resto.Substring(0, n), dim, grassetto) > larghezza) n--;
                        r.Add(resto.Substring(0, n));
                        resto = resto.Substring(n);
                    }
                    linea.Append(resto);
                }
                r.Add(linea.ToString());
            }
            return r;
        }
    }
}
