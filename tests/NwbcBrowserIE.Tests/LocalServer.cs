/*
 * Runs a loopback HTTP server that answers every request with the same HTML and records the method
 * and body of the latest request. A background task serves one request at a time until Dispose
 * closes the listener.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace NwbcBrowserIE.Tests
{
    /// <summary>Serves one html page on 127.0.0.1 and keeps the method and body of the last request.</summary>
    internal sealed class LocalServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();

        public LocalServer(string html)
        {
            // Binding port 0 lets the system pick a free port. The probe is then stopped so
            // HttpListener can take that port, which stays free only if nothing else claims it in
            // between.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            _listener.Prefixes.Add(Url);
            _listener.Start();
            Task.Run(() =>
            {
                // Once Dispose closes the listener, GetContext throws and the catch ends the task.
                while (_listener.IsListening)
                {
                    try
                    {
                        var context = _listener.GetContext();
                        LastMethod = context.Request.HttpMethod;
                        // The body is read before the response is written, so it is recorded by
                        // the time the client gets its answer.
                        LastBody = new StreamReader(context.Request.InputStream).ReadToEnd();
                        var content = Encoding.UTF8.GetBytes(html);
                        context.Response.OutputStream.Write(content, 0, content.Length);
                        context.Response.Close();
                    }
                    catch (Exception)
                    {
                        return;
                    }
                }
            });
        }

        public string Url { get; }
        public string LastMethod { get; private set; }
        public string LastBody { get; private set; }

        public void Dispose() => _listener.Close();
    }
}
