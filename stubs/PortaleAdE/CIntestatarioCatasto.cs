// Part of the stand-in for the tax agency's portal: a holder of a unit in the cadastre.
namespace PortaleAdE
{
    public class CIntestatarioCatasto
    {
        public string CodiceCatastaleComune { get; set; } = "";
        public string Foglio { get; set; } = "";
        public string Particella { get; set; } = "";
        public string Sub { get; set; } = "";
        public string CodiceFiscale { get; set; } = "";
        public string Cognome { get; set; } = "";
        public string Nome { get; set; } = "";
    }
}
