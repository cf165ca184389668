using System;
using System.Net;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Proxy variables the program sets for the browsers and other programs it starts.
    /// </summary>
    public static class ProxySetting
    {
        private static readonly string[] Variables = { "http_proxy", "https_proxy", "HTTP_PROXY", "HTTPS_PROXY" };

        /// <summary>
        /// Points programs started from now on at the proxy "host:port". This process's own
        /// default proxy is fixed first, so it is not taken from the variables.
        /// </summary>
        public static void SetSettings(string proxy)
        {
            WebRequest.DefaultWebProxy = WebRequest.DefaultWebProxy;
            foreach (var name in Variables)
                Environment.SetEnvironmentVariable(name, "http://" + proxy);
        }

        public static void ClearSettings()
        {
            foreach (var name in Variables)
                Environment.SetEnvironmentVariable(name, null);
        }
    }
}
