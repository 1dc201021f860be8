// Part of the stand-in for the report engine (CrystalDecisions.*, not served by any registry):
// one column value of a data row, as the listing prints it.
namespace CrystalDecisions.CrystalReports.Engine
{
    internal class CampoDati
    {
        public CampoDati(string nome, string valore, bool vuoto)
        {
            Nome = nome;
            Valore = valore;
            Vuoto = vuoto;
        }

        public string Nome { get; private set; }
        public string Valore { get; private set; }
        /// <summary>Nothing, "", a zero, False or an unset date: left out of the listing, kept in CSV.</summary>
        public bool Vuoto { get; private set; }
    }
}
