// Stand-in for the services server of TalleRio: common pieces of the text replies and of the data folder.
using System.IO;
using System.Linq;

namespace ServiziServer
{
    public static class Servizi
    {
        public const int OK = 0, ERRORE_LOGIN = 1, SERVIZIO_NON_ATTIVO = 2, DATI_NON_VALIDI = 3, ERRORE_SERVER = 4;

        /// <summary>The header line "00|code|text".</summary>
        public static string Intestazione(int codice, string testo) => "00|" + codice + "|" + testo;

        public static string Righe(params string[] righe) => string.Join("\r\n", righe.Where(x => x != null)) + "\r\n";

        /// <summary>The customer's folder (sub-folders created), or null without a customer code.</summary>
        public static string CartellaCliente(Richiesta r, params string[] sotto)
        {
            string cod = r.CodiceCliente;
            if (cod == "" || cod.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || cod.Contains("..")) return null;
            string c = Path.Combine(Program.CartellaDati, "clienti", cod);
            foreach (var s in sotto) c = Path.Combine(c, s);
            Directory.CreateDirectory(c);
            return c;
        }

        public static Risposta SenzaLogin(bool utf7) =>
            Risposta.Testo(Righe(Intestazione(ERRORE_LOGIN, "Codice cliente mancante")), utf7);

        public static string NomeSicuro(string nome) =>
            new string((nome ?? "").Select(ch => Path.GetInvalidFileNameChars().Contains(ch) || ch == '|' ? '_' : ch).ToArray());
    }
}
