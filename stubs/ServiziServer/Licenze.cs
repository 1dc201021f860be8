// Stand-in for the licence side of TalleRio's services server: every licence, workstation and support-fee
// request is refused. No licence, key or date passes here.
using System.Text;

namespace ServiziServer
{
    public static class Licenze
    {
        public const string MOTIVO = "Licenza non attiva: il gestore licenze sostitutivo non rilascia licenze";

        public static Risposta Rifiuta(Richiesta r, string servizio)
        {
            if (servizio == "aggiorna_postazione.php")
                // The workstation reply is "00|OK" when enabled, "00|<text>" when refused.
                return Risposta.Testo(Servizi.Righe("00|Postazione non abilitata. " + MOTIVO), false);
            return Risposta.Testo(Servizi.Righe(Servizi.Intestazione(Servizi.SERVIZIO_NON_ATTIVO, MOTIVO)), servizio == "invia_condomini.php");
        }
    }
}
