using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Melroro.Tests
{
    /// <summary>
    /// HttpListener on a free loopback port; handle answers each request in turn. It waits with
    /// BeginGetContext, not on a thread of its own, so no thread is left blocked when the test
    /// domain unloads (Mono aborts on that).
    /// </summary>
    sealed class LocalServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        readonly Action<HttpListenerContext> _handle;
        public readonly string Url;

        public LocalServer(Action<HttpListenerContext> handle)
        {
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            Url = $"http://127.0.0.1:{((IPEndPoint)tcp.LocalEndpoint).Port}/";
            tcp.Stop();
            _handle = handle;
            _listener.Prefixes.Add(Url);
            _listener.Start();
            _listener.BeginGetContext(Serve, null);
        }

        void Serve(IAsyncResult ar)
        {
            try
            {
                var c = _listener.EndGetContext(ar);
                try { _handle(c); } catch (Exception) { }
                c.Response.Close();
                _listener.BeginGetContext(Serve, null);
            }
            catch (Exception) { }
        }

        public static string Body(HttpListenerContext c) => new StreamReader(c.Request.InputStream).ReadToEnd();

        public static void Reply(HttpListenerContext c, int status, string body) => Reply(c, status, Encoding.UTF8.GetBytes(body));

        public static void Reply(HttpListenerContext c, int status, byte[] body)
        {
            c.Response.StatusCode = status;
            c.Response.OutputStream.Write(body, 0, body.Length);
        }

        public void Dispose() => _listener.Close();
    }
}
