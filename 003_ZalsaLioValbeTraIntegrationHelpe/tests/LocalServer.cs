using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace ZalsaLio.ValbeTra.IntegrationHelper.Tests
{
    /// <summary>
    /// HttpListener on a free loopback port; handle answers each request in turn.
    /// </summary>
    sealed class LocalServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        public readonly string Url;

        public LocalServer(Action<HttpListenerContext> handle)
        {
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            Url = $"http://127.0.0.1:{((IPEndPoint)tcp.LocalEndpoint).Port}/";
            tcp.Stop();
            _listener.Prefixes.Add(Url);
            _listener.Start();
            new Thread(() =>
            {
                try { while (true) { var c = _listener.GetContext(); handle(c); c.Response.Close(); } }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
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
