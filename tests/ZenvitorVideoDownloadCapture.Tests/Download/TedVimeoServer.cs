using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// A web server on 127.0.0.1 that also acts as the HTTP proxy the program is pointed at: it
    /// answers absolute-form requests (http://host/...), direct requests, and CONNECT tunnels, whose
    /// TLS it ends with a certificate made at start for the hosts given, so the fixed https
    /// addresses of the Ted and Vimeo code reach it. Pages are kept by address (query dropped);
    /// Range requests are answered with 206, and a route may be slowed, or held part-way, to let a
    /// test stop it.
    /// </summary>
    public sealed class TedVimeoServer : IDisposable
    {
        public sealed class Route
        {
            public byte[] Body;
            public string Type = "application/octet-stream";
            /// <summary>Pause in ms before the answer, and after each 16 KB of the body.</summary>
            public int Delay;
            /// <summary>Where the body's answer stops (Held set) until Released is set; -1: nowhere.</summary>
            public long HoldAt = -1;
            /// <summary>Range headers are ignored: the whole body is sent with 200.</summary>
            public bool NoRanges;
            public readonly ManualResetEventSlim Held = new ManualResetEventSlim(), Released = new ManualResetEventSlim();
        }

        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Dictionary<string, Route> routes = new Dictionary<string, Route>(StringComparer.OrdinalIgnoreCase);
        private readonly X509Certificate2 certificate;
        private volatile bool stopped;
        private IWebProxy oldProxy;
        private bool proxied;
        /// <summary>Requests served: address, then the Range header if any.</summary>
        public readonly List<string> Log = new List<string>();
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "zv-site-" + Guid.NewGuid().ToString("N"));

        public TedVimeoServer(params string[] tlsHosts)
        {
            Directory.CreateDirectory(Dir);
            if (tlsHosts.Length > 0)
            {
                var san = string.Join(",", tlsHosts.Select(h => "DNS:" + h));
                Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=" + tlsHosts[0] + " -addext subjectAltName=" + san);
                Run("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out cert.pfx -inkey key.pem -in cert.pem -passout pass:x");
                certificate = new X509Certificate2(Path.Combine(Dir, "cert.pfx"), "x");
                var hash = certificate.GetCertHashString();
                ServicePointManager.ServerCertificateValidationCallback = (s, c, ch, errors) =>
                    errors == SslPolicyErrors.None || (c != null && c.GetCertHashString() == hash);
            }
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }
        public string Proxy { get { return "http://127.0.0.1:" + Port; } }
        public string CertPem { get { return Path.Combine(Dir, "cert.pem"); } }

        /// <summary>
        /// Points the program's proxy setting at this server: http_proxy, which Mono reads into the
        /// default proxy as the program does at start. Undone by Dispose.
        /// </summary>
        public void BeProxy()
        {
            oldProxy = WebRequest.DefaultWebProxy;
            Environment.SetEnvironmentVariable("http_proxy", Proxy);
            WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy();
            proxied = true;
        }

        public Route Add(string url, byte[] body, string type = "application/octet-stream", int delay = 0)
        {
            var route = new Route { Body = body, Type = type, Delay = delay };
            lock (routes) routes[Key(url)] = route;
            return route;
        }

        public Route Add(string url, string text, string type = "text/html")
        {
            return Add(url, Encoding.UTF8.GetBytes(text), type);
        }

        public Route Get(string url)
        {
            lock (routes) return routes.TryGetValue(Key(url), out var r) ? r : null;
        }

        public int Count(string url)
        {
            lock (Log) return Log.Count(l => l.StartsWith(Key(url), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Runs a program (ffmpeg, openssl) in Dir and waits for it to succeed.</summary>
        public void Run(string file, string args)
        {
            var psi = new ProcessStartInfo(file, args) { WorkingDirectory = Dir, UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            using (var p = Process.Start(psi))
            {
                var err = p.StandardError.ReadToEndAsync();
                p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException(file + " " + args + ": " + err.Result);
            }
        }

        /// <summary>ffmpeg -hide_banner -y args, in Dir.</summary>
        public void Ffmpeg(string args)
        {
            Run("ffmpeg", "-hide_banner -loglevel error -nostdin -y " + args);
        }

        /// <summary>Serves every file of Dir whose name starts with prefix under baseUrl.</summary>
        public void AddFiles(string baseUrl, string prefix, int delay = 0)
        {
            foreach (var f in Directory.GetFiles(Dir, prefix + "*"))
            {
                var name = Path.GetFileName(f);
                Add(baseUrl + name, File.ReadAllBytes(f), name.EndsWith(".m3u8") ? "application/vnd.apple.mpegurl" : "application/octet-stream", delay);
            }
        }

        public const string TedPage = "https://www.ted.com/talks/local_test_talk";
        public const string TedBase = "https://hls.ted.com/project_masters/local_test_talk/";
        public const string VimeoPage = "https://vimeo.com/76979871";
        public const string VimeoConfig = "https://player.vimeo.com/video/76979871/config";
        public const string VimeoMaster = "https://skyfire.vimeocdn.com/1/sep/video/a,b/master.json";

        /// <summary>
        /// A ted.com talk: the page with its player data, a master playlist naming 320x240 and
        /// 640x480 video playlists and two audio playlists, the second
        /// marked DEFAULT; the 640x480 video and the default audio are real HLS made by ffmpeg,
        /// seconds long, each segment delayed by delay ms.
        /// </summary>
        public string AddTedTalk(string slug = "local_test_talk", int seconds = 4, int delay = 0)
        {
            var page = TedPage.Replace("local_test_talk", slug);
            var tedBase = TedBase.Replace("local_test_talk", slug);
            Ffmpeg("-f lavfi -i testsrc=size=640x480:rate=25:duration=" + seconds + " -c:v libx264 -preset ultrafast -g 25 -pix_fmt yuv420p -an -f hls -hls_time 1 -hls_list_size 0 -hls_segment_filename tv_%03d.ts tv.m3u8");
            Ffmpeg("-f lavfi -i sine=frequency=440:duration=" + seconds + " -c:a aac -f hls -hls_time 1 -hls_list_size 0 -hls_segment_filename ta_%03d.ts ta.m3u8");
            AddFiles(tedBase + "video/", "tv", delay);
            AddFiles(tedBase + "audio/", "ta", delay);
            Add(page, "<html><script>window.__INITIAL_DATA__ = {\"talks\":[{\"playerData\":\"{\\\"resources\\\":{\\\"hls\\\":{\\\"stream\\\":\\\""
                + tedBase + "manifest.m3u8?intro=1\\\",\\\"metadata\\\":\\\"https://hls.ted.com/m.json\\\"}}}\"}]}</script></html>");
            Add(tedBase + "manifest.m3u8", TedManifest("video/tv.m3u8", "audio/other.m3u8", "audio/ta.m3u8"), "application/vnd.apple.mpegurl");
            return page;
        }

        /// <summary>A Ted master playlist (LF endings): 320x240 and 640x480 video (and a 1280x720 I-frame one); audio1, then audio2 marked DEFAULT.</summary>
        public static string TedManifest(string video480, string audio1, string audio2, bool iframe = false)
        {
            return "#EXTM3U\n#EXT-X-VERSION:4\n\n"
                + "#EXT-X-MEDIA:TYPE=AUDIO,GROUP-ID=\"a\",NAME=\"es\",LANGUAGE=\"es\",AUTOSELECT=NO,URI=\"" + audio1 + "\"\n"
                + "#EXT-X-MEDIA:TYPE=AUDIO,GROUP-ID=\"a\",NAME=\"en\",LANGUAGE=\"en\",AUTOSELECT=YES,DEFAULT=YES,URI=\"" + audio2 + "\"\n"
                + "#EXT-X-STREAM-INF:BANDWIDTH=300000,RESOLUTION=320x240,AUDIO=\"a\"\n\nvideo/v240.m3u8\n"
                + "#EXT-X-STREAM-INF:BANDWIDTH=900000,RESOLUTION=640x480,AUDIO=\"a\"\n" + video480 + "\n"
                + (iframe ? "#EXT-X-I-FRAME-STREAM-INF:BANDWIDTH=90000,RESOLUTION=1280x720,CODECS=\"avc1\",URI=\"video/iframe720.m3u8\"\n" : "");
        }

        /// <summary>
        /// A vimeo.com clip: the page with its clip_page_config, the player config naming the
        /// master.json, and master.json listing 640 and 1280 wide video (only the 1280 one, and the
        /// 128 kbit audio, are real files made by ffmpeg), each file sent 16 KB per delay ms.
        /// </summary>
        public string AddVimeoClip(string title, int seconds = 3, int delay = 0, string id = "76979871")
        {
            var page = VimeoPage.Replace("76979871", id);
            Ffmpeg("-f lavfi -i testsrc=size=1280x720:rate=25:duration=" + seconds + " -c:v libx264 -preset ultrafast -pix_fmt yuv420p -an vv.mp4");
            Ffmpeg("-f lavfi -i sine=frequency=660:duration=" + seconds + " -c:a aac -vn va.m4a");
            Add(page, "<html><script>window.vimeo.clip_page_config = " + Newtonsoft.Json.JsonConvert.SerializeObject(new
            {
                clip = new { id = 76979871, title },
                player = new { config_url = VimeoConfig + "?h=1&s=2" },
            }) + ";\nwindow.other = {};</script></html>");
            Add(VimeoConfig, "{\"cdn_url\":\"https://f.vimeocdn.com\",\"request\":{\"files\":{\"dash\":{\"cdns\":{\"akfire\":{\"url\":\""
                + VimeoMaster + "?base64_init=1\"}}},\"hls\":{\"url\":\"https://skyfire.vimeocdn.com/x/master.m3u8\"}}}}", "application/json");
            Add(VimeoMaster, VimeoMasterJson(new FileInfo(Path.Combine(Dir, "vv.mp4")).Length, new FileInfo(Path.Combine(Dir, "va.m4a")).Length), "application/json");
            var media = "https://skyfire.vimeocdn.com/1/sep/video/media/";
            Add(media + "v720.mp4", File.ReadAllBytes(Path.Combine(Dir, "vv.mp4")), "video/mp4", delay);
            Add(media + "a128.m4a", File.ReadAllBytes(Path.Combine(Dir, "va.m4a")), "audio/mp4", delay);
            return page;
        }

        /// <summary>master.json: video 640 (segments 10+20) and 1280 wide (the given size), audio 64k (5) and 128k (the given size).</summary>
        public static string VimeoMasterJson(long videoSize, long audioSize)
        {
            return "{\"clip_id\":\"c\",\"base_url\":\"../media/\",\"video\":["
                + "{\"width\":1280,\"height\":720,\"base_url\":\"v720.mp4\",\"segments\":[{\"size\":" + videoSize + "}]},"
                + "{\"width\":640,\"height\":360,\"base_url\":\"v360.mp4\",\"segments\":[{\"size\":10},{\"size\":20}]}],"
                + "\"audio\":[{\"bitrate\":64000,\"base_url\":\"a64.m4a\",\"segments\":[{\"size\":5}]},"
                + "{\"bitrate\":128000,\"base_url\":\"a128.m4a\",\"segments\":[{\"size\":" + audioSize + "}]}]}";
        }

        private static string Key(string url)
        {
            var u = new Uri(url);
            return u.Scheme + "://" + u.Host + u.AbsolutePath;
        }

        private void Accept()
        {
            while (!stopped)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    Stream stream = client.GetStream();
                    string tunnelHost = null;
                    while (!stopped)
                    {
                        var line = ReadLine(stream);
                        if (string.IsNullOrEmpty(line)) return;
                        var parts = line.Split(' ');
                        var headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                        string h;
                        while (!string.IsNullOrEmpty(h = ReadLine(stream)))
                        {
                            int colon = h.IndexOf(':');
                            if (colon > 0) headers[h.Substring(0, colon).Trim()] = h.Substring(colon + 1).Trim();
                        }
                        if (parts[0] == "CONNECT")
                        {
                            Write(stream, "HTTP/1.1 200 Connection established\r\n\r\n");
                            var ssl = new SslStream(stream);
                            ssl.AuthenticateAsServer(certificate, false, System.Security.Authentication.SslProtocols.Tls12, false);
                            stream = ssl;
                            tunnelHost = parts[1].Split(':')[0];
                            continue;
                        }
                        string url = parts[1];
                        if (!url.StartsWith("http", StringComparison.OrdinalIgnoreCase))
                            url = (tunnelHost != null ? "https://" + tunnelHost : "http://" + headers["Host"]) + url;
                        headers.TryGetValue("Range", out var range);
                        lock (Log) Log.Add(Key(url) + (range != null ? " " + range : ""));
                        Answer(stream, Get(url), range, parts[0] == "HEAD");
                        if (headers.TryGetValue("Connection", out var c) && c.Equals("close", StringComparison.OrdinalIgnoreCase)) return;
                    }
                }
                catch (Exception)
                {
                    // The client went away.
                }
            }
        }

        private static void Answer(Stream stream, Route route, string range, bool head)
        {
            if (route == null)
            {
                Write(stream, "HTTP/1.1 404 Not Found\r\nContent-Length: 0\r\n\r\n");
                return;
            }
            Thread.Sleep(route.Delay);
            long from = 0, length = route.Body.Length;
            var status = "200 OK";
            var extra = "Accept-Ranges: bytes\r\n";
            if (range != null && range.StartsWith("bytes=") && !route.NoRanges)
            {
                from = long.Parse(range.Substring(6).Split('-')[0]);
                if (from >= length)
                {
                    Write(stream, "HTTP/1.1 416 Range Not Satisfiable\r\nContent-Range: bytes */" + length + "\r\nContent-Length: 0\r\n\r\n");
                    return;
                }
                status = "206 Partial Content";
                extra += "Content-Range: bytes " + from + "-" + (length - 1) + "/" + length + "\r\n";
            }
            Write(stream, "HTTP/1.1 " + status + "\r\nContent-Type: " + route.Type + "\r\nContent-Length: " + (length - from) + "\r\n" + extra + "\r\n");
            if (head) return;
            for (long i = from; i < length; i += 16384)
            {
                if (route.HoldAt >= 0 && i >= route.HoldAt && !route.Released.IsSet)
                {
                    route.Held.Set();
                    route.Released.Wait(TimeSpan.FromMinutes(2));
                }
                stream.Write(route.Body, (int)i, (int)Math.Min(16384, length - i));
                stream.Flush();
                if (route.Delay > 0 && i + 16384 < length) Thread.Sleep(route.Delay);
            }
        }

        private static void Write(Stream stream, string text)
        {
            var bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
            stream.Flush();
        }

        private static string ReadLine(Stream stream)
        {
            var sb = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) >= 0 && b != '\n')
                if (b != '\r') sb.Append((char)b);
            return b < 0 && sb.Length == 0 ? null : sb.ToString();
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
            if (certificate != null)
                ServicePointManager.ServerCertificateValidationCallback = null;
            if (proxied)
            {
                Environment.SetEnvironmentVariable("http_proxy", null);
                WebRequest.DefaultWebProxy = oldProxy;
            }
            try { Directory.Delete(Dir, true); } catch { }
        }
    }
}
