/*
 * Serves in-memory pages by path, over HttpListener on a free loopback port and, after StartTls,
 * over a TcpListener wrapped in an SslStream with a self-signed certificate made by openssl. Both
 * listeners read one lock-guarded dictionary, so a page added once is served by both, and an
 * unknown path gets 404 with an empty body. StartTls also replaces the process-wide
 * ServicePointManager validation callback so that this certificate is accepted, and Dispose clears
 * it again. The static Curl and Get helpers send requests through a proxy and return only the
 * status.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace Zenvitor.Tests.Detect
{
    /// <summary>
    /// Pages on 127.0.0.1, by path, over HTTP and (after StartTls) over TLS with a certificate made
    /// at start that this process trusts; and requests sent through a proxy.
    /// </summary>
    public sealed class PageServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly Dictionary<string, KeyValuePair<string, byte[]>> pages = new Dictionary<string, KeyValuePair<string, byte[]>>();
        private readonly string dir = Path.Combine(Path.GetTempPath(), "vdc-pages-" + Guid.NewGuid().ToString("N"));
        private TcpListener tls;

        public PageServer()
        {
            // A listener on port 0 gets a free port from the system; it is stopped so that
            // HttpListener can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            listener.Prefixes.Add("http://127.0.0.1:" + Port + "/");
            listener.Start();
            // One pending accept at a time; Serve starts the next one.
            listener.BeginGetContext(Serve, null);
        }

        public int Port { get; private set; }
        public int TlsPort { get { return ((IPEndPoint)tls.LocalEndpoint).Port; } }

        public string Add(string path, string type, string body)
        {
            return Add(path, type, Encoding.UTF8.GetBytes(body));
        }

        public string Add(string path, string type, byte[] body)
        {
            // A later Add for the same path replaces the page. The returned address is always
            // plain HTTP, so TLS addresses are built from TlsPort.
            lock (pages) pages[path] = new KeyValuePair<string, byte[]>(type, body);
            return "http://127.0.0.1:" + Port + path;
        }

        private KeyValuePair<string, byte[]> Find(string path)
        {
            KeyValuePair<string, byte[]> page;
            // A missing path gives a null type and an empty body, which both servers turn into
            // 404.
            lock (pages) return pages.TryGetValue(path, out page) ? page : new KeyValuePair<string, byte[]>(null, new byte[0]);
        }

        private void Serve(IAsyncResult ar)
        {
            HttpListenerContext context;
            try
            {
                context = listener.EndGetContext(ar);
                // The next accept is started before answering, so requests are not held up;
                // EndGetContext throws once the listener is closed, which ends the loop.
                listener.BeginGetContext(Serve, null);
            }
            catch (Exception)
            {
                return;
            }
            // Only the path is matched; the query string is ignored.
            var page = Find(context.Request.Url.AbsolutePath);
            context.Response.StatusCode = page.Key != null ? 200 : 404;
            context.Response.ContentType = page.Key ?? "text/plain";
            context.Response.ContentLength64 = page.Value.Length;
            context.Response.OutputStream.Write(page.Value, 0, page.Value.Length);
            context.Response.Close();
        }

        public void StartTls()
        {
            Directory.CreateDirectory(dir);
            Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 1 -subj /CN=127.0.0.1");
            Run("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out cert.pfx -inkey key.pem -in cert.pem -passout pass:x");
            var cert = new X509Certificate2(Path.Combine(dir, "cert.pfx"), "x");
            var hash = cert.GetCertHashString();
            // Accepts a certificate that validates normally, or this exact certificate by its
            // hash; the callback applies to the whole process.
            ServicePointManager.ServerCertificateValidationCallback = (s, c, ch, errors) => errors == SslPolicyErrors.None || (c != null && c.GetCertHashString() == hash);
            tls = new TcpListener(IPAddress.Loopback, 0);
            tls.Start();
            // A background thread, so it does not keep the process alive; AcceptTcpClient throws
            // after Stop, which ends the loop.
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = tls.AcceptTcpClient(); }
                    catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ => ServeTls(client, cert));
                }
            }) { IsBackground = true }.Start();
        }

        private void ServeTls(TcpClient client, X509Certificate2 cert)
        {
            using (client)
            {
                try
                {
                    var ssl = new SslStream(client.GetStream());
                    // TLS 1.2 only, with no client certificate and no revocation check.
                    ssl.AuthenticateAsServer(cert, false, System.Security.Authentication.SslProtocols.Tls12, false);
                    var reader = new StreamReader(ssl, Encoding.ASCII);
                    // The path is the second word of the request line, with the query dropped; a
                    // closed connection makes ReadLine return null and throw, which the catch
                    // absorbs.
                    var path = reader.ReadLine().Split(' ')[1].Split('?')[0];
                    // Skips the headers up to the blank line.
                    while (!string.IsNullOrEmpty(reader.ReadLine())) { }
                    var page = Find(path);
                    // Content-Length and Connection: close let the client read the body to its end
                    // before the using block closes the socket.
                    var head = Encoding.ASCII.GetBytes((page.Key != null ? "HTTP/1.1 200 OK\r\nContent-Type: " + page.Key : "HTTP/1.1 404 Not Found")
                        + "\r\nContent-Length: " + page.Value.Length + "\r\nConnection: close\r\n\r\n");
                    ssl.Write(head, 0, head.Length);
                    ssl.Write(page.Value, 0, page.Value.Length);
                    ssl.Flush();
                }
                catch (Exception)
                {
                    // the client went away
                }
            }
        }

        private void Run(string file, string args)
        {
            using (var p = Process.Start(new ProcessStartInfo(file, args) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardError = true }))
            {
                // stderr is read before waiting so that openssl cannot stall on a full pipe; its
                // text is ignored, and a failure shows up later when cert.pfx cannot be loaded.
                p.StandardError.ReadToEnd();
                p.WaitForExit();
            }
        }

        /// <summary>curl through the proxy; returns the HTTP status (000 when nothing answered).</summary>
        public static string Curl(int proxyPort, string url)
        {
            // -w %{http_code} prints only the status code, and a request that gets no answer
            // within 20 s gives "000".
            var psi = new ProcessStartInfo("curl", "-s -o /dev/null -w %{http_code} --max-time 20 -x http://127.0.0.1:" + proxyPort + " \"" + url + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            using (var p = Process.Start(psi))
            {
                var code = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return code;
            }
        }

        /// <summary>A GET sent to the proxy with the whole address (https too) in its request line; returns the status line.</summary>
        public static string Get(int proxyPort, string url)
        {
            using (var client = new TcpClient("127.0.0.1", proxyPort))
            {
                var stream = client.GetStream();
                // The whole address goes in the request line, with its authority as Host; only the
                // first response line is read and returned.
                var request = Encoding.ASCII.GetBytes("GET " + url + " HTTP/1.1\r\nHost: " + new Uri(url).Authority + "\r\nUser-Agent: test\r\n\r\n");
                stream.Write(request, 0, request.Length);
                return new StreamReader(stream, Encoding.ASCII).ReadLine();
            }
        }

        public void Dispose()
        {
            listener.Close();
            tls?.Stop();
            // The callback is cleared only when StartTls set it.
            if (tls != null)
                ServicePointManager.ServerCertificateValidationCallback = null;
        }
    }
}
