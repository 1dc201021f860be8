// Stand-in for the tax agency's web portal (portale, serviziae, telematici hosts; a server that can't
// be had here). Serves, on one local address, the pages and endpoints GecoWebScraping drives: login,
// change of work user, the invoices list/detail/file download (administrators' pages, and the professionals'
// choice of work user and consultation pages with the enrolment state), the delegation request to the tax
// drawer, the F24 list of a delegating subject, the telematic address and the cadastre search. Answers come from CDatiPortale and from what is posted.
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace PortaleAdE
{
    public class CPortale : IDisposable
    {
        private const int _fatturePerPagina = 50;
        private readonly ConcurrentDictionary<string, CSessionePortale> _sessioni = new ConcurrentDictionary<string, CSessionePortale>();
        private readonly CServerHttp _server;
        private int _protocollo;

        public CPortale(CDatiPortale pDati, int pPorta = 0)
        {
            Dati = pDati;
            _server = new CServerHttp(Gestisci, pPorta);
        }

        public CDatiPortale Dati { get; }
        public string Indirizzo => _server.Indirizzo;

        public void Dispose()
        {
            _server.Dispose();
        }

        private static string H(string s)
        {
            return WebUtility.HtmlEncode(s ?? "");
        }

        private static string Pagina(string pTitolo, string pCorpo, CSessionePortale pSessione = null)
        {
            var sb = new StringBuilder("<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>" + H(pTitolo) + "</title></head><body>");
            if (pSessione?.Utente != null)
            {
                string utenza = string.IsNullOrEmpty(pSessione.Utenza) ? pSessione.Utente.CodiceFiscale : pSessione.Utenza;
                var soggetto = pSessione.Utente.Incarichi.FirstOrDefault(s => s.CodiceFiscale == utenza);
                sb.Append("<header><div id=\"user-info-data-container\"><span class=\"nome-utenza\">" + H(soggetto?.Denominazione ?? pSessione.Utente.Nome) + "</span> - <span class=\"cf-utenza\">" + H(utenza) + "</span></div>");
                sb.Append("<div id=\"utente\">Utente: <strong>" + H(pSessione.Utente.UserName) + "</strong></div>");
                sb.Append("<a class=\"btn btn-secondary\" href=\"/PortaleWeb/logout\">Esci</a></header>");
            }
            sb.Append(pCorpo).Append("</body></html>");
            return sb.ToString();
        }

        private CSessionePortale Sessione(CRichiestaHttp pRichiesta, CRispostaHttp pRisposta)
        {
            string id = pRichiesta.Cookie("sid");
            if (id != null && _sessioni.TryGetValue(id, out CSessionePortale s)) return s;
            s = new CSessionePortale { Id = Guid.NewGuid().ToString("N") };
            _sessioni[s.Id] = s;
            pRisposta.Intestazioni.Add(new System.Collections.Generic.KeyValuePair<string, string>("Set-Cookie", "sid=" + s.Id + "; Path=/; Domain=agenziaentrate.gov.it"));
            return s;
        }

        private CRispostaHttp Gestisci(CRichiestaHttp r)
        {
            var risposta = new CRispostaHttp();
            CSessionePortale s = Sessione(r, risposta);
            string p = r.Percorso.TrimEnd('/');
            CRispostaHttp esito;
            if (p.Equals("/PortaleWeb/home", StringComparison.OrdinalIgnoreCase)) esito = Home(s, "");
            else if (p.Equals("/PortaleWeb/login", StringComparison.OrdinalIgnoreCase)) esito = Login(r, s);
            else if (p.Equals("/PortaleWeb/logout", StringComparison.OrdinalIgnoreCase)) { s.Utente = null; s.Utenza = ""; s.XAppl = ""; esito = Home(s, ""); }
            else if (p.StartsWith("/cons/cons-services/rs/fatture/file/", StringComparison.OrdinalIgnoreCase)) esito = FileFatturaConsultazione(r, p.Substring(p.LastIndexOf('/') + 1));
            else if (s.Utente == null && !p.StartsWith("/fatture-rest", StringComparison.OrdinalIgnoreCase)) esito = Home(s, "Sessione scaduta: effettuare l'accesso");
            else if (p.Equals("/cons/cons-services/rs/sessione", StringComparison.OrdinalIgnoreCase)) esito = new CRispostaHttp { TipoContenuto = "application/json", Corpo = Encoding.UTF8.GetBytes("{}") };
            else if (p.Equals("/PortaleWeb/cambiautenza", StringComparison.OrdinalIgnoreCase)) esito = CambiaUtenza(r, s);
            else if (p.Equals("/PortaleWeb/servizi/accessoFatturazione", StringComparison.OrdinalIgnoreCase)) esito = AccessoFatturazione(s);
            else if (p.Equals("/PortaleWeb/servizi/accessoFatturazione/accedi", StringComparison.OrdinalIgnoreCase)) esito = AccediFatturazione(s);
            else if (p.StartsWith("/portale/scelta-utenza-lavoro", StringComparison.OrdinalIgnoreCase)) esito = SceltaUtenzaLavoro(r, s);
            else if (p.Equals("/cons/cons-web", StringComparison.OrdinalIgnoreCase)) esito = HomeConsultazione(s);
            else if (p.Equals("/PortaleWeb/servizi/catasto/ricerca", StringComparison.OrdinalIgnoreCase)) esito = RicercaCatasto(r, s);
            else if (p.Equals("/FattureWeb/indirizzo-telematico", StringComparison.OrdinalIgnoreCase)) esito = IndirizzoTelematico(r, s);
            else if (p.Equals("/PortaleWeb/servizi/cassetto/versamenti", StringComparison.OrdinalIgnoreCase)) esito = VersamentiF24(r, s);
            else if (p.Equals("/FattureWeb/fatture/elenco", StringComparison.OrdinalIgnoreCase)) esito = ElencoFatture(r, s);
            else if (p.StartsWith("/FattureWeb/fatture/dettaglio/", StringComparison.OrdinalIgnoreCase)) esito = DettaglioFattura(p.Substring(p.LastIndexOf('/') + 1), s);
            else if (p.StartsWith("/fatture-rest/rs/fatture/file/", StringComparison.OrdinalIgnoreCase)) esito = FileFattura(r, p.Substring(p.LastIndexOf('/') + 1));
            else if (p.EndsWith("/GestDelegheCass/Inserimento/IIns.jsp", StringComparison.OrdinalIgnoreCase)) esito = InserimentoDelega(r, s);
            else if (p.EndsWith("/GestDelegheCass/Inserimento/IConf.jsp", StringComparison.OrdinalIgnoreCase)) esito = ConfermaDelega(r, s);
            else esito = CRispostaHttp.Errore(404, "Pagina non trovata: " + r.Percorso);
            esito.Intestazioni.AddRange(risposta.Intestazioni);
            return esito;
        }

        private CRispostaHttp Home(CSessionePortale s, string pErrore)
        {
            if (s.Utente != null)
                return CRispostaHttp.Html(Pagina("Area riservata", "<h1>Area riservata</h1><p>Benvenuto " + H(s.Utente.Nome) + "</p>", s));
            string errore = string.IsNullOrEmpty(pErrore) ? "" : "<div class=\"alert alert-error\">" + H(pErrore) + "</div>";
            return CRispostaHttp.Html(Pagina("Accesso", "<h1>Accedi all'area riservata</h1>" + errore +
                "<form id=\"login\" method=\"post\" action=\"/PortaleWeb/login\">" +
                "<label for=\"username\">Nome utente</label><input id=\"username\" name=\"username\" type=\"text\">" +
                "<label for=\"password\">Password</label><input id=\"password\" name=\"password\" type=\"password\">" +
                "<label for=\"pin\">PIN</label><input id=\"pin\" name=\"pin\" type=\"password\">" +
                "<button type=\"submit\" class=\"btn btn-primary\">Accedi</button></form>"));
        }

        private CRispostaHttp Login(CRichiestaHttp r, CSessionePortale s)
        {
            var utente = Dati.Utenti.FirstOrDefault(u => u.UserName == r.Campo("username"));
            if (utente == null || utente.Password != r.Campo("password") || utente.Pin != r.Campo("pin"))
                return Home(s, "Credenziali non valide");
            s.Utente = utente;
            s.Utenza = utente.CodiceFiscale;
            return Home(s, "");
        }

        private CRispostaHttp CambiaUtenza(CRichiestaHttp r, CSessionePortale s)
        {
            if (r.Metodo == "POST")
            {
                string scelta = r.Campo("utenza");
                if (r.Campo("tipoUtenza") == "2" && s.Utente.Incarichi.Any(i => i.CodiceFiscale == scelta))
                {
                    s.Utenza = scelta;
                    s.XAppl = "";
                    return CRispostaHttp.Html(Pagina("Area riservata", "<h1>Utenza di lavoro impostata</h1>", s));
                }
                if (r.Campo("tipoUtenza") == "1")
                {
                    s.Utenza = s.Utente.CodiceFiscale;
                    return CRispostaHttp.Html(Pagina("Area riservata", "<h1>Utenza di lavoro impostata</h1>", s));
                }
            }
            var sb = new StringBuilder("<h1>Cambia utenza di lavoro</h1><form method=\"post\" action=\"/PortaleWeb/cambiautenza\">");
            sb.Append("<label><input type=\"radio\" name=\"tipoUtenza\" value=\"1\" checked> Me stesso</label>");
            if (s.Utente.Incarichi.Count > 0)
            {
                sb.Append("<label><input type=\"radio\" name=\"tipoUtenza\" value=\"2\"> Incaricato</label>");
                sb.Append("<select id=\"utenza\" name=\"utenza\"><option value=\"0\">Seleziona il soggetto</option>");
                foreach (var i in s.Utente.Incarichi) sb.Append("<option value=\"" + H(i.CodiceFiscale) + "\">" + H(i.CodiceFiscale) + "</option>");
                sb.Append("</select>");
            }
            sb.Append("<button type=\"submit\" class=\"btn btn-primary\">Conferma</button></form>");
            return CRispostaHttp.Html(Pagina("Cambia utenza di lavoro", sb.ToString(), s));
        }

        private CRispostaHttp AccessoFatturazione(CSessionePortale s)
        {
            s.XAppl = Guid.NewGuid().ToString("N");
            return CRispostaHttp.Html(Pagina("Fatture e Corrispettivi", "<h1>Fatture e Corrispettivi</h1><a href=\"https://serviziae.agenziaentrate.gov.it/FattureWeb/fatture/elenco\">Consultazione</a>" +
                "<div class=\"card card-default\"><div class=\"card-body\">Accesso dei cittadini</div><form method=\"post\" action=\"/PortaleWeb/servizi/accessoFatturazione/accedi\"><button type=\"submit\" class=\"btn btn-primary\">Accedi</button></form></div>" +
                "<div class=\"card card-default\"><div class=\"card-body\">Area riservata a chi è titolare di una partita IVA</div><form method=\"post\" action=\"/PortaleWeb/servizi/accessoFatturazione/accedi\"><button type=\"submit\" class=\"btn btn-primary\">Accedi</button></form></div>", s));
        }

        private CRispostaHttp AccediFatturazione(CSessionePortale s)
        {
            return CRispostaHttp.Html(Pagina("Fatture e Corrispettivi", "<h1>Fatture e Corrispettivi</h1><a href=\"/portale/scelta-utenza-lavoro\">Cambia utenza di lavoro</a>", s));
        }

        /// <summary>Choice of the work user of the invoices service: type (me / incaricato), then the subject.</summary>
        private CRispostaHttp SceltaUtenzaLavoro(CRichiestaHttp r, CSessionePortale s)
        {
            string errore = "";
            if (r.Metodo == "POST" && r.Campo("tipo") == "1")
                return PortletUtenza(s, s.Utente.CodiceFiscale);
            if (r.Metodo == "POST" && r.Campo("tipo") == "2")
            {
                var sb = new StringBuilder("<h1>Scelta utenza di lavoro</h1><form method=\"post\" action=\"/portale/scelta-utenza-lavoro/incaricato\"><select id=\"ut2a\" name=\"cf\"><option value=\"\">Seleziona il soggetto</option>");
                foreach (var i in s.Utente.Incarichi) sb.Append("<option>" + H(i.CodiceFiscale) + "</option>");
                sb.Append("</select><button type=\"submit\" id=\"tipo_incarico_submit\">Conferma</button></form>");
                return CRispostaHttp.Html(Pagina("Scelta utenza di lavoro", sb.ToString(), s));
            }
            if (r.Metodo == "POST" && r.Percorso.TrimEnd('/').EndsWith("/incaricato"))
            {
                string cf = r.Campo("cf");
                if (s.Utente.Incarichi.Any(i => i.CodiceFiscale == cf)) return PortletUtenza(s, cf);
                errore = "<div class=\"alert alert-error\">Il soggetto " + H(cf) + " non risulta tra le utenze di lavoro</div>";
            }
            return CRispostaHttp.Html(Pagina("Scelta utenza di lavoro", "<h1>Scelta utenza di lavoro</h1>" + errore +
                "<div id=\"utenza-1\"><form method=\"post\" action=\"/portale/scelta-utenza-lavoro\">" +
                "<label><input type=\"radio\" name=\"tipo\" id=\"ut1a1\" value=\"1\"> Me stesso</label>" +
                (s.Utente.Incarichi.Count > 0 ? "<label><input type=\"radio\" name=\"tipo\" id=\"ut1a2\" value=\"2\"> Incaricato</label>" : "") +
                "<button type=\"submit\" id=\"tipo_ut_button\">Prosegui</button></form></div>", s));
        }

        private CRispostaHttp PortletUtenza(CSessionePortale s, string pCodiceFiscale)
        {
            s.Utenza = pCodiceFiscale;
            return CRispostaHttp.Html(Pagina("Utenza di lavoro", "<div id=\"p_SceltaUtenzaLavoro_WAR_SceltaUtenzaLavoroportlet\"><p>Utente: <strong>" + H(s.Utente.UserName) +
                "</strong></p><div id=\"per-conto\">Per conto di: <strong>" + H(pCodiceFiscale) + "</strong></div></div>", s));
        }

        /// <summary>
        /// The invoices consultation: one page whose views (home with the enrolment state, search and list of the received
        /// or issued invoices, invoice detail) are drawn by its script from the address' fragment, as the portal's does.
        /// Its API calls carry the session's token in "x-token"; the invoice files are given for that token.
        /// </summary>
        private CRispostaHttp HomeConsultazione(CSessionePortale s)
        {
            s.XToken = Guid.NewGuid().ToString("N");
            var soggetto = s.Utente.Incarichi.FirstOrDefault(i => i.CodiceFiscale == s.Utenza);
            string adesione = soggetto == null || soggetto.Adesione == "" ? "" : "<p class=\"alert ng-binding\">" + H(soggetto.Adesione) + "</p>";
            var it = new CultureInfo("it-IT");
            Func<CFatturaPortale, string, string, string> json = (f, piva, nome) => "{id:" + Js("R" + f.Id) + ",tipo:" + Js(f.TipoDocumento) + ",numero:" + Js(f.Numero) +
                ",data:" + Js(f.Data.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) + ",soggetto:" + Js(piva + "\t" + nome) + ",imponibile:" + Js(f.Imponibile.ToString("N2", it)) +
                ",imposta:" + Js(f.Imposta.ToString("N2", it)) + ",sdi:" + Js(f.IdSdi) + ",destinatario:" + Js(f.CodiceDestinatario) + ",file:" + Js(f.NomeFile) + "}";
            string ricevute = string.Join(",", Dati.Fatture.Where(f => f.CodiceFiscaleCessionario == s.Utenza).OrderBy(f => f.Data).Select(f => json(f, f.PartitaIvaCedente, f.DenominazioneCedente)));
            string emesse = string.Join(",", Dati.Fatture.Where(f => f.PartitaIvaCedente == s.Utenza).OrderBy(f => f.Data).Select(f => json(f, f.CodiceFiscaleCessionario, f.DenominazioneCessionario)));
            string corpo = "<div id=\"spinner\" style=\"display:none\"></div><div id=\"vista\"></div>" +
                "<template id=\"home\"><div id=\"homepage\"><h1 class=\"ng-scope\">Home Consultazione</h1>" + adesione +
                "<a class=\"show\" href=\"#/fatture/ricevute\">Le tue fatture ricevute</a> <a class=\"show\" href=\"#/fatture/emesse\">Le tue fatture emesse</a></div></template>" +
                "<script>var dati = { ricevute: [" + ricevute + "], emesse: [" + emesse + "] }; var token = " + Js(s.XToken) + ";" + _scriptConsultazione + "</script>";
            return CRispostaHttp.Html(Pagina("Fatture e Corrispettivi", corpo, s));
        }

        private static string Js(string s)
        {
            return "'" + (s ?? "").Replace("\\", "\\\\").Replace("'", "\\'").Replace("<", "\\x3c") + "'";
        }

        private const string _scriptConsultazione = @"
var stato = { tipo: '', elenco: null, pagina: 1, dal: '', al: '' };
var perPagina = 50;
fetch('/cons/cons-services/rs/sessione', { headers: { 'x-token': token, 'x-b2bcookie': token } });
function h(t) { var d = document.createElement('div'); d.textContent = t; return d.innerHTML; }
function giorno(t) { var p = (t || '').split('/'); return p.length == 3 ? new Date(+p[2], +p[1] - 1, +p[0]) : null; }
function cerca() {
  stato.dal = document.getElementById('dal').value; stato.al = document.getElementById('al').value;
  var da = giorno(stato.dal), a = giorno(stato.al);
  stato.elenco = dati[stato.tipo].filter(function(f) { var g = giorno(f.data); return da && a && g >= da && g <= a; });
  stato.pagina = 1; vista(); return false;
}
function pagina(n) { var tot = Math.max(1, Math.ceil(stato.elenco.length / perPagina)); stato.pagina = Math.min(Math.max(1, n), tot); vista(); }
function ricerca() {
  return '<h1>Fatture ' + stato.tipo + '</h1><form onsubmit=""return cerca()""><label>Dal</label><input id=""dal"" type=""text"" value=""' + h(stato.dal) + '"">' +
    '<label>Al</label><input id=""al"" type=""text"" value=""' + h(stato.al) + '""><button type=""submit"">Cerca</button></form>';
}
function elenco() {
  if (stato.elenco === null) return '';
  if (stato.elenco.length === 0) return '<p class=""alert ng-binding"">Documenti non trovati</p>';
  var tot = Math.ceil(stato.elenco.length / perPagina), r = '<nav aria-label=""Paginazione elenco fatture""><ul class=""pagination"">';
  r += '<li><a data-ng-click=""vm.setPage(1)"" onclick=""pagina(1)"">Prima</a></li>';
  for (var i = 1; i <= tot; i++) r += '<li><a data-ng-click=""vm.setPage(page)"" onclick=""pagina(' + i + ')"">Vai alla pagina ' + i + '</a></li>';
  r += '<li><a data-ng-click=""vm.setPage(vm.pager.currentPage + 1)"" onclick=""pagina(stato.pagina + 1)"">Successiva</a></li>';
  r += '<li><a data-ng-click=""vm.setPage(vm.pager.totalPages)"" onclick=""pagina(' + tot + ')"">Ultima</a></li></ul></nav>';
  r += '<table id=""table-elenco""><tr><th>Tipo</th><th>Numero</th><th>Data</th><th>Soggetto</th><th>Imponibile</th><th>Imposta</th><th>SdI</th><th>Consegnata</th><th></th><th></th><th></th></tr>';
  stato.elenco.slice((stato.pagina - 1) * perPagina, stato.pagina * perPagina).forEach(function(f) {
    r += '<tr><td>' + h(f.tipo) + '</td><td>' + h(f.numero) + '</td><td>' + h(f.data) + '</td><td>' + h(f.soggetto) + '</td><td>' + h(f.imponibile) + '</td><td>' + h(f.imposta) +
      '</td><td>' + h(f.sdi) + '</td><td>Sì</td><td></td><td></td><td><a href=""#/fatture/dettaglio/' + h(f.id) + '"">Dettaglio</a></td></tr>';
  });
  return r + '</table>';
}
function dettaglio(id) {
  var f = dati.ricevute.concat(dati.emesse).filter(function(x) { return x.id === id; })[0];
  if (!f) return '<div class=""alert alert-warning ng-scope"">Fattura non disponibile</div>';
  return '<h1>Dettaglio fattura ' + h(f.numero) + '</h1><a title=""download file fattura "">Scarica file fattura</a>' +
    '<button type=""button"" data-target=""#anteprima-modal"" onclick=""document.getElementById(\'dati-trasmissione\').style.display = \'\'"">Anteprima</button>' +
    '<div id=""anteprima-modal""><ul id=""dati-trasmissione"" style=""display:none""><li>Identificativo SdI: <span>' + h(f.sdi) + '</span></li><li>Data: <span>' + h(f.data) +
    '</span></li><li>Nome file: <span>' + h(f.file) + '</span></li><li>Codice destinatario: <span>' + h(f.destinatario) + '</span></li></ul>' +
    '<a class=""btn-default"" data-dismiss=""modal"" onclick=""document.getElementById(\'dati-trasmissione\').style.display = \'none\'"">Chiudi</a></div>' +
    '<a data-ng-click=""vm.backtoLista()"" onclick=""location.hash = \'#/fatture/' + stato.tipo + '\'"">Torna all\'elenco</a>';
}
function vista() {
  var v = document.getElementById('vista'), m = location.hash.match(/^#\/fatture\/(ricevute|emesse)$/), d = location.hash.match(/^#\/fatture\/dettaglio\/(.+)$/);
  if (m) { if (stato.tipo !== m[1]) { stato.tipo = m[1]; stato.elenco = null; } v.innerHTML = ricerca() + elenco(); }
  else if (d) v.innerHTML = dettaglio(d[1]);
  else v.innerHTML = document.getElementById('home').innerHTML;
}
window.addEventListener('hashchange', vista); vista();";

        /// <summary>
        /// An invoice file of the consultation, for the token of a session working for its recipient or issuer. A key that
        /// is only the start of an invoice's identifier is answered 304 (the portal wants the whole identifier).
        /// </summary>
        private CRispostaHttp FileFatturaConsultazione(CRichiestaHttp r, string pChiave)
        {
            string token = r.Intestazione("x-token");
            CSessionePortale s = _sessioni.Values.FirstOrDefault(x => !string.IsNullOrEmpty(token) && x.XToken == token && x.Utente != null);
            if (s == null) return CRispostaHttp.Errore(401, "Non autorizzato");
            var fatture = Dati.Fatture.Where(f => f.CodiceFiscaleCessionario == s.Utenza || f.PartitaIvaCedente == s.Utenza).ToList();
            CFatturaPortale fattura = fatture.FirstOrDefault(f => f.Id == pChiave);
            if (fattura == null)
                return fatture.Any(f => f.Id.StartsWith(pChiave)) ? new CRispostaHttp { Stato = 304 } : CRispostaHttp.Errore(404, "Fattura non trovata");
            var risposta = new CRispostaHttp { TipoContenuto = "application/xml", Corpo = Encoding.UTF8.GetBytes(XmlFattura(fattura).ToString()) };
            risposta.Intestazioni.Add(new System.Collections.Generic.KeyValuePair<string, string>("Content-Disposition", "attachment; filename=" + fattura.NomeFile));
            return risposta;
        }

        private static string ScriptXAppl(CSessionePortale s)
        {
            return "<script>localStorage.setItem('x-appl', '" + s.XAppl + "');</script>";
        }

        private static bool LeggiData(string pTesto, out DateTime pData)
        {
            return DateTime.TryParseExact(pTesto ?? "", "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out pData);
        }

        private CRispostaHttp ElencoFatture(CRichiestaHttp r, CSessionePortale s)
        {
            if (string.IsNullOrEmpty(s.XAppl))
                return CRispostaHttp.Html(Pagina("Fatture e Corrispettivi", "<div class=\"alert alert-warning ng-scope\">Accedere dal servizio Fatture e Corrispettivi</div>", s));
            string dal = r.Campo("dataDal"), al = r.Campo("dataAl");
            var sb = new StringBuilder(ScriptXAppl(s) + "<h1>Le tue fatture</h1><form method=\"get\" action=\"/FattureWeb/fatture/elenco\">");
            sb.Append("<label for=\"dataDal\">Dal</label><input id=\"dataDal\" name=\"dataDal\" type=\"text\" value=\"" + H(dal) + "\">");
            sb.Append("<label for=\"dataAl\">Al</label><input id=\"dataAl\" name=\"dataAl\" type=\"text\" value=\"" + H(al) + "\">");
            sb.Append("<button type=\"reset\" class=\"btn\">Annulla</button><button type=\"submit\" class=\"btn btn-primary\">Cerca</button></form>");
            if (r.Query["dataDal"] != null)
            {
                if (!LeggiData(dal, out DateTime da) || !LeggiData(al, out DateTime a) || da > a)
                    sb.Append("<p class=\"alert-content\">Le date indicate non sono valide</p>");
                else
                {
                    var fatture = Dati.Fatture.Where(f => f.CodiceFiscaleCessionario == s.Utenza && f.Data >= da && f.Data <= a).OrderBy(f => f.Data).ToList();
                    if (fatture.Count == 0)
                        sb.Append("<p class=\"alert-content\">Documenti non trovati</p>");
                    else
                    {
                        int pagine = (fatture.Count + _fatturePerPagina - 1) / _fatturePerPagina;
                        int pagina = int.TryParse(r.Query["pagina"], out int n) && n >= 1 && n <= pagine ? n : 1;
                        string url = "/FattureWeb/fatture/elenco?dataDal=" + Uri.EscapeDataString(dal) + "&dataAl=" + Uri.EscapeDataString(al) + "&pagina=";
                        s.UltimoElenco = url + pagina;
                        sb.Append("<h3>Fatture ricevute nel periodo " + H(dal) + " - " + H(al) + "</h3>");
                        sb.Append("<nav aria-label=\"Paginazione ...\"><ul class=\"pagination\">");
                        sb.Append("<li><a class=\"page-link\"" + (pagina > 1 ? " href=\"" + url + "1\"" : "") + ">Prima Pagina</a></li>");
                        for (int i = 1; i <= pagine; i++)
                            sb.Append(i == pagina ? "<li><span class=\"page-link\">Pagina " + i + "</span></li>" : "<li><a class=\"page-link\" href=\"" + url + i + "\">" + i + "</a></li>");
                        sb.Append("<li><a class=\"page-link\"" + (pagina < pagine ? " href=\"" + url + pagine + "\"" : "") + ">Ultima pagina</a></li></ul></nav>");
                        sb.Append("<table id=\"table-elenco\"><tr><th>Tipo documento</th><th>Numero</th><th>Data</th><th>Fornitore</th><th>Imponibile</th><th>Imposta</th><th>SdI</th><th>Consegnata</th><th></th></tr>");
                        foreach (var f in fatture.Skip((pagina - 1) * _fatturePerPagina).Take(_fatturePerPagina))
                        {
                            sb.Append("<tr><th>" + H(f.TipoDocumento) + "</th><td>" + H(f.Numero) + "</td><td>" + f.Data.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>");
                            sb.Append("<td>" + H(f.PartitaIvaCedente + " - " + f.DenominazioneCedente) + "</td><td>" + f.Imponibile.ToString("N2", new CultureInfo("it-IT")) + "</td><td>" + f.Imposta.ToString("N2", new CultureInfo("it-IT")) + "</td>");
                            sb.Append("<td>" + H(f.IdSdi) + "</td><td>Sì</td><td><a href=\"../fatture/dettaglio/" + H(f.Id) + "\">Dettaglio</a></td></tr>");
                        }
                        sb.Append("</table>");
                    }
                }
            }
            return CRispostaHttp.Html(Pagina("Le tue fatture", sb.ToString(), s));
        }

        private CFatturaPortale FatturaDellaSessione(string pId, CSessionePortale s)
        {
            return Dati.Fatture.FirstOrDefault(f => f.Id.StartsWith(pId) && pId.Length >= 14 && f.CodiceFiscaleCessionario == s.Utenza);
        }

        private CRispostaHttp DettaglioFattura(string pId, CSessionePortale s)
        {
            CFatturaPortale f = FatturaDellaSessione(pId, s);
            if (f == null)
                return CRispostaHttp.Html(Pagina("Dettaglio fattura", "<div class=\"alert alert-warning ng-scope\">Fattura non disponibile per l'utenza di lavoro</div>", s));
            string corpo = ScriptXAppl(s) + "<h1>Dettaglio fattura " + H(f.Numero) + "</h1>" +
                "<a title=\"download file fattura \" href=\"/fatture-rest/rs/fatture/file/" + H(f.Id) + "?tipoFile=FILE_FATTURA&amp;download=1\">Scarica file fattura</a>" +
                "<button type=\"button\" data-target=\"#anteprima-modal\" onclick=\"document.getElementById('dati-trasmissione').hidden = false;\">Anteprima</button>" +
                "<div id=\"anteprima-modal\"><ul id=\"dati-trasmissione\" hidden>" +
                "<li>Identificativo SdI: <span>" + H(f.IdSdi) + "</span></li><li>Data ricezione: <span>" + f.Data.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</span></li>" +
                "<li>Nome file: <span>" + H(f.NomeFile) + "</span></li><li>Codice destinatario: <span>" + H(f.CodiceDestinatario) + "</span></li></ul>" +
                "<a class=\"btn-default\" data-dismiss=\"modal\" onclick=\"document.getElementById('dati-trasmissione').hidden = true;\">Chiudi</a></div>" +
                "<a id=\"tornaIndietro\" href=\"" + H(s.UltimoElenco) + "\">Torna all'elenco</a>";
            return CRispostaHttp.Html(Pagina("Dettaglio fattura", corpo, s));
        }

        /// <summary>The invoice file, for the application token (x-appl) of a session working for the invoice's recipient.</summary>
        private CRispostaHttp FileFattura(CRichiestaHttp r, string pId)
        {
            string token = r.Intestazione("x-appl");
            CSessionePortale s = _sessioni.Values.FirstOrDefault(x => !string.IsNullOrEmpty(token) && x.XAppl == token && x.Utente != null);
            if (s == null) return CRispostaHttp.Errore(401, "Non autorizzato");
            CFatturaPortale f = FatturaDellaSessione(pId, s);
            if (f == null) return CRispostaHttp.Errore(404, "Fattura non trovata");
            var risposta = new CRispostaHttp { TipoContenuto = "application/xml", Corpo = Encoding.UTF8.GetBytes(XmlFattura(f).ToString()) };
            risposta.Intestazioni.Add(new System.Collections.Generic.KeyValuePair<string, string>("Content-Disposition", "attachment; filename=" + f.NomeFile));
            return risposta;
        }

        /// <summary>
        /// The document holds only part of the FatturaPA 1.2 content. Elements that schema requires
        /// are left out, such as the Sede of both parties, the RegimeFiscale of the seller and the
        /// DettaglioLinee rows, so the file would not validate against that schema, unlike the
        /// invoices the portal serves.
        /// </summary>
        public static XDocument XmlFattura(CFatturaPortale f)
        {
            XNamespace p = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2";
            var invariante = CultureInfo.InvariantCulture;
            return new XDocument(new XDeclaration("1.0", "UTF-8", null),
                new XElement(p + "FatturaElettronica", new XAttribute("versione", "FPR12"), new XAttribute(XNamespace.Xmlns + "p", p),
                    new XElement("FatturaElettronicaHeader",
                        new XElement("DatiTrasmissione",
                            new XElement("IdTrasmittente", new XElement("IdPaese", "IT"), new XElement("IdCodice", f.PartitaIvaCedente)),
                            new XElement("ProgressivoInvio", f.Id.Substring(f.Id.Length - 5)),
                            new XElement("FormatoTrasmissione", "FPR12"),
                            new XElement("CodiceDestinatario", f.CodiceDestinatario)),
                        new XElement("CedentePrestatore", new XElement("DatiAnagrafici",
                            new XElement("IdFiscaleIVA", new XElement("IdPaese", "IT"), new XElement("IdCodice", f.PartitaIvaCedente)),
                            new XElement("Anagrafica", new XElement("Denominazione", f.DenominazioneCedente)))),
                        new XElement("CessionarioCommittente", new XElement("DatiAnagrafici",
                            new XElement("CodiceFiscale", f.CodiceFiscaleCessionario),
                            new XElement("Anagrafica", new XElement("Denominazione", f.DenominazioneCessionario))))),
                    new XElement("FatturaElettronicaBody",
                        new XElement("DatiGenerali", new XElement("DatiGeneraliDocumento",
                            new XElement("TipoDocumento", f.TipoDocumento), new XElement("Divisa", "EUR"),
                            new XElement("Data", f.Data.ToString("yyyy-MM-dd", invariante)), new XElement("Numero", f.Numero),
                            new XElement("ImportoTotaleDocumento", (f.Imponibile + f.Imposta).ToString("0.00", invariante)))),
                        new XElement("DatiBeniServizi",
                            new XElement("DatiRiepilogo",
                                new XElement("AliquotaIVA", f.Aliquota.ToString("0.00", invariante)),
                                new XElement("ImponibileImporto", f.Imponibile.ToString("0.00", invariante)),
                                new XElement("Imposta", f.Imposta.ToString("0.00", invariante)))))));
        }

        private static string FormDelega(string pErrore, string pCfCondominio, string pCfRappresentante)
        {
            return "<h1>Inserimento delega alla consultazione del cassetto fiscale</h1>" + pErrore +
                "<form method=\"post\" action=\"IIns.jsp\">" +
                "<label><input type=\"radio\" name=\"tipoInt\" value=\"1\" tabindex=\"1\"> Persona fisica</label>" +
                "<label><input type=\"radio\" name=\"tipoInt\" value=\"2\" tabindex=\"2\"> Soggetto diverso da persona fisica</label>" +
                "<label>Codice fiscale del delegante</label><input type=\"text\" name=\"codFisc11\" value=\"" + H(pCfCondominio) + "\">" +
                "<label>Codice fiscale del rappresentante</label><input type=\"text\" name=\"codFiscRappr\" value=\"" + H(pCfRappresentante) + "\">" +
                "<input type=\"submit\" class=\"conferma\" value=\"Conferma\"></form>";
        }

        private static string FormPin(string pErrore, string pCfCondominio, string pCfRappresentante)
        {
            return "<h1>Conferma della richiesta di delega</h1>" + pErrore +
                "<p>Delegante: " + H(pCfCondominio) + " - Rappresentante: " + H(pCfRappresentante) + "</p>" +
                "<form method=\"post\" action=\"IConf.jsp\"><input type=\"hidden\" name=\"codFisc11\" value=\"" + H(pCfCondominio) + "\">" +
                "<input type=\"hidden\" name=\"codFiscRappr\" value=\"" + H(pCfRappresentante) + "\">" +
                "<label for=\"codicepin\">Codice PIN</label><input type=\"password\" id=\"codicepin\" name=\"codicepin\">" +
                "<input type=\"submit\" class=\"conferma\" value=\"Conferma\"></form>";
        }

        private CRispostaHttp InserimentoDelega(CRichiestaHttp r, CSessionePortale s)
        {
            if (r.Metodo != "POST")
                return CRispostaHttp.Html(Pagina("Deleghe", FormDelega("", "", ""), s));
            string cfCondominio = r.Campo("codFisc11").Trim().ToUpperInvariant();
            string cfRappresentante = r.Campo("codFiscRappr").Trim().ToUpperInvariant();
            if (!CControlloCodiceFiscale.PartitaIvaValida(cfCondominio) || !CControlloCodiceFiscale.CodiceFiscaleValido(cfRappresentante))
                return CRispostaHttp.Html(Pagina("Deleghe", FormDelega("<div id=\"errore\">Codice fiscale del delegante o del rappresentante non valido</div>", cfCondominio, cfRappresentante), s));
            return CRispostaHttp.Html(Pagina("Deleghe", FormPin("", cfCondominio, cfRappresentante), s));
        }

        private CRispostaHttp ConfermaDelega(CRichiestaHttp r, CSessionePortale s)
        {
            string cfCondominio = r.Campo("codFisc11"), cfRappresentante = r.Campo("codFiscRappr");
            if (r.Campo("codicepin") != s.Utente.Pin)
                return CRispostaHttp.Html(Pagina("Deleghe", FormPin("<div class=\"error\">Codice PIN errato</div>", cfCondominio, cfRappresentante), s));
            var delega = new CDelegaPortale
            {
                Protocollo = DateTime.Now.ToString("yyyyMMdd") + (System.Threading.Interlocked.Increment(ref _protocollo)).ToString("D6"),
                CodiceFiscaleCondominio = cfCondominio,
                CodiceFiscaleRappresentante = cfRappresentante,
                Intermediario = s.Utente.CodiceFiscale,
                Data = DateTime.Now,
            };
            lock (Dati.Deleghe) Dati.Deleghe.Add(delega);
            return CRispostaHttp.Html(Pagina("Deleghe", "<h1>Richiesta di delega acquisita</h1><p>Protocollo " + H(delega.Protocollo) + "</p>", s));
        }

        private CRispostaHttp RicercaCatasto(CRichiestaHttp r, CSessionePortale s)
        {
            var righe = Dati.Catasto.Where(c => c.CodiceCatastaleComune == r.Campo("comune") && c.Foglio == r.Campo("foglio") && c.Particella == r.Campo("particella") && c.Sub == r.Campo("sub")).ToList();
            var sb = new StringBuilder("<h1>Ricerca catastale</h1><div id=\"esito-ricerca\">" + righe.Count + " intestatari</div><table id=\"intestatari\"><thead><tr><th>Codice fiscale</th><th>Cognome</th><th>Nome</th></tr></thead><tbody>");
            foreach (var c in righe) sb.Append("<tr><td>" + H(c.CodiceFiscale) + "</td><td>" + H(c.Cognome) + "</td><td>" + H(c.Nome) + "</td></tr>");
            sb.Append("</tbody></table>");
            return CRispostaHttp.Html(Pagina("Catasto", sb.ToString(), s));
        }

        private CRispostaHttp IndirizzoTelematico(CRichiestaHttp r, CSessionePortale s)
        {
            string esito = "";
            if (s.Utenza == s.Utente.CodiceFiscale)
                return CRispostaHttp.Html(Pagina("Indirizzo telematico", "<div class=\"alert alert-error\">Scegliere prima l'utenza di lavoro</div>", s));
            if (r.Metodo == "POST")
            {
                string codice = r.Campo("codiceDestinatario").Trim().ToUpperInvariant();
                lock (Dati.IndirizziTelematici)
                {
                    if (r.Campo("azione") == "rimuovi")
                    {
                        Dati.IndirizziTelematici.Remove(s.Utenza);
                        esito = "<p class=\"alert alert-success\">Registrazione dell'indirizzo telematico rimossa</p>";
                    }
                    else if (codice.Length == 7 && codice.All(char.IsLetterOrDigit))
                    {
                        Dati.IndirizziTelematici[s.Utenza] = codice;
                        esito = "<p class=\"alert alert-success\">Indirizzo telematico " + H(codice) + " registrato</p>";
                    }
                    else
                        esito = "<p class=\"alert alert-error\">Il codice destinatario deve avere 7 caratteri alfanumerici</p>";
                }
            }
            string attuale;
            lock (Dati.IndirizziTelematici) Dati.IndirizziTelematici.TryGetValue(s.Utenza, out attuale);
            return CRispostaHttp.Html(Pagina("Indirizzo telematico", "<h1>Registrazione dell'indirizzo telematico</h1>" + esito +
                "<div id=\"indirizzo-telematico\">Codice destinatario registrato: <span id=\"codice-attuale\">" + H(attuale) + "</span></div>" +
                "<form method=\"post\" action=\"/FattureWeb/indirizzo-telematico\"><input type=\"text\" id=\"codiceDestinatario\" name=\"codiceDestinatario\">" +
                "<button type=\"submit\" id=\"registra\" name=\"azione\" value=\"registra\">Registra</button>" +
                "<button type=\"submit\" id=\"rimuovi\" name=\"azione\" value=\"rimuovi\">Rimuovi</button></form>", s));
        }

        /// <summary>F24 payments of a subject that has delegated the logged user (delegations received by this portal).</summary>
        private CRispostaHttp VersamentiF24(CRichiestaHttp r, CSessionePortale s)
        {
            var sb = new StringBuilder("<h1>Cassetto fiscale delegato - Versamenti F24</h1><form method=\"post\" action=\"/PortaleWeb/servizi/cassetto/versamenti\">" +
                "<input type=\"text\" id=\"cfDelegante\" name=\"cfDelegante\"><input type=\"text\" id=\"dataDal\" name=\"dataDal\"><input type=\"text\" id=\"dataAl\" name=\"dataAl\">" +
                "<label><input type=\"checkbox\" id=\"conSaldi\" name=\"conSaldi\" value=\"1\"> Con i saldi dei crediti</label>" +
                "<button type=\"submit\" id=\"cerca\">Cerca</button></form>");
            if (r.Metodo == "POST")
            {
                string cf = r.Campo("cfDelegante").Trim().ToUpperInvariant();
                bool delegato;
                lock (Dati.Deleghe) delegato = Dati.Deleghe.Any(d => d.CodiceFiscaleCondominio == cf && d.Intermediario == s.Utente.CodiceFiscale);
                if (!delegato)
                    sb.Append("<div class=\"alert alert-error\">Non risulta una delega alla consultazione del cassetto fiscale di " + H(cf) + "</div>");
                else if (!LeggiData(r.Campo("dataDal"), out DateTime da) || !LeggiData(r.Campo("dataAl"), out DateTime a) || da > a)
                    sb.Append("<div class=\"alert alert-error\">Periodo non valido</div>");
                else
                {
                    var it = new CultureInfo("it-IT");
                    var righe = Dati.Versamenti.Where(v => v.CodiceFiscale == cf && v.Data >= da && v.Data <= a).OrderBy(v => v.Data).ToList();
                    sb.Append("<table id=\"versamenti\"><tr><th>Data versamento</th><th>Codice tributo</th><th>Anno di riferimento</th><th>Importo a debito</th><th>Importo a credito</th><th>Rateazione/Mese rif.</th></tr>");
                    foreach (var v in righe)
                        sb.Append("<tr><td>" + v.Data.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td><td>" + H(v.CodiceTributo) + "</td><td>" + H(v.AnnoRiferimento) + "</td><td>" + v.ImportoDebito.ToString("N2", it) + "</td><td>" + v.ImportoCredito.ToString("N2", it) + "</td><td>" + H(v.MeseRiferimento) + "</td></tr>");
                    sb.Append("</table>");
                    if (r.Campo("conSaldi") == "1")
                    {
                        sb.Append("<table id=\"saldi\"><tr><th>Codice tributo</th><th>Anno di riferimento</th><th>Credito utilizzato</th></tr>");
                        foreach (var g in righe.Where(v => v.ImportoCredito > 0).GroupBy(v => new { v.CodiceTributo, v.AnnoRiferimento }))
                            sb.Append("<tr><td>" + H(g.Key.CodiceTributo) + "</td><td>" + H(g.Key.AnnoRiferimento) + "</td><td>" + g.Sum(v => v.ImportoCredito).ToString("N2", it) + "</td></tr>");
                        sb.Append("</table>");
                    }
                }
            }
            return CRispostaHttp.Html(Pagina("Cassetto fiscale", sb.ToString(), s));
        }
    }
}
