// Part of the stand-in for the tax agency's portal: the portal's own check of tax codes.
using System.Linq;

namespace PortaleAdE
{
    public static class CControlloCodiceFiscale
    {
        public static bool PartitaIvaValida(string p)
        {
            if (p == null || p.Length != 11 || !p.All(char.IsDigit)) return false;
            int somma = 0;
            for (int i = 0; i < 10; i++)
            {
                int v = p[i] - '0';
                if (i % 2 == 1) { v *= 2; if (v > 9) v -= 9; }
                somma += v;
            }
            return (10 - somma % 10) % 10 == p[10] - '0';
        }

        public static bool CodiceFiscaleValido(string p)
        {
            if (p == null) return false;
            if (p.Length == 11) return PartitaIvaValida(p);
            // Only the 16th character is checked, not the layout of letters and digits that the
            // standard sets for a tax code, so any 15 letters or digits with a matching check
            // character pass.
            if (p.Length != 16 || !p.All(c => (c >= 'A' && c <= 'Z') || char.IsDigit(c))) return false;
            int[] dispari = { 1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23 };
            int somma = 0;
            for (int i = 0; i < 15; i++)
            {
                int v = char.IsDigit(p[i]) ? p[i] - '0' : p[i] - 'A';
                somma += i % 2 == 0 ? dispari[v] : v;
            }
            return p[15] == (char)('A' + somma % 26);
        }
    }
}
