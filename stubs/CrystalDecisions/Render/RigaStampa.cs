// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// one line of the plain listing that replaces a report's layout.
namespace CrystalDecisions.CrystalReports.Engine
{
    internal class RigaStampa
    {
        public RigaStampa(TipoRiga tipo, string testo, int livello)
        {
            Tipo = tipo;
            Testo = testo;
            Livello = livello;
        }

        public TipoRiga Tipo { get; private set; }
        public string Testo { get; private set; }
        public int Livello { get; private set; }
    }
}
