using System.Collections.Generic;
using System.Linq;
using Zenvitor.Net.Video;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Site accounts the user keeps in the settings, handed to the page reader.
    /// </summary>
    public static class AccountHelper
    {
        /// <summary>The accounts of AppSettings.DownloadAuthenticationInfos that name a domain.</summary>
        public static IEnumerable<SpiderVideoAuthenticationInfo> AuthenticationInfosDownloading
        {
            get
            {
                return (AppSettings.DownloadAuthenticationInfos ?? new SpiderVideoAuthenticationInfo[0])
                    .Where(a => a != null && !string.IsNullOrEmpty(a.Domain)).ToArray();
            }
        }
    }
}
