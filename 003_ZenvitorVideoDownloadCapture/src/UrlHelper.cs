/*
 * Checks URLs, pulls a file title out of video links, reduces a URL to its host name and downloads
 * a page as text. Every helper turns a null or empty URL into false or an empty string instead of
 * throwing. Only the page download lets errors from Uri or WebClient reach the caller.
 */
using Zenvitor.Infrastructure.Extension;
using System;
using System.Net;
using System.Threading.Tasks;

namespace Zenvitor.VideoDownloadCapture
{
    public static class UrlHelper
    {
        /// <summary>
        /// Accepts only strings that System.Uri parses as an absolute URI, and rejects "data:" URIs
        /// even though they would parse.
        /// </summary>
        public static bool IsValidUrl(string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                return false;
            }
            if (url.StartsWith("data:"))
            {
                return false;
            }
            try
            {
                new Uri(url);
            }
            catch
            {
                return false;
            }

            return true;
        }

        public static string TryGetFileTitleFromUrl(string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                return "";
            }
            var exts = new string[] { ".mp4", ".flv", ".f4v" };
            // The extensions are tried in this order, and the first one found with a following "?"
            // decides the title.
            foreach (var ext in exts)
            {
                // The extension must be followed by "?", so a link with no query string gives no
                // title. For ".../clip.mp4?x=1", extIndex is the index of ".mp4" and the title is "clip".
                int extIndex = url.IndexOf(ext + "?");
                if (extIndex >= 0)
                {
                    int slashIndex = url.Substring(0, extIndex).LastIndexOf('/');
                    // At least one character must sit between the slash and the extension, so
                    // ".../.mp4?x" gives no title.
                    if (slashIndex >= 0 && slashIndex < extIndex - 1)
                    {
                        return FileNameHelper.RemoveErrorChars(url.Substring(slashIndex + 1, extIndex - slashIndex - 1));
                    }
                }
            }
            return "";
        }

        public static string GetHost(string url)
        {
            if (!string.IsNullOrEmpty(url))
            {
                // Any parse error is swallowed, and the result is an empty host.
                try
                {
                    return new Uri(url).ForceCanonical().Host;
                }
                catch
                {
                }
            }
            return "";
        }

        public static string GetHostShort(string url)
        {
            string host = GetHost(url);
            if (!string.IsNullOrEmpty(host))
            {
                //去掉1个前缀

                if (host.StartsWith("www.") && host.Length > 4)
                {
                    return host.Substring(4);
                }
            }
            return host;
        }

        /// <summary>
        /// 异步获取视频网站的源代码
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public static async Task<string> GetWebpageSourceCodeAsync(string url)
        {
            string htmlCode = "";
            using (WebClient client = new WebClient())
            {
                // DownloadString blocks, so it runs on the thread pool. The client is disposed
                // only after that work ends, and download errors surface at the await.
                await Task.Run(() =>
                {
                    htmlCode = string.IsNullOrEmpty(url) ? "" : client.DownloadString(new Uri(url));
                });
            }
            return htmlCode;
        }
    }
}
