// Stand-in for the postal dispatch service's REST API (the postal licence's Host_API, e.g. http://127.0.0.1:18080/md),
// which can't be had. Login (POST /users/login, /users/refresh-token) gives a token to any user with a password; with
// it, POST /users/{account}/queues and /sms-queues accept a dispatch (letters/e-mails/SMS: each recipient needs an
// address, e-mail or phone by channel, and each document it names must be among the documents sent), keep it under
// <dati>/md/<account>/<uuid>.json and answer its uuid; GET /users/{account}/queues/{uuid} reports its state and each
// recipient's (accepted, then delivered at the next request after the delivery time). Errors as {status, errors}.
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
        static readonly ConcurrentDictionary<string, string> Token = new ConcurrentDictionary<string, string>();
        static readonly object Blocco = new object();

        static Risposta Json(int stato, JObject o) =>
            new Risposta { Stato = stato, Corpo = new UTF8Encoding(false).GetBytes(o.ToString(Formatting.None)), TipoContenuto = "application/json; charset=utf-8", Descrizione = "md " + stato };

        static Risposta Errore(int stato, string testo) =>
            Json(stato, new JObject { ["status"] = stato.ToString(), ["errors"] = new JArray(new JObject { ["title"] = testo, ["detail"] = testo }) });

        public static Risposta Gestisci(Richiesta r, string percorso)
        {
            var parti = percorso.Substring("/md/".Length).Trim('/').Split('/');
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
    }
}
