using System;
using log4net;
using Zenvitor.Utils.VideoGrabber.Proxy;

namespace Zenvitor.VideoDownloadCapture.Download
{
    /// <summary>
    /// Detection in the default browser: the interception proxy on 127.0.0.1 (port from
    /// AppSettings.DownloadDetectProxyPort), set as the proxy of the programs started afterwards.
    /// </summary>
    public static class DownloadDetecter
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(DownloadDetecter));
        private static readonly object sync = new object();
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
                    var started = new CaptureProxy(AppSettings.DownloadDetectProxyPort) { HttpsTunnelled = OnHttpsTunnelled };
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
