// Stand-in for the condominium website (URL_SitoOnlineCondominio + "/..."), which can't be had. It keeps per customer
// code what the program publishes (POST /sync/invia.php: condominiums with their years and owners), lets an owner log in
// (GET /index.php?cod=&username=&password=) and send a change of his own data (POST /modifica.php), which then waits
// for the administrator: GET /sync/ricevi.php?stato=da_approvare|approvati returns it, POST /sync/esito.php?azione=
// approva|annulla moves it to the approved ones or drops it. Replies are JSON {esito: "ok" | text, ...}.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServiziServer
{
    public static class Sito
    {
        static readonly object Blocco = new object();

        public static Risposta Gestisci(Richiesta r, string nome)
        {
            string cartella = Servizi.CartellaCliente(r, "sito");
            if (nome == "index.php") cartella = CartellaDaCodice(r.P("cod"));
            if (cartella == null) return Json(new JObject { ["esito"] = "Codice cliente mancante" });
            lock (Blocco)
            {
                switch (nome)
                {
                    case "invia.php": return Invia(r, cartella);
                    case "ricevi.php": return Ricevi(r, cartella);
                    case "esito.php": return Esito(r, cartella);
                    case "index.php": return Pagina(r, cartella);
                    case "modifica.php": return Modifica(r, cartella);
                    case "elenco.php": return Json(new JObject { ["esito"] = "ok", ["cartelle"] = new JArray() });
                }
            }
            return Json(new JObject { ["esito"] = "Servizio del sito sconosciuto: " + nome });
        }

        static string CartellaDaCodice(string cod)
        {
            var r = new Richiesta();
            r.Parametri["cod_cliente"] = cod ?? "";
            return Servizi.CartellaCliente(r, "sito");
        }

        static Risposta Json(JObject o) =>
            new Risposta { Corpo = new UTF8Encoding(false).GetBytes(o.ToString(Formatting.None)), TipoContenuto = "application/json; charset=utf-8", Descrizione = (string)o["esito"] };

        static JObject Leggi(string cartella, string file, string radice)
        {
            string p = Path.Combine(cartella, file);
            return File.Exists(p) ? JObject.Parse(File.ReadAllText(p)) : new JObject { [radice] = new JArray() };
        }

        static void Scrivi(string cartella, string file, JObject o) => File.WriteAllText(Path.Combine(cartella, file), o.ToString());

        /// <summary>Keeps the condominiums sent (one entry per condominium id, replaced by a later sending).</summary>
        static Risposta Invia(Richiesta r, string cartella)
        {
            JObject dati;
            try { dati = JObject.Parse(Encoding.UTF8.GetString(r.Corpo)); }
            catch (JsonException) { return Json(new JObject { ["esito"] = "Dati inviati non validi" }); }
            var arrivati = dati["condomini"] as JArray;
            if (arrivati == null) return Json(new JObject { ["esito"] = "Nessun condominio nei dati inviati" });
            var archivio = Leggi(cartella, "condomini.json", "condomini");
            var tenuti = (JArray)archivio["condomini"];
            foreach (JObject c in arrivati)
            {
                var vecchio = tenuti.FirstOrDefault(x => (string)x["id"] == (string)c["id"]);
                vecchio?.Remove();
                tenuti.Add(c);
            }
            Scrivi(cartella, "condomini.json", archivio);
            return Json(new JObject { ["esito"] = "ok", ["condomini"] = arrivati.Count });
        }

        static Risposta Ricevi(Richiesta r, string cartella)
        {
            string stato = r.P("stato") == "" ? "da_approvare" : r.P("stato");
            var ricevuti = (JArray)Leggi(cartella, "ricevuti.json", "dati")["dati"];
            var scelti = new JArray(ricevuti.Where(d => (string)d["stato"] == stato).Select(d => d.DeepClone()));
            return Json(new JObject { ["esito"] = "ok", ["dati"] = scelti });
        }

        static Risposta Esito(Richiesta r, string cartella)
        {
            string azione = r.P("azione");
            if (azione != "approva" && azione != "annulla") return Json(new JObject { ["esito"] = "Azione sconosciuta: " + azione });
            JObject corpo;
            try { corpo = JObject.Parse(Encoding.UTF8.GetString(r.Corpo)); }
            catch (JsonException) { return Json(new JObject { ["esito"] = "Dati inviati non validi" }); }
            var ids = (corpo["ids"] as JArray ?? new JArray()).Select(x => (string)x).ToList();
            var archivio = Leggi(cartella, "ricevuti.json", "dati");
            var dati = (JArray)archivio["dati"];
            int n = 0;
            foreach (JObject d in dati.Where(d => ids.Contains((string)d["id"]) && (string)d["stato"] == "da_approvare").ToList())
            {
                n++;
                if (azione == "approva") d["stato"] = "approvati";
                else d.Remove();
            }
            Scrivi(cartella, "ricevuti.json", archivio);
            return Json(new JObject { ["esito"] = "ok", ["numero"] = n });
        }

        static JObject TrovaUtente(string cartella, string utente, string password)
        {
            if (utente == "") return null;
            var condomini = (JArray)Leggi(cartella, "condomini.json", "condomini")["condomini"];
            return condomini.SelectMany(c => (c["anagrafiche"] as JArray ?? new JArray()).Cast<JObject>())
                .FirstOrDefault(a => (string)a["utente_online"] == utente && (string)a["password_online"] == password);
        }

        /// <summary>The owner's page: his data as published, and a form to send a change.</summary>
        static Risposta Pagina(Richiesta r, string cartella)
        {
            var a = TrovaUtente(cartella, r.P("username"), r.P("password"));
            var html = new StringBuilder("<html><head><meta charset=\"utf-8\"><title>Sito condominiale</title></head><body>");
            if (a == null) html.Append("<h1>Accesso negato</h1><p>Utente o password errati.</p>");
            else
            {
                string E(string s) => WebUtility.HtmlEncode(s ?? "");
                html.Append("<h1>" + E((string)a["ragione_sociale"]) + "</h1><p>Codice fiscale: " + E((string)a["codice_fiscale"]) +
                            "<br>Email: " + E((string)a["email"]) + "</p>");
                html.Append("<form method=\"post\" action=\"modifica.php?cod_cliente=" + E(r.P("cod")) + "&username=" + E(r.P("username")) +
                            "&password=" + E(r.P("password")) + "\">Indirizzo postale: <input name=\"Indirizzo_Postale\"><br>Note: <input name=\"Note\">" +
                            "<br><input type=\"submit\" value=\"Invia all'amministratore\"></form>");
            }
            html.Append("</body></html>");
            return new Risposta { Corpo = Encoding.UTF8.GetBytes(html.ToString()), TipoContenuto = "text/html; charset=utf-8", Descrizione = a == null ? "accesso negato" : "pagina" };
        }

        /// <summary>A change sent by a logged owner (form fields or JSON): a "Modifica" of his Anagrafica, to approve.</summary>
        static Risposta Modifica(Richiesta r, string cartella)
        {
            var a = TrovaUtente(cartella, r.P("username"), r.P("password"));
            if (a == null) return Json(new JObject { ["esito"] = "Utente o password errati" });
            string testo = Encoding.UTF8.GetString(r.Corpo);
            var valori = new JObject();
            if (testo.TrimStart().StartsWith("{")) valori = JObject.Parse(testo);
            else
            {
                var campi = new Richiesta();
                campi.LeggiQuery(testo);
                foreach (var kv in campi.Parametri.Where(kv => kv.Value != "")) valori[kv.Key] = kv.Value;
            }
            if (!valori.HasValues) return Json(new JObject { ["esito"] = "Nessun dato modificato" });
            var archivio = Leggi(cartella, "ricevuti.json", "dati");
            var dati = (JArray)archivio["dati"];
            int id = dati.Select(d => (int?)d["id"] ?? 0).DefaultIfEmpty(0).Max() + 1;
            dati.Add(new JObject
            {
                ["id"] = id.ToString(), ["stato"] = "da_approvare", ["tipo"] = "Anagrafica", ["operazione"] = "Modifica",
                ["id_oggetto"] = a["id"], ["tipo_padre"] = "NonDefinito", ["id_padre"] = 0,
                ["descrizione"] = "Modifica dati di " + (string)a["ragione_sociale"],
                ["data"] = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"), ["dati"] = valori
            });
            Scrivi(cartella, "ricevuti.json", archivio);
            return Json(new JObject { ["esito"] = "ok", ["id"] = id.ToString() });
        }
    }
}
