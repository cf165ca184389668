using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Zenvitor.Tests.Detect
{
    /// <summary>
    /// Pages on 127.0.0.1, by path; and requests sent through a proxy with curl.
    /// </summary>
    public sealed class PageServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly Dictionary<string, KeyValuePair<string, byte[]>> pages = new Dictionary<string, KeyValuePair<string, byte[]>>();

        public PageServer()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            listener.Prefixes.Add("http://127.0.0.1:" + Port + "/");
            listener.Start();
            listener.BeginGetContext(Serve, null);
        }

        public int Port { get; private set; }

        public string Add(string path, string type, string body)
        {
            lock (pages) pages[path] = new KeyValuePair<string, byte[]>(type, Encoding.UTF8.GetBytes(body));
            return "http://127.0.0.1:" + Port + path;
        }

        private void Serve(IAsyncResult ar)
        {
            HttpListenerContext context;
            try
            {
                context = listener.EndGetContext(ar);
                listener.BeginGetContext(Serve, null);
            }
            catch (Exception)
            {
                return;
            }
            KeyValuePair<string, byte[]> page;
            bool found;
            lock (pages) found = pages.TryGetValue(context.Request.Url.AbsolutePath, out page);
            context.Response.StatusCode = found ? 200 : 404;
            context.Response.ContentType = found ? page.Key : "text/plain";
            var body = found ? page.Value : new byte[0];
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        /// <summary>curl through the proxy; returns the HTTP status (000 when nothing answered).</summary>
        public static string Curl(int proxyPort, string url)
        {
            var psi = new ProcessStartInfo("curl", "-s -o /dev/null -w %{http_code} --max-time 20 -x http://127.0.0.1:" + proxyPort + " \"" + url + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            using (var p = Process.Start(psi))
            {
                var code = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return code;
            }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
