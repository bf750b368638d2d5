using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace DMF.Tests.WebServicesCore
{
    /// <summary>
    /// A small HTTP server on 127.0.0.1 that answers each request through the given handler; it
    /// stops when disposed, and by itself after 60 seconds.
    /// </summary>
    internal sealed class LoopbackServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Timer _stopTimer;

        public LoopbackServer(Action<HttpListenerContext> handler)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            Url = $"http://127.0.0.1:{port}";
            _listener.Prefixes.Add(Url + "/");
            _listener.Start();
            _stopTimer = new Timer(_ => Dispose(), null, TimeSpan.FromSeconds(60), Timeout.InfiniteTimeSpan);
            new Thread(() =>
            {
                while (_listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = _listener.GetContext(); }
                    catch { return; }
                    try { handler(context); }
                    catch { try { context.Response.StatusCode = 500; } catch { } }
                    try { context.Response.Close(); } catch { }
                }
            }) { IsBackground = true }.Start();
        }

        public string Url { get; }

        public static void Write(HttpListenerResponse response, string contentType, string body)
        {
            byte[] data = Encoding.UTF8.GetBytes(body);
            response.ContentType = contentType;
            response.ContentLength64 = data.Length;
            response.OutputStream.Write(data, 0, data.Length);
        }

        public void Dispose()
        {
            _stopTimer.Dispose();
            if (_listener.IsListening)
            {
                _listener.Close();
            }
        }
    }
}
