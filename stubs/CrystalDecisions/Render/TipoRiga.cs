// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// kinds of line of the plain listing.
namespace CrystalDecisions.CrystalReports.Engine
{
    internal enum TipoRiga
    {
        Titolo,
        Intestazione,
        Testo,
        Tag,
        NuovaPagina
    }
}
