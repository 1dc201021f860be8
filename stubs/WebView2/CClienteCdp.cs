// Part of the stand-in for Microsoft.Web.WebView2 (WebView2 runtime is Windows-only): a small client of
// chromium's DevTools protocol over one WebSocket. Commands get an id and their answer; events go to
// Evento, raised in arrival order on the receiving thread (handlers must not wait on commands there).
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.Web.WebView2.Core
{
    internal class CClienteCdp
    {
        private readonly ClientWebSocket _socket = new ClientWebSocket();
        private readonly SemaphoreSlim _bloccoInvio = new SemaphoreSlim(1, 1);
        private readonly ConcurrentDictionary<int, TaskCompletionSource<JObject>> _attese = new ConcurrentDictionary<int, TaskCompletionSource<JObject>>();
        private int _ultimoId;

        public event Action<string, JObject> Evento;

        public static async Task<CClienteCdp> ConnettiAsync(string pIndirizzo)
        {
            var cliente = new CClienteCdp();
            await cliente._socket.ConnectAsync(new Uri(pIndirizzo), CancellationToken.None).ConfigureAwait(false);
            new Thread(cliente.Ricevi) { IsBackground = true, Name = "CDP " + pIndirizzo }.Start();
            return cliente;
        }

        /// <summary>Sends a command and returns its result; an error of the protocol is thrown as CEccezioneCdp.</summary>
        public async Task<JObject> InviaAsync(string pMetodo, object pParametri = null)
        {
            int id = Interlocked.Increment(ref _ultimoId);
            var attesa = new TaskCompletionSource<JObject>(TaskCreationOptions.RunContinuationsAsynchronously);
            _attese[id] = attesa;
            var messaggio = new JObject { ["id"] = id, ["method"] = pMetodo };
            if (pParametri != null) messaggio["params"] = JObject.FromObject(pParametri);
            byte[] dati = Encoding.UTF8.GetBytes(messaggio.ToString(Formatting.None));
            await _bloccoInvio.WaitAsync().ConfigureAwait(false);
            try
            {
                await _socket.SendAsync(new ArraySegment<byte>(dati), WebSocketMessageType.Text, true, CancellationToken.None).ConfigureAwait(false);
            }
            catch (Exception)
            {
                _attese.TryRemove(id, out _);
                throw;
            }
            finally
            {
                _bloccoInvio.Release();
            }
            JObject risposta = await attesa.Task.ConfigureAwait(false);
            if (risposta["error"] != null)
                throw new CEccezioneCdp(pMetodo + ": " + (string)risposta["error"]["message"]);
            return (JObject)risposta["result"] ?? new JObject();
        }

        private void Ricevi()
        {
            var buffer = new byte[64 * 1024];
            try
            {
                while (_socket.State == WebSocketState.Open)
                {
                    using (var messaggio = new MemoryStream())
                    {
                        WebSocketReceiveResult parte;
                        do
                        {
                            parte = _socket.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None).GetAwaiter().GetResult();
                            if (parte.MessageType == WebSocketMessageType.Close) return;
                            messaggio.Write(buffer, 0, parte.Count);
                        } while (!parte.EndOfMessage);
                        Gestisci(JObject.Parse(Encoding.UTF8.GetString(messaggio.ToArray())));
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                foreach (var attesa in _attese.Values)
                    attesa.TrySetException(new CEccezioneCdp("connessione con chromium chiusa"));
            }
        }

        private void Gestisci(JObject pMessaggio)
        {
            JToken id = pMessaggio["id"];
            if (id != null)
            {
                if (_attese.TryRemove((int)id, out var attesa)) attesa.TrySetResult(pMessaggio);
                return;
            }
            try
            {
                Evento?.Invoke((string)pMessaggio["method"], (JObject)pMessaggio["params"] ?? new JObject());
            }
            catch (Exception)
            {
            }
        }
    }
}
