// Part of the stand-in for the tax agency's portal: a registered user (Fisconline/Entratel credentials)
// and the subjects it is "incaricato" for.
using System.Collections.Generic;

namespace PortaleAdE
{
    public class CUtentePortale
    {
        public string UserName { get; set; } = "";
        public string Password { get; set; } = "";
        public string Pin { get; set; } = "";
        public string CodiceFiscale { get; set; } = "";
        public string Nome { get; set; } = "";
        public List<CSoggettoPortale> Incarichi { get; } = new List<CSoggettoPortale>();
    }
}
