/*
 * Unrelated static helpers that share no state. File reading reports a missing or unreadable file
 * as an error result instead of throwing.
 */
using System;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;

namespace GecoWebScraping.Classi
{
    public static class CUtility
    {
        /// <summary>
        /// CallerMemberName fills in the calling member's name at compile time, so a call with no
        /// argument returns that name.
        /// </summary>
        public static string GetFunzioneChiamante([CallerMemberName] string pNomeFunzione = "")
        {
            return pNomeFunzione;
        }

        public static CEsitoOperazione<string> GetTestoDelFile(string pPercorso)
        {
            if (string.IsNullOrEmpty(pPercorso) || !File.Exists(pPercorso))
                return CEsitoOperazione<string>.CreaEsitoErrore($"File non trovato: {pPercorso}");
            try
            {
                return CEsitoOperazione<string>.CreaEsitoOK(File.ReadAllText(pPercorso));
            }
            catch (Exception ex)
            {
                return CEsitoOperazione<string>.CreaEsitoErrore($"Errore nella lettura del file {pPercorso}: {ex.Message}");
            }
        }

        /// <summary>Numeric hash of the text with exactly pCifre digits (SHA-256, reduced modulo 10^pCifre).</summary>
        public static string GeneraHashNumerico(string pTesto, int pCifre)
        {
            byte[] hash;
            using (var sha = SHA256.Create())
                hash = sha.ComputeHash(Encoding.UTF8.GetBytes(pTesto ?? ""));
            // The appended zero byte keeps the little-endian two's-complement value positive.
            // Without it, a hash whose last byte has its top bit set would give a negative
            // remainder.
            var numero = new BigInteger(hash.Concat(new byte[] { 0 }).ToArray());
            BigInteger resto = numero % BigInteger.Pow(10, pCifre);
            // A remainder of 42 with pCifre 6 gives "000042".
            return resto.ToString().PadLeft(pCifre, '0');
        }

        /// <summary>True for a well-formed tax code: 16 characters with the right check letter, or 11 digits with the right check digit.</summary>
        public static bool VerificaCodiceFiscale(string pCodice)
        {
            if (string.IsNullOrEmpty(pCodice)) return false;
            string cf = pCodice.Trim().ToUpperInvariant();
            if (cf.Length == 11) return cf.All(char.IsDigit) && CarattereControlloPartitaIva(cf.Substring(0, 10)) == cf[10];
            if (cf.Length != 16 || !cf.All(c => (c >= 'A' && c <= 'Z') || char.IsDigit(c))) return false;
            int[] dispari = { 1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23 };
            int somma = 0;
            for (int i = 0; i < 15; i++)
            {
                char c = cf[i];
                int v = char.IsDigit(c) ? c - '0' : c - 'A';
                // Even indexes go through the table, and odd indexes add the plain value. Digits
                // and letters share the values 0 to 9, so '3' and 'D' count alike.
                somma += (i % 2 == 0) ? dispari[v] : v;
            }
            return cf[15] == (char)('A' + somma % 26);
        }

        private static char CarattereControlloPartitaIva(string pPrimeDieci)
        {
            int somma = 0;
            for (int i = 0; i < 10; i++)
            {
                int v = pPrimeDieci[i] - '0';
                if (i % 2 == 1) { v *= 2; if (v > 9) v -= 9; }
                somma += v;
            }
            // Every second digit is doubled and reduced by 9 when above 9. A sum of 43 gives a
            // check digit of (10 - 3) % 10 = 7, and a sum of 40 gives 0.
            return (char)('0' + (10 - somma % 10) % 10);
        }

        public static string Base64Decode(string pTesto)
        {
            if (string.IsNullOrEmpty(pTesto)) return "";
            // Text that is not valid Base64 throws FormatException; only null and "" return "".
            return Encoding.UTF8.GetString(Convert.FromBase64String(pTesto));
        }
    }
}
