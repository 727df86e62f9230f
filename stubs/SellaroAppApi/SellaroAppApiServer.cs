// STAND-IN, not the product: the Sellaro web server's App API (V2) can't be had here. This small
// HTTP server on 127.0.0.1 keeps a queue of SellaroToAppMessages per app and answers each poll as
// AppV2ApiMessageReader expects: 204 when the app's queue is empty, one message as
// application/json, several as multipart/mixed with one application/json part each. Messages are
// written with SellaroJsonFormatter under the wire names of TypeMetadataMappings.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using BelvoTia.Common;
using BelvoTia.Common.Messages;
using Sellaro.BelvoTia.ClientLibrary.Data.TypeMapping;
using Sellaro.Serialization;

namespace SellaroAppApi
{
    public sealed class SellaroAppApiServer : IDisposable
    {
        private readonly Dictionary<int, Queue<SellaroToAppMessage>> _queues = new Dictionary<int, Queue<SellaroToAppMessage>>();
        private readonly HttpListener _listener = new HttpListener();
        private readonly JsonFormatterSettings _settings = new JsonFormatterSettings();
        private Thread _thread;

        /// <param name="port">0 takes a free port.</param>
        public SellaroAppApiServer(int port = 0)
        {
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            Url = new Uri("http://127.0.0.1:" + port + "/appapi/");
            _listener.Prefixes.Add(Url.ToString());
            foreach (var mapping in new TypesWithModifiedAssemblyNameService().GetTypeMetadataMappings())
            {
                _settings.AddTypeMapping(mapping.Key, mapping.Value);
            }
        }

        public Uri Url { get; private set; }

        /// <summary>
        /// Queues a message for the app that polls with this X-BelvoTia-Id.
        /// </summary>
        public void Queue(int appBlobId, SellaroToAppMessage message)
        {
            lock (_queues)
            {
                if (!_queues.ContainsKey(appBlobId))
                {
                    _queues.Add(appBlobId, new Queue<SellaroToAppMessage>());
                }
                _queues[appBlobId].Enqueue(message);
            }
        }

        public void Start()
        {
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "SellaroAppApiServer" };
            _thread.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                using (var response = context.Response)
                {
                    Answer(context.Request, response);
                }
            }
        }

        private void Answer(HttpListenerRequest request, HttpListenerResponse response)
        {
            int appBlobId;
            int.TryParse(request.Headers[AppV2ApiHeader.AppBlobId], out appBlobId);
            List<SellaroToAppMessage> messages;
            lock (_queues)
            {
                Queue<SellaroToAppMessage> queue;
                messages = _queues.TryGetValue(appBlobId, out queue) ? queue.ToList() : new List<SellaroToAppMessage>();
                _queues.Remove(appBlobId);
            }
            response.Headers[AppV2ApiHeader.AppBlobId] = appBlobId.ToString();

            if (messages.Count == 0)
            {
                response.StatusCode = (int)HttpStatusCode.NoContent;
                return;
            }

            byte[] body;
            if (messages.Count == 1)
            {
                response.ContentType = "application/json; charset=utf-8";
                body = Encoding.UTF8.GetBytes(messages[0].SerializeToJson(_settings));
            }
            else
            {
                var boundary = Guid.NewGuid().ToString("N");
                response.ContentType = "multipart/mixed; boundary=" + boundary;
                var text = new StringBuilder();
                foreach (var message in messages)
                {
                    text.Append("--" + boundary + "\r\nContent-Type: application/json; charset=utf-8\r\n\r\n");
                    text.Append(message.SerializeToJson(_settings) + "\r\n");
                }
                text.Append("--" + boundary + "--\r\n");
                body = Encoding.UTF8.GetBytes(text.ToString());
            }
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
        }
    }
}
