using System;
using System.Linq;
using System.Runtime.CompilerServices;
using log4net;
using Zenvitor.Net.Video;
using Zenvitor.Utils.VideoGrabber.Proxy;

namespace Zenvitor.VideoDownloadCapture.Download
{
    /// <summary>
    /// Detection in the default browser: the interception proxy on 127.0.0.1 (port from
    /// AppSettings.DownloadDetectProxyPort), set as the proxy of the programs started afterwards.
    /// Each request it reads goes to DownloadFilters.Test: a taken-over page is downloaded, a
    /// filtered request becomes a passive download when its response is media, an abandoned one
    /// is dropped and the rest pass.
    /// </summary>
    public static class DownloadDetecter
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(DownloadDetecter));
        private static readonly object sync = new object();
        /// <summary>Requests answered NeedFilter, by their lines, until their response is seen.</summary>
        private static readonly ConditionalWeakTable<string[], VideoDownloadInformation> filtered = new ConditionalWeakTable<string[], VideoDownloadInformation>();
        private static CaptureProxy proxy;
        private static bool certTip, certTipShown;

        public static bool Detecting { get; private set; }

        /// <summary>
        /// Starts the proxy, once; showTip lets the certificate tip show, once a run, when the
        /// proxy meets an https page it cannot read.
        /// </summary>
        public static void StartDetect(bool showTip)
        {
            lock (sync)
            {
                certTip |= showTip;
                if (proxy == null)
                {
                    var started = new CaptureProxy(AppSettings.DownloadDetectProxyPort) { RequestFilter = OnRequest, ResponseInspected = OnResponse, HttpsTunnelled = OnHttpsTunnelled };
                    try
                    {
                        started.Start();
                    }
                    catch (Exception ex)
                    {
                        log.Error("Cannot start detecting: " + ex.Message);
                        return;
                    }
                    proxy = started;
                    ProxySetting.SetSettings("127.0.0.1:" + proxy.Port);
                    log.Info("Detecting through 127.0.0.1:" + proxy.Port);
                }
                Detecting = true;
            }
        }

        public static void StopDetect()
        {
            lock (sync)
            {
                if (proxy != null)
                {
                    proxy.Stop();
                    proxy = null;
                    ProxySetting.ClearSettings();
                }
                Detecting = false;
            }
        }

        private static ProxyDecision OnRequest(string[] lines, bool https)
        {
            // The quality setting as a rank from the best (Highest 0 .. Low 3) of four.
            var quality = Tuple.Create(AppSettings.DownloadQuality - (int)enumVideoQuality.Highest, (int)enumVideoQuality.Low - (int)enumVideoQuality.Highest + 1);
            string outUrl, suggestedName, originalUrl;
            switch (DownloadFilters.Test(lines, quality, VDCMainForm.Downloaders.ToArray(), out outUrl, out suggestedName, out originalUrl))
            {
                case DownloadFilters.FilterResult.TakeOver:
                    log.Info("Detected " + outUrl);
                    VDCMainForm.DownloadActiveUrl(suggestedName, outUrl, false, false, true);
                    return ProxyDecision.Relay;
                case DownloadFilters.FilterResult.NeedFilter:
                    filtered.Add(lines, new VideoDownloadInformation { Url = originalUrl, RealUrl = outUrl, OutFile = suggestedName, Request = string.Join("\r\n", lines) });
                    return ProxyDecision.Inspect;
                case DownloadFilters.FilterResult.Abandon:
                    return ProxyDecision.Drop;
                default:
                    return ProxyDecision.Relay;
            }
        }

        /// <summary>
        /// A filtered request's answer: a passive download when it is audio, video or an HLS
        /// playlist.
        /// </summary>
        private static void OnResponse(string[] request, string[] response)
        {
            VideoDownloadInformation info;
            if (!filtered.TryGetValue(request, out info))
                return;
            filtered.Remove(request);
            Func<string, string> header = name => response.Skip(1).Where(h => h.StartsWith(name + ":", StringComparison.OrdinalIgnoreCase)).Select(h => h.Substring(name.Length + 1).Trim()).FirstOrDefault() ?? string.Empty;
            var type = header("Content-Type").ToLowerInvariant();
            var status = response[0].Split(' ');
            if (status.Length < 2 || !status[1].StartsWith("2"))
                return;
            bool hls = type.Contains("mpegurl");
            if (!hls && !type.StartsWith("video/") && !type.StartsWith("audio/"))
                return;
            long length;
            info.VideoType = hls ? enumProtocolType.M3U8 : enumProtocolType.Common;
            info.Size = long.TryParse(header("Content-Length"), out length) ? length / 1024.0 / 1024.0 : 0;
            info.Response = string.Join("\r\n", response);
            log.Info("Detected media " + info.RealUrl);
            VDCMainForm.DownloadPassive(info);
        }

        private static void OnHttpsTunnelled(string hostPort)
        {
            lock (sync)
            {
                if (!certTip || certTipShown)
                    return;
                certTipShown = true;
            }
            VDCMainForm.ShowFiddlerCertTip();
        }
    }
}
