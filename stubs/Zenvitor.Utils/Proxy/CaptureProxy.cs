// Stand-in for the maker's interception proxy (the certificate-installing capture proxy behind
// DownloadDetecter). A small working HTTP proxy on 127.0.0.1: requests in absolute-URI form
// (http://, and https:// sent that way) are shown to RequestFilter and relayed, dropped, or relayed
// with their response headers shown to ResponseInspected; CONNECT tunnels cannot be read, so they
// are passed on blindly and reported to HttpsTunnelled. One request per client connection.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using log4net;

namespace Zenvitor.Utils.VideoGrabber.Proxy
{
    /// <summary>What the proxy does with a request it has read.</summary>
    public enum ProxyDecision
    {
        /// <summary>Pass it on and relay the answer.</summary>
        Relay,
        /// <summary>Answer 403 and pass nothing on.</summary>
        Drop,
        /// <summary>Relay, and hand the response's status and header lines to ResponseInspected.</summary>
        Inspect
    }

    public sealed class CaptureProxy
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(CaptureProxy));
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        private static readonly string[] HopHeaders = { "connection", "proxy-connection", "proxy-authorization", "keep-alive" };
        private readonly object sync = new object();
        private readonly List<TcpClient> open = new List<TcpClient>();
        private TcpListener listener;

        /// <param name="port">Port on 127.0.0.1; 0 takes a free one (see Port after Start).</param>
        public CaptureProxy(int port)
        {
            Port = port;
        }

        public int Port { get; private set; }

        public bool IsRunning
        {
            get { lock (sync) return listener != null; }
        }

        /// <summary>Gets the request's lines (request line first, then the header lines as sent) and
        /// whether the address is https; answers what to do. Unset means Relay.</summary>
        public Func<string[], bool, ProxyDecision> RequestFilter { get; set; }

        /// <summary>For a request answered Inspect: its lines, then the response's status line and
        /// header lines.</summary>
        public Action<string[], string[]> ResponseInspected { get; set; }

        /// <summary>A CONNECT tunnel was opened to "host:port"; its content stays unread.</summary>
        public Action<string> HttpsTunnelled { get; set; }

        public void Start()
        {
            lock (sync)
            {
                if (listener != null) return;
                var l = new TcpListener(IPAddress.Loopback, Port);
                l.Start();
                Port = ((IPEndPoint)l.LocalEndpoint).Port;
                listener = l;
                new Thread(() => Accept(l)) { IsBackground = true, Name = "CaptureProxy" }.Start();
            }
        }

        /// <summary>Stops listening and closes every open connection.</summary>
        public void Stop()
        {
            TcpClient[] clients;
            lock (sync)
            {
                if (listener == null) return;
                listener.Stop();
                listener = null;
                clients = open.ToArray();
                open.Clear();
            }
            foreach (var c in clients) c.Close();
        }

        private void Accept(TcpListener l)
        {
            while (true)
            {
                TcpClient client;
                try
                {
                    client = l.AcceptTcpClient();
                }
                catch (Exception)
                {
                    return; // stopped
                }
                Track(client);
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Track(TcpClient c)
        {
            lock (sync) open.Add(c);
        }

        private void Close(TcpClient c)
        {
            if (c == null) return;
            lock (sync) open.Remove(c);
            c.Close();
        }

        private void Serve(TcpClient client)
        {
            TcpClient upstream = null;
            try
            {
                var cs = client.GetStream();
                byte[] rest;
                var lines = ReadHead(cs, out rest);
                var parts = lines?[0].Split(' ');
                if (parts == null || parts.Length < 3)
                {
                    if (lines != null) Answer(cs, "400 Bad Request");
                    return;
                }

                if (string.Equals(parts[0], "CONNECT", StringComparison.OrdinalIgnoreCase))
                {
                    int colon = parts[1].LastIndexOf(':');
                    int port;
                    if (colon <= 0 || !int.TryParse(parts[1].Substring(colon + 1), out port)) port = 443;
                    upstream = Connect(colon > 0 ? parts[1].Substring(0, colon) : parts[1], port);
                    if (upstream == null)
                    {
                        Answer(cs, "502 Bad Gateway");
                        return;
                    }
                    Write(cs, "HTTP/1.1 200 Connection Established\r\n\r\n");
                    Notify(() => HttpsTunnelled?.Invoke(parts[1]));
                    var us = upstream.GetStream();
                    us.Write(rest, 0, rest.Length);
                    Pipe(cs, us, upstream);
                    Copy(us, cs);
                    return;
                }

                Uri uri;
                if (!Uri.TryCreate(parts[1], UriKind.Absolute, out uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
                {
                    Answer(cs, "400 Bad Request");
                    return;
                }
                bool https = uri.Scheme == Uri.UriSchemeHttps;
                var decision = ProxyDecision.Relay;
                var filter = RequestFilter;
                if (filter != null)
                {
                    try
                    {
                        decision = filter(lines, https);
                    }
                    catch (Exception ex)
                    {
                        log.Error("Error in proxy request filter: " + ex);
                    }
                }
                if (decision == ProxyDecision.Drop)
                {
                    Answer(cs, "403 Forbidden");
                    return;
                }

                upstream = Connect(uri.Host, uri.Port);
                if (upstream == null)
                {
                    Answer(cs, "502 Bad Gateway");
                    return;
                }
                Stream server = upstream.GetStream();
                if (https)
                {
                    var ssl = new SslStream(server, false, (s, cert, chain, errors) => errors == SslPolicyErrors.None
                        || ServicePointManager.ServerCertificateValidationCallback?.Invoke(s, cert, chain, errors) == true);
                    ssl.AuthenticateAsClient(uri.Host);
                    server = ssl;
                }

                var head = new StringBuilder();
                head.Append(parts[0]).Append(' ').Append(uri.PathAndQuery).Append(' ').Append(parts[2]).Append("\r\n");
                if (!lines.Skip(1).Any(h => HeaderName(h) == "host")) head.Append("Host: ").Append(uri.Authority).Append("\r\n");
                foreach (var h in lines.Skip(1).Where(h => !HopHeaders.Contains(HeaderName(h))))
                    head.Append(h).Append("\r\n");
                head.Append("Connection: close\r\n\r\n");
                Write(server, head.ToString());
                server.Write(rest, 0, rest.Length);
                Pipe(cs, server, null); // request body, if any

                string[] response;
                do
                {
                    response = ReadHead(server, out rest);
                    if (response == null)
                    {
                        Answer(cs, "502 Bad Gateway");
                        return;
                    }
                    if (IsInterim(response[0])) Write(cs, string.Join("\r\n", response) + "\r\n\r\n");
                }
                while (IsInterim(response[0]));

                if (decision == ProxyDecision.Inspect)
                    Notify(() => ResponseInspected?.Invoke(lines, response));
                var answer = new StringBuilder();
                foreach (var h in response.Where(h => !HopHeaders.Contains(HeaderName(h))))
                    answer.Append(h).Append("\r\n");
                answer.Append("Connection: close\r\n\r\n");
                Write(cs, answer.ToString());
                cs.Write(rest, 0, rest.Length);
                Copy(server, cs);
            }
            catch (Exception ex)
            {
                log.Debug("Proxy connection ended: " + ex.Message);
            }
            finally
            {
                Close(upstream);
                Close(client);
            }
        }

        private void Notify(Action callback)
        {
            try
            {
                callback();
            }
            catch (Exception ex)
            {
                log.Error("Error in proxy callback: " + ex);
            }
        }

        private TcpClient Connect(string host, int port)
        {
            try
            {
                var c = new TcpClient();
                c.Connect(host, port);
                Track(c);
                return c;
            }
            catch (Exception ex)
            {
                log.InfoFormat("Proxy cannot reach {0}:{1}: {2}", host, port, ex.Message);
                return null;
            }
        }

        private static bool IsInterim(string statusLine)
        {
            var parts = statusLine.Split(' ');
            return parts.Length > 1 && parts[1].Length == 3 && parts[1][0] == '1' && parts[1] != "101";
        }

        private static string HeaderName(string line)
        {
            int colon = line.IndexOf(':');
            return colon > 0 ? line.Substring(0, colon).Trim().ToLowerInvariant() : string.Empty;
        }

        private static void Answer(Stream s, string status)
        {
            Write(s, "HTTP/1.1 " + status + "\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
        }

        private static void Write(Stream s, string text)
        {
            var bytes = Latin1.GetBytes(text);
            s.Write(bytes, 0, bytes.Length);
        }

        /// <summary>Reads up to the blank line; returns its non-empty lines (null at end of stream)
        /// and the bytes read past it.</summary>
        private static string[] ReadHead(Stream s, out byte[] rest)
        {
            var data = new MemoryStream();
            var buffer = new byte[8192];
            rest = new byte[0];
            while (data.Length < 65536)
            {
                int read = s.Read(buffer, 0, buffer.Length);
                if (read <= 0) return null;
                data.Write(buffer, 0, read);
                var bytes = data.ToArray();
                for (int i = 3; i < bytes.Length; i++)
                {
                    if (bytes[i - 3] == '\r' && bytes[i - 2] == '\n' && bytes[i - 1] == '\r' && bytes[i] == '\n')
                    {
                        rest = bytes.Skip(i + 1).ToArray();
                        return Latin1.GetString(bytes, 0, i - 3).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    }
                }
            }
            return null;
        }

        /// <summary>Copies on another thread; at its end the send side of halfClose is shut.</summary>
        private static void Pipe(Stream from, Stream to, TcpClient halfClose)
        {
            new Thread(() =>
            {
                Copy(from, to);
                try
                {
                    halfClose?.Client.Shutdown(SocketShutdown.Send);
                }
                catch (Exception)
                {
                    // already closed
                }
            }) { IsBackground = true }.Start();
        }

        private static void Copy(Stream from, Stream to)
        {
            var buffer = new byte[65536];
            try
            {
                int read;
                while ((read = from.Read(buffer, 0, buffer.Length)) > 0)
                    to.Write(buffer, 0, read);
            }
            catch (Exception)
            {
                // the other side closed
            }
        }
    }
}
