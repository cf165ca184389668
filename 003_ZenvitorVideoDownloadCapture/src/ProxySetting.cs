using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Proxy variables the program sets for the browsers and other programs it starts.
    /// </summary>
    public static class ProxySetting
    {
        private static readonly string[] Variables = { "http_proxy", "https_proxy", "HTTP_PROXY", "HTTPS_PROXY" };
        private static Dictionary<string, string> before;

        /// <summary>
        /// Points programs started from now on at the proxy "host:port". This process's own
        /// default proxy is fixed first, so it is not taken from the variables.
        /// </summary>
        public static void SetSettings(string proxy)
        {
            WebRequest.DefaultWebProxy = WebRequest.DefaultWebProxy;
            if (before == null)
                before = Variables.ToDictionary(name => name, Environment.GetEnvironmentVariable);
            foreach (var name in Variables)
                Environment.SetEnvironmentVariable(name, "http://" + proxy);
        }

        /// <summary>
        /// Puts back the variables as they were before SetSettings.
        /// </summary>
        public static void ClearSettings()
        {
            if (before == null)
                return;
            foreach (var item in before)
                Environment.SetEnvironmentVariable(item.Key, item.Value);
            before = null;
        }
    }
}
