// Part of the stand-in for the tax agency's portal: a delegation request received by the portal.
using System;

namespace PortaleAdE
{
    public class CDelegaPortale
    {
        public string Protocollo { get; set; } = "";
        public string CodiceFiscaleCondominio { get; set; } = "";
        public string CodiceFiscaleRappresentante { get; set; } = "";
        public string Intermediario { get; set; } = "";
        public DateTime Data { get; set; }
    }
}
