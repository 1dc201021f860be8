/*
 * Severity levels for log messages, numbered from 0 in declaration order.
 */
namespace GecoWebScraping.Classi
{
    public enum LogGravitaEnum
    {
        dettagliato,
        per_utente,
        successo,
        warning,
        errore,
    }
}
