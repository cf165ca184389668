using System;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Proxy variables the program sets for itself and its child processes.
    /// </summary>
    public static class ProxySetting
    {
        private static readonly string[] Variables = { "http_proxy", "https_proxy", "HTTP_PROXY", "HTTPS_PROXY" };

        public static void ClearSettings()
        {
            foreach (var name in Variables)
                Environment.SetEnvironmentVariable(name, null);
        }
    }
}
