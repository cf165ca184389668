// Stand-in for the maker's Zenvitor.CommUtilities.FileManager (only OpenWebUrl is used): opens a
// web address in the desktop's browser (xdg-open under Linux, the shell under Windows).
using System;
using System.Diagnostics;

namespace Zenvitor.CommUtilities
{
    public static class FileManager
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(FileManager));

        public static void OpenWebUrl(string url)
        {
            if (string.IsNullOrEmpty(url))
                return;
            try
            {
                if (Environment.OSVersion.Platform == PlatformID.Unix || Environment.OSVersion.Platform == PlatformID.MacOSX)
                {
                    var psi = new ProcessStartInfo("xdg-open", "\"" + url.Replace("\"", "%22") + "\"") { UseShellExecute = false };
                    using (Process.Start(psi))
                    {
                    }
                }
                else
                {
                    using (Process.Start(url))
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Could not open {0}: {1}", url, ex.Message);
            }
        }
    }
}
