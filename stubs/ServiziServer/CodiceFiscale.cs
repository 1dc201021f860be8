// Stand-in for the services server of TalleRio: fiscal-code checks used by the fiscal data services.
using System.Linq;
using System.Text.RegularExpressions;

namespace ServiziServer
{
    /// <summary>Italian fiscal codes: recognising them in text and checking their control character.</summary>
    public static class CodiceFiscale
    {
        static readonly int[] Dispari = { 1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23 };
        public static readonly Regex PersonaFisica = new Regex(@"\b[A-Z]{6}[0-9LMNPQRSTUV]{2}[A-EHLMPRST][0-9LMNPQRSTUV]{2}[A-Z][0-9LMNPQRSTUV]{3}[A-Z]\b", RegexOptions.Compiled);

        static int Valore(char c, bool dispari)
        {
            int i = char.IsDigit(c) ? c - '0' : c - 'A';
            return dispari ? Dispari[i] : i;
        }

        /// <summary>The control character of the first 15 characters of a 16-character fiscal code.</summary>
        public static char CarattereControllo(string primi15)
        {
            int somma = 0;
            for (int i = 0; i < 15; i++) somma += Valore(primi15[i], i % 2 == 0);
            return (char)('A' + somma % 26);
        }

        public static bool IsValido(string cf)
        {
            if (cf == null || cf.Length != 16 || !PersonaFisica.IsMatch(cf)) return false;
            return CarattereControllo(cf.Substring(0, 15)) == cf[15];
        }

        /// <summary>The same code with the right control character.</summary>
        public static string Corretto(string cf) => cf.Substring(0, 15) + CarattereControllo(cf.Substring(0, 15));

        public static string[] Trova(string testo) =>
            PersonaFisica.Matches(testo.ToUpperInvariant()).Cast<Match>().Select(m => m.Value).Distinct().ToArray();
    }
}
