// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// one line of text placed on a page (points from the top left corner).
namespace CrystalDecisions.CrystalReports.Engine
{
    internal class ElementoPagina
    {
        public double X;
        public double Y;
        public string Testo;
        public double Dimensione;
        public bool Grassetto;
    }
}
