// Stand-in for BancoPosta Impresa Online (a bank's site that can't be had here): login, choice of the
// company, and for each account the statement, the list of movements and the 896 list (credited
// postal slips) of a period, built from CDatiBancoPosta.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using PortaleAdE;

namespace PortaleBancoPosta
{
    public class CPortaleBancoPosta : IDisposable
    {
        private readonly ConcurrentDictionary<string, CSessioneBancoPosta> _sessioni = new ConcurrentDictionary<string, CSessioneBancoPosta>();
        private readonly CServerHttp _server;

        public CPortaleBancoPosta(CDatiBancoPosta pDati, int pPorta = 0)
        {
            Dati = pDati;
            _server = new CServerHttp(Gestisci, pPorta);
        }

        public CDatiBancoPosta Dati { get; }
        public string Indirizzo => _server.Indirizzo;

        public void Dispose()
        {
            _server.Dispose();
        }

        private static string H(string s)
        {
            return WebUtility.HtmlEncode(s ?? "");
        }

        private static CRispostaHttp Pagina(string pCorpo)
        {
            return CRispostaHttp.Html("<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>BancoPosta Impresa Online</title></head><body>" + pCorpo + "</body></html>");
        }

        private CRispostaHttp Gestisci(CRichiestaHttp r)
        {
            string id = r.Cookie("bpsid");
            CSessioneBancoPosta s;
            string nuovoCookie = null;
            if (id == null || !_sessioni.TryGetValue(id, out s))
            {
                s = new CSessioneBancoPosta { Id = Guid.NewGuid().ToString("N") };
                _sessioni[s.Id] = s;
                nuovoCookie = "bpsid=" + s.Id + "; Path=/; Domain=poste.it";
            }
            string p = r.Percorso.TrimEnd('/');
            CRispostaHttp esito;
            if (p.Equals("/bpiol/home", StringComparison.OrdinalIgnoreCase)) esito = Home(s, "");
            else if (p.Equals("/bpiol/login", StringComparison.OrdinalIgnoreCase)) esito = Login(r, s);
            else if (s.Utente == null) esito = Home(s, "Sessione scaduta");
            else if (p.Equals("/bpiol/azienda", StringComparison.OrdinalIgnoreCase)) esito = Azienda(r, s);
            else if (p.Equals("/bpiol/documenti", StringComparison.OrdinalIgnoreCase)) esito = Documenti(r, s);
            else if (p.Equals("/bpiol/file", StringComparison.OrdinalIgnoreCase)) esito = File(r, s);
            else esito = CRispostaHttp.Errore(404, "Pagina non trovata");
            if (nuovoCookie != null) esito.Intestazioni.Add(new KeyValuePair<string, string>("Set-Cookie", nuovoCookie));
            return esito;
        }

        private static CRispostaHttp Home(CSessioneBancoPosta s, string pErrore)
        {
            if (s.Utente != null)
                return Pagina("<div id=\"area-riservata\">Benvenuto " + H(s.Utente.UserName) + "</div><a href=\"/bpiol/azienda\">Scegli azienda</a>");
            return Pagina("<h1>BancoPosta Impresa Online</h1>" + (pErrore == "" ? "" : "<div class=\"messaggio-errore\">" + H(pErrore) + "</div>") +
                "<form id=\"login\" method=\"post\" action=\"/bpiol/login\"><input id=\"username\" name=\"username\" type=\"text\"><input id=\"password\" name=\"password\" type=\"password\">" +
                "<button type=\"submit\" id=\"accedi\">Accedi</button></form>");
        }

        private CRispostaHttp Login(CRichiestaHttp r, CSessioneBancoPosta s)
        {
            var utente = Dati.Utenti.FirstOrDefault(u => u.UserName == r.Campo("username") && u.Password == r.Campo("password"));
            if (utente == null) return Home(s, "Credenziali non valide");
            s.Utente = utente;
            return Home(s, "");
        }

        private static CRispostaHttp Azienda(CRichiestaHttp r, CSessioneBancoPosta s)
        {
            if (r.Metodo == "POST")
                s.Azienda = s.Utente.Aziende.FirstOrDefault(a => a.CodiceAzienda == r.Campo("azienda")) ?? s.Azienda;
            var sb = new StringBuilder("<div id=\"area-riservata\">" + H(s.Utente.UserName) + "</div>");
            if (s.Azienda != null) sb.Append("<div id=\"azienda-attiva\">" + H(s.Azienda.CodiceAzienda) + " - " + H(s.Azienda.Denominazione) + "</div>");
            sb.Append("<form method=\"post\" action=\"/bpiol/azienda\"><select id=\"azienda\" name=\"azienda\">");
            foreach (var a in s.Utente.Aziende) sb.Append("<option value=\"" + H(a.CodiceAzienda) + "\">" + H(a.Denominazione) + "</option>");
            sb.Append("</select><button type=\"submit\" id=\"scegli\">Scegli</button></form>");
            return Pagina(sb.ToString());
        }

        private static bool Periodo(CRichiestaHttp r, out DateTime pDal, out DateTime pAl)
        {
            pAl = default;
            return DateTime.TryParseExact(r.Campo("dal"), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out pDal)
                && DateTime.TryParseExact(r.Campo("al"), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out pAl) && pDal <= pAl;
        }

        private static string ErroreRichiesta(CRichiestaHttp r, CSessioneBancoPosta s)
        {
            if (s.Azienda == null) return "Scegliere prima l'azienda";
            if (!s.Azienda.Iban.Contains(r.Campo("iban"))) return "Il conto " + r.Campo("iban") + " non appartiene all'azienda";
            if (!new[] { "EstrattoDelConto", "ListaMovimenti", "Mod896" }.Contains(r.Campo("tipo"))) return "Documento non disponibile";
            if (!Periodo(r, out _, out _)) return "Periodo non valido";
            return null;
        }

        private static CRispostaHttp Documenti(CRichiestaHttp r, CSessioneBancoPosta s)
        {
            string errore = ErroreRichiesta(r, s);
            if (errore != null) return Pagina("<div class=\"messaggio-errore\">" + H(errore) + "</div>");
            string query = string.Join("&", new[] { "iban", "tipo", "dal", "al" }.Select(k => k + "=" + Uri.EscapeDataString(r.Campo(k))));
            return Pagina("<h1>" + H(r.Campo("tipo")) + " " + H(r.Campo("iban")) + "</h1><a class=\"scarica-documento\" href=\"/bpiol/file?" + H(query) + "\">Scarica</a>");
        }

        private CRispostaHttp File(CRichiestaHttp r, CSessioneBancoPosta s)
        {
            string errore = ErroreRichiesta(r, s);
            if (errore != null) return CRispostaHttp.Errore(400, errore);
            Periodo(r, out DateTime dal, out DateTime al);
            string iban = r.Campo("iban");
            var invariante = CultureInfo.InvariantCulture;
            var movimenti = Dati.Movimenti.Where(m => m.Iban == iban && m.Data >= dal && m.Data <= al).OrderBy(m => m.Data).ToList();
            var sb = new StringBuilder();
            switch (r.Campo("tipo"))
            {
                case "Mod896":
                    foreach (var m in movimenti.Where(x => x.Bollettino != ""))
                        sb.AppendLine(string.Join(";", iban, m.Data.ToString("dd/MM/yyyy", invariante), m.Bollettino, m.Importo.ToString("0.00", invariante), m.Descrizione));
                    break;
                case "EstrattoDelConto":
                    decimal saldo = Dati.Movimenti.Where(m => m.Iban == iban && m.Data < dal).Sum(m => m.Importo);
                    sb.AppendLine("SALDO INIZIALE;" + dal.ToString("dd/MM/yyyy", invariante) + ";" + saldo.ToString("0.00", invariante));
                    foreach (var m in movimenti)
                        sb.AppendLine(string.Join(";", m.Data.ToString("dd/MM/yyyy", invariante), m.DataValuta.ToString("dd/MM/yyyy", invariante), m.Importo.ToString("0.00", invariante), m.Descrizione));
                    sb.AppendLine("SALDO FINALE;" + al.ToString("dd/MM/yyyy", invariante) + ";" + (saldo + movimenti.Sum(m => m.Importo)).ToString("0.00", invariante));
                    break;
                default:
                    foreach (var m in movimenti)
                        sb.AppendLine(string.Join(";", m.Data.ToString("dd/MM/yyyy", invariante), m.Importo.ToString("0.00", invariante), m.Descrizione));
                    break;
            }
            var risposta = new CRispostaHttp { TipoContenuto = "text/plain; charset=utf-8", Corpo = Encoding.UTF8.GetBytes(sb.ToString()) };
            risposta.Intestazioni.Add(new KeyValuePair<string, string>("Content-Disposition", "attachment; filename=" + r.Campo("tipo") + ".txt"));
            return risposta;
        }
    }
}
