// Part of the stand-in for the tax agency's portal: an HTTP response.
using System.Collections.Generic;
using System.Text;

namespace PortaleAdE
{
    public class CRispostaHttp
    {
        public int Stato { get; set; } = 200;
        public string TipoContenuto { get; set; } = "text/html; charset=utf-8";
        public List<KeyValuePair<string, string>> Intestazioni { get; } = new List<KeyValuePair<string, string>>();
        public byte[] Corpo { get; set; } = new byte[0];

        public static CRispostaHttp Html(string pHtml)
        {
            return new CRispostaHttp { Corpo = Encoding.UTF8.GetBytes(pHtml) };
        }

        public static CRispostaHttp Errore(int pStato, string pTesto)
        {
            return new CRispostaHttp { Stato = pStato, TipoContenuto = "text/plain; charset=utf-8", Corpo = Encoding.UTF8.GetBytes(pTesto) };
        }
    }
}
