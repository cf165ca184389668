/*
 * Runs a minimal HTTP/1.1 server on a free loopback port. One background thread accepts
 * connections, and each connection gets its own thread. That thread parses the request line and
 * headers, looks the path up in the routes table and writes a 200, 206, 404 or 416 reply with
 * Connection: close. Routes, the Ranges log and the HoldPath/Held/Released trio are shared between
 * test and serving threads, and this class touches routes and Ranges only under their locks.
 * Dispose stops the listener, which ends the accept loop, then deletes Dir.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// A web site on 127.0.0.1 for the download tests, answering by path whatever the host, so it
    /// also serves as the http_proxy that yt-dlp is pointed at for other host names. Range requests
    /// get 206; a slow route sends its body in small steps, and one path may be held half-way, so a
    /// test can stop it.
    /// </summary>
    public sealed class LocalSite : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system pick a free port; Base reads the chosen one back from
        /// LocalEndpoint.
        /// </summary>
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        /// <summary>
        /// Maps a path to (body, content type, delay in ms after each 8 KB step).
        /// </summary>
        private readonly Dictionary<string, Tuple<byte[], string, int>> routes = new Dictionary<string, Tuple<byte[], string, int>>();
        /// <summary>
        /// Each Range request is logged as the path, a space, then the header value, e.g.
        /// "/slow.mp4 bytes=40000-".
        /// </summary>
        public readonly List<string> Ranges = new List<string>();
        /// <summary>The path whose first answer stops half-way (Held set) until Released is set.</summary>
        public string HoldPath;
        public readonly ManualResetEventSlim Held = new ManualResetEventSlim(), Released = new ManualResetEventSlim();
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "vdc-site-" + Guid.NewGuid().ToString("N"));

        public LocalSite()
        {
            Directory.CreateDirectory(Dir);
            listener.Start();
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    // Stopping the listener makes AcceptTcpClient throw, which ends this loop and
                    // its thread.
                    try { client = listener.AcceptTcpClient(); }
                    catch { return; }
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
        }

        public string Base { get { return "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/"; } }

        /// <param name="stepDelay">ms to wait after each 8 KB sent.</param>
        public void Add(string path, byte[] body, string type = "application/octet-stream", int stepDelay = 0)
        {
            // Adding a path again replaces its route, so a test can serve a new body while the
            // server runs.
            lock (routes) routes[path] = Tuple.Create(body, type, stepDelay);
        }

        public void Add(string path, string html)
        {
            Add(path, Encoding.UTF8.GetBytes(html), "text/html");
        }

        /// <summary>A page that yt-dlp's generic extractor reads as one video titled <paramref name="title"/>.</summary>
        public string AddPage(string path, string title, string mediaPath)
        {
            Add(path, "<html><head><title>" + title + "</title><script type=\"application/ld+json\">{\"@context\":\"https://schema.org\",\"@type\":\"VideoObject\",\"name\":\""
                + title + "\",\"contentUrl\":\"" + Base + mediaPath + "\",\"uploadDate\":\"2020-01-01\"}</script></head><body></body></html>");
            return Base + path.TrimStart('/');
        }

        /// <summary>A file made by ffmpeg from the given arguments (inputs and options) into Dir.</summary>
        public byte[] Media(string name, string args)
        {
            var file = Path.Combine(Dir, name);
            using (var p = Process.Start(new ProcessStartInfo("ffmpeg", "-v error -y " + args + " \"" + file + "\"") { UseShellExecute = false }))
                p.WaitForExit();
            return File.ReadAllBytes(file);
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            {
                try
                {
                    var reader = new StreamReader(stream, Encoding.ASCII);
                    // The request line, e.g. "GET /slow.mp4 HTTP/1.1"; null means the client
                    // closed without sending one.
                    var first = reader.ReadLine();
                    if (first == null) return;
                    string range = null, line;
                    // Headers are read up to the blank line, and only Range is kept.
                    while (!string.IsNullOrEmpty(line = reader.ReadLine()))
                        if (line.StartsWith("Range:", StringComparison.OrdinalIgnoreCase)) range = line.Substring(6).Trim();
                    var parts = first.Split(' ');
                    var target = parts[1];
                    // A proxy request carries an absolute URI, so only its path and query are
                    // kept; this is why the host never matters.
                    if (target.Contains("://")) target = new Uri(target).PathAndQuery;
                    var path = target.Split('?')[0];
                    Tuple<byte[], string, int> route;
                    lock (routes) routes.TryGetValue(path, out route);
                    if (route == null)
                    {
                        Write(stream, "HTTP/1.1 404 Not Found\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                        return;
                    }
                    var body = route.Item1;
                    long from = 0;
                    if (range != null)
                    {
                        lock (Ranges) Ranges.Add(path + " " + range);
                        // Only the start of an open range is used: "bytes=500-" loses its
                        // six-character prefix, splits at the hyphen and gives from = 500.
                        from = long.Parse(range.Substring(6).Split('-')[0]);
                        // A start at or past the end gets 416 with the full length.
                        if (from >= body.Length)
                        {
                            Write(stream, "HTTP/1.1 416 Range Not Satisfiable\r\nContent-Range: bytes */" + body.Length + "\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                            return;
                        }
                    }
                    // With from = 500 and a 2000-byte body, the reply is 206 with Content-Range
                    // bytes 500-1999/2000 and Content-Length 1500.
                    Write(stream, (range != null ? "HTTP/1.1 206 Partial Content\r\nContent-Range: bytes " + from + "-" + (body.Length - 1) + "/" + body.Length + "\r\n" : "HTTP/1.1 200 OK\r\n")
                        + "Content-Type: " + route.Item2 + "\r\nAccept-Ranges: bytes\r\nContent-Length: " + (body.Length - from) + "\r\nConnection: close\r\n\r\n");
                    if (parts[0] == "HEAD") return;
                    for (long at = from; at < body.Length; at += 8192)
                    {
                        // On the held path, once the offset reaches half the body, the thread sets
                        // Held and blocks up to two minutes for Released. After Released is set,
                        // later answers pass straight through.
                        if (path == HoldPath && at >= body.Length / 2 && !Released.IsSet)
                        {
                            Held.Set();
                            Released.Wait(TimeSpan.FromMinutes(2));
                        }
                        stream.Write(body, (int)at, (int)Math.Min(8192, body.Length - at));
                        // The per-route delay follows every chunk, so a 100 KB body at 300 ms
                        // takes 13 chunks and about 3.9 s.
                        if (route.Item3 > 0) Thread.Sleep(route.Item3);
                    }
                }
                catch (IOException)
                {
                    // The client went away (a stopped download).
                }
            }
        }

        private static void Write(Stream stream, string text)
        {
            var bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        public void Dispose()
        {
            listener.Stop();
            // Deletion errors are ignored so that Dispose does not throw.
            try { Directory.Delete(Dir, true); } catch { }
        }
    }
}
