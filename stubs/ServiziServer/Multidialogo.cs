// Stand-in for the postal dispatch service's REST API (the postal licence's Host_API, e.g. http://127.0.0.1:18080/md),
// which can't be had. Login (POST /users/login, /users/refresh-token) gives a token to any user with a password; with
// it, POST /users/{account}/queues and /sms-queues accept a dispatch (letters/e-mails/SMS: each recipient needs an
// address, e-mail or phone by channel, and each document it names must be among the documents sent), keep it under
// <dati>/md/<account>/<uuid>.json and answer its uuid; GET /users/{account}/queues/{uuid} reports its state and each
// recipient's (accepted, then delivered at the next request after the delivery time). Errors as {status, errors}.
// The report/credit API (Host_API + /api/index.php, /api/index_pref.php; form field _args = JSON with action, auth
// {username, password}) answers from the same kept dispatches: "credit" the credit left (CREDITO_INIZIALE less what
// the account's dispatches cost), "report_list" the account's dispatches in report_options' from_date..to_date (of
// the action's channel), "report" one of them (report_options.sendcode) with its recipients; {status: "ok"|"error"}.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServiziServer
{
    public static class Multidialogo
    {
        /// <summary>
        /// Access and refresh tokens (the latter stored under an "r:" prefix) are kept only in
        /// memory. They are lost when the process stops and otherwise never expire. A refresh token
        /// also stays valid after it has been exchanged. The real service's access tokens expire,
        /// which is why it offers the refresh-token call.
        /// </summary>
        static readonly ConcurrentDictionary<string, string> Token = new ConcurrentDictionary<string, string>();
        static readonly object Blocco = new object();

        static Risposta Json(int stato, JObject o) =>
            new Risposta { Stato = stato, Corpo = new UTF8Encoding(false).GetBytes(o.ToString(Formatting.None)), TipoContenuto = "application/json; charset=utf-8", Descrizione = "md " + stato };

        static Risposta Errore(int stato, string testo) =>
            Json(stato, new JObject { ["status"] = stato.ToString(), ["errors"] = new JArray(new JObject { ["title"] = testo, ["detail"] = testo }) });

        public static Risposta Gestisci(Richiesta r, string percorso)
        {
            var parti = percorso.Substring("/md/".Length).Trim('/').Split('/');
            if (parti.Length == 2 && parti[0] == "api" && (parti[1] == "index.php" || parti[1] == "index_pref.php"))
                lock (Blocco) return Api(Encoding.UTF8.GetString(r.Corpo));
            JObject corpo = null;
            if (r.Corpo.Length > 0)
            {
                try { corpo = JObject.Parse(Encoding.UTF8.GetString(r.Corpo)); }
                catch (JsonException) { return Errore(400, "JSON non valido"); }
            }
            if (parti.Length == 2 && parti[0] == "users" && (parti[1] == "login" || parti[1] == "refresh-token"))
            {
                string utente;
                if (parti[1] == "login")
                {
                    utente = (string)corpo?["username"] ?? "";
                    if (utente == "" || string.IsNullOrEmpty((string)corpo?["password"])) return Errore(401, "Credenziali non valide");
                }
                else if (!Token.TryGetValue("r:" + ((string)corpo?["refreshToken"] ?? ""), out utente)) return Errore(401, "Refresh token non valido");
                string token = Guid.NewGuid().ToString("N"), refresh = Guid.NewGuid().ToString("N");
                Token[token] = utente;
                Token["r:" + refresh] = utente;
                return Json(200, new JObject { ["status"] = "OK", ["data"] = new JObject { ["token"] = token, ["refreshToken"] = refresh } });
            }
            if (parti.Length < 3 || parti[0] != "users") return Errore(404, "Risorsa sconosciuta");
            string auth = r.Intestazione("Authorization");
            if (!auth.StartsWith("Bearer ") || !Token.TryGetValue(auth.Substring(7), out var proprietario) || proprietario != Uri.UnescapeDataString(parti[1]))
                return Errore(401, "Token non valido");
            string cartella = Path.Combine(Program.CartellaDati, "md", Servizi.NomeSicuro(proprietario));
            Directory.CreateDirectory(cartella);
            lock (Blocco)
            {
                if (r.Metodo == "POST" && parti.Length == 3 && (parti[2] == "queues" || parti[2] == "sms-queues"))
                    return NuovaCoda(cartella, corpo, parti[2] == "sms-queues");
                if (r.Metodo == "GET" && parti.Length == 4 && parti[2] == "queues")
                    return Stato(cartella, parti[3]);
            }
            return Errore(404, "Risorsa sconosciuta");
        }

        static Risposta NuovaCoda(string cartella, JObject corpo, bool sms)
        {
            var attributi = corpo?["data"]?["attributes"] as JObject;
            var destinatari = attributi?["recipients"] as JArray;
            if (destinatari == null || destinatari.Count == 0) return Errore(422, "Nessun destinatario");
            string canale = sms ? "sms" : (string)attributi["channel"] ?? "";
            var documenti = (attributi["documents"] as JArray ?? new JArray()).Select(d => (string)d["fileName"]).ToList();
            if (!sms && canale == "letter" && documenti.Count == 0) return Errore(422, "Nessun documento da stampare");
            for (int i = 0; i < destinatari.Count; i++)
            {
                var d = (JObject)destinatari[i];
                string manca = canale == "letter" ? (string.IsNullOrEmpty((string)d["address"]) || string.IsNullOrEmpty((string)d["zip"]) || string.IsNullOrEmpty((string)d["city"]) ? "indirizzo" : null)
                             : canale == "email" ? (string.IsNullOrEmpty((string)d["email"]) ? "email" : null)
                             : (string.IsNullOrEmpty((string)d["phone"]) ? "telefono" : null);
                if (manca != null) return Errore(422, "Destinatario " + (i + 1) + " (" + (string)d["label"] + "): " + manca + " mancante");
                foreach (var nome in (d["documents"] as JArray ?? new JArray()).Select(x => (string)x))
                    if (!documenti.Contains(nome)) return Errore(422, "Destinatario " + (i + 1) + ": documento " + nome + " non inviato");
            }
            string uuid = Guid.NewGuid().ToString();
            var coda = new JObject
            {
                ["uuid"] = uuid, ["channel"] = canale, ["status"] = "accepted", ["created"] = DateTime.Now.ToString("s"),
                ["memo"] = attributi["memo"], ["attributes"] = attributi
            };
            File.WriteAllText(Path.Combine(cartella, uuid + ".json"), coda.ToString());
            return Json(201, new JObject { ["status"] = "CREATED", ["data"] = new JObject { ["uuid"] = uuid, ["id"] = uuid } });
        }

        static Risposta Stato(string cartella, string uuid)
        {
            string file = Path.Combine(cartella, Servizi.NomeSicuro(uuid) + ".json");
            if (!File.Exists(file)) return Errore(404, "Invio sconosciuto");
            var coda = JObject.Parse(File.ReadAllText(file));
            // The first request after acceptance finds it processed: letters delivered to the post, e-mails/SMS sent.
            if ((string)coda["status"] == "accepted") { coda["status"] = "delivered"; File.WriteAllText(file, coda.ToString()); }
            var destinatari = new JArray(((JArray)coda["attributes"]["recipients"]).Select(d => new JObject { ["label"] = d["label"], ["status"] = coda["status"] }));
            return Json(200, new JObject { ["status"] = "OK", ["data"] = new JObject { ["uuid"] = uuid, ["channel"] = coda["channel"], ["status"] = coda["status"], ["memo"] = coda["memo"], ["recipients"] = destinatari } });
        }
    
        const decimal CREDITO_INIZIALE = 100m;

        static decimal Prezzo(string canale) => canale == "letter" ? 1.50m : canale == "sms" ? 0.10m : 0m;

        static Risposta ApiJson(JObject o) =>
            new Risposta { Corpo = new UTF8Encoding(false).GetBytes(o.ToString(Formatting.None)), TipoContenuto = "application/json; charset=utf-8", Descrizione = "md api " + (string)o["status"] };

        static Risposta ApiErrore(string codice, string testo, string dettaglio) =>
            ApiJson(new JObject { ["status"] = "error", ["errors"] = new JArray(new JObject { ["code"] = codice, ["msg"] = testo, ["details"] = dettaglio }) });

        /// <summary>The date of a report option (yyyy-MM-dd, yyyyMMdd or dd/MM/yyyy).</summary>
        static DateTime Data(string testo, DateTime predefinita)
        {
            string cifre = new string((testo ?? "").Where(char.IsDigit).ToArray());
            if (cifre.Length != 8) return predefinita;
            bool annoPrima = (testo ?? "").Length > 4 && char.IsDigit(testo[2]) && char.IsDigit(testo[3]);
            string iso = annoPrima ? cifre : cifre.Substring(4) + cifre.Substring(2, 2) + cifre.Substring(0, 2);
            return DateTime.TryParseExact(iso, "yyyyMMdd", null, System.Globalization.DateTimeStyles.None, out var d) ? d : predefinita;
        }

        /// <summary>A kept dispatch as the report API gives it; a dispatch still accepted is processed (delivered) by this request.</summary>
        static JObject Report(string file, bool conDestinatari)
        {
            var coda = JObject.Parse(File.ReadAllText(file));
            if ((string)coda["status"] == "accepted") { coda["status"] = "delivered"; coda["delivered"] = DateTime.Now.ToString("s"); File.WriteAllText(file, coda.ToString()); }
            string canale = (string)coda["channel"];
            var destinatari = (JArray)coda["attributes"]["recipients"];
            string stato = (string)coda["status"] == "delivered" ? "completed" : "waiting";
            var report = new JObject
            {
                ["sendcode"] = coda["uuid"], ["memo"] = coda["memo"], ["creation"] = coda["created"], ["delivery"] = coda["delivered"] ?? "",
                ["queue_type"] = new JObject { ["code"] = canale == "letter" ? "P" : canale == "email" ? "M" : "S", ["description"] = canale },
                ["status"] = stato, ["errors"] = 0, ["is_price_confirmed"] = 1, ["indirect_payment"] = 0,
                ["invoice_number"] = "", ["invoice_data"] = "", ["invoice_link"] = "", ["total_price"] = Prezzo(canale) * destinatari.Count
            };
            if (conDestinatari && canale == "letter")
                report["dest"] = new JArray(destinatari.Select(d => new JObject
                {
                    ["label"] = d["label"], ["name"] = d["label"], ["address"] = d["address"], ["zip"] = d["zip"], ["city"] = d["city"],
                    ["province"] = d["province"], ["country"] = d["country"], ["status"] = stato, ["tracking_code"] = "", ["price"] = Prezzo(canale)
                }));
            return report;
        }

        static Risposta Api(string corpo)
        {
            string args = corpo.StartsWith("_args=") ? corpo.Substring("_args=".Length) : corpo;
            JObject richiesta;
            try { richiesta = JObject.Parse(args); }
            catch (JsonException)
            {
                try { richiesta = JObject.Parse(Uri.UnescapeDataString(args.Replace('+', ' '))); }
                catch (JsonException) { return ApiErrore("400", "Richiesta non valida", "JSON non valido"); }
            }
            string utente = (string)richiesta["auth"]?["username"] ?? "";
            // Only the presence of a username and a password is checked, so any pair is accepted.
            // The username alone picks, and creates, the account's folder of kept dispatches. The
            // real report and credit API answers only to valid credentials.
            if (utente == "" || string.IsNullOrEmpty((string)richiesta["auth"]?["password"])) return ApiErrore("401", "Credenziali non valide", "utente o password mancanti");
            string cartella = Path.Combine(Program.CartellaDati, "md", Servizi.NomeSicuro(utente));
            Directory.CreateDirectory(cartella);
            var file = Directory.GetFiles(cartella, "*.json").OrderBy(f => File.GetCreationTimeUtc(f)).ToList();
            var opzioni = richiesta["report_options"] as JObject ?? new JObject();
            switch ((string)richiesta["action"])
            {
                case "credit":
                    decimal speso = file.Select(f => JObject.Parse(File.ReadAllText(f))).Sum(c => Prezzo((string)c["channel"]) * ((JArray)c["attributes"]["recipients"]).Count);
                    decimal credito = CREDITO_INIZIALE - speso;
                    return ApiJson(new JObject { ["status"] = "ok", ["dest"] = new JArray(new JObject { ["credit"] = credito, ["credit_noiva"] = Math.Round(credito / 1.22m, 2) }) });
                case "report":
                    string codice = (string)opzioni["sendcode"] ?? (string)opzioni["multisendcode"] ?? "";
                    string trovato = file.FirstOrDefault(f => Path.GetFileNameWithoutExtension(f) == codice);
                    if (trovato == null) return ApiErrore("404", "Invio sconosciuto", "report non presente o non disponibile! [report]");
                    return ApiJson(new JObject { ["status"] = "ok", ["report"] = Report(trovato, true) });
                case "report_list":
                    DateTime dal = Data((string)opzioni["from_date"], DateTime.MinValue), al = Data((string)opzioni["to_date"], DateTime.MaxValue);
                    string azione = (string)opzioni["action"] ?? "*";
                    string canaleChiesto = azione == "sendposta" ? "letter" : azione == "sendemail" ? "email" : azione == "sendsms" ? "sms" : null;
                    var elenco = new JArray();
                    foreach (var f in file)
                    {
                        var report = Report(f, false);
                        DateTime creato = report["creation"].Type == JTokenType.Date ? (DateTime)report["creation"] : DateTime.Parse((string)report["creation"], System.Globalization.CultureInfo.InvariantCulture);
                        if (creato < dal || creato >= al) continue;
                        if (canaleChiesto != null && (string)report["queue_type"]["description"] != canaleChiesto) continue;
                        elenco.Add(report);
                    }
                    if (elenco.Count == 0) return ApiErrore("404", "Nessun invio", "report non presente o non disponibile! [report]");
                    return ApiJson(new JObject { ["status"] = "ok", ["report"] = elenco });
            }
            return ApiErrore("400", "Azione sconosciuta", (string)richiesta["action"] ?? "");
        }
    }
}
