// Part of the stand-in for the tax agency's portal: an HTTP request as read from the socket.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web;

namespace PortaleAdE
{
    public class CRichiestaHttp
    {
        public string Metodo { get; set; } = "GET";
        public string Percorso { get; set; } = "/";
        public NameValueCollection Query { get; set; } = new NameValueCollection();
        public NameValueCollection Form { get; set; } = new NameValueCollection();
        public Dictionary<string, string> Intestazioni { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string Intestazione(string pNome)
        {
            return Intestazioni.TryGetValue(pNome, out string v) ? v : null;
        }

        public string Cookie(string pNome)
        {
            foreach (string parte in (Intestazione("Cookie") ?? "").Split(';'))
            {
                string[] kv = parte.Trim().Split(new[] { '=' }, 2);
                if (kv.Length == 2 && kv[0] == pNome) return kv[1];
            }
            return null;
        }

        public string Campo(string pNome)
        {
            return (Metodo == "POST" ? Form[pNome] : null) ?? Query[pNome] ?? "";
        }

        public static NameValueCollection LeggiCampi(string pTesto)
        {
            return HttpUtility.ParseQueryString(pTesto ?? "");
        }
    }
}
