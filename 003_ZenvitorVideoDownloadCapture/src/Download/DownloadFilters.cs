/*
 * Decides what to do with one captured HTTP request, given as text lines. Test reads the Host and
 * UserAgent values, rebuilds an absolute URL from the request line or a bare http line, and parses
 * its query into a dictionary. It then branches on the host. YouTube page and embed URLs are
 * rewritten to a canonical watch URL. Ranged googlevideo playback chunks are dropped. Letvcloud
 * gpc.php API calls are fetched and decoded to a direct stream URL. Any other https URL is handed
 * on for further filtering. VideoDownloader.ProcessingUrls is the state shared with the
 * downloader: addresses already in it are abandoned, and the letvcloud branch claims an address
 * there while it works.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Infrastructure.Options;
using Newtonsoft.Json.Linq;

namespace Zenvitor.VideoDownloadCapture.Download
{
    internal static class DownloadFilters
    {
        #region Private Fields

        /// <summary>
        /// Even when true, output appears only in DEBUG builds, because DebugWriteLine is marked
        /// Conditional("DEBUG").
        /// </summary>
        private static bool enableDebugWriteLine = false;

        #endregion Private Fields

        #region Public Methods

        /// <summary>
        /// On LetGo and Abandon every out value is null; on TakeOver outUrl and originalUrl are
        /// set, with suggestedName set only by the letvcloud branch; on NeedFilter all three are
        /// set. quality and downloadingList are read only in the letvcloud branch.
        /// </summary>
        public static FilterResult Test(string[] lines, Tuple<int, int> quality, VideoDownloader[] downloadingList, out string outUrl, out string suggestedName, out string originalUrl)
        {
            DebugWriteLine(string.Join(" | ", lines), "pFunFilter");

            originalUrl = null;
            outUrl = suggestedName = null;

            string host = null;
            string userAgent = null;

            // If option parsing throws, the catch keeps this empty array, so the method falls
            // straight through to LetGo.
            string[] unprocessed = new string[0];
            try
            {
                unprocessed = new OptionSet(true, true)
                {
                    { "Host:", s => host = s?.Trim() },
                    { "UserAgent:", s => userAgent = s?.Trim() }
                }
                .Parse(lines).ToArray();
            }
            catch
            {
            }

            string address = null;
            if (unprocessed.Length != 0)
            {
                // When the first remaining line is a request line, the second space-separated
                // token of each line is taken, for example "/watch?v=abc" from "GET /watch?v=abc
                // HTTP/1.1". Otherwise only lines beginning with "http" count, and the first
                // non-empty candidate wins.
                var url = unprocessed.Select(s =>
                {
                    if (unprocessed[0].StartsWith("GET ", StringComparison.OrdinalIgnoreCase))
                    {
                        return s.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Take(2).Skip(1).SingleOrDefault();
                    }
                    return s.StartsWith(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase)
                        ? s
                        : null;
                }).FirstOrDefault(s => !string.IsNullOrEmpty(s));
                if (!string.IsNullOrEmpty(url))
                {
                    Uri destUrl;
                    try
                    {
                        if (url.StartsWith(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) || url.StartsWith(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase))
                        {
                            destUrl = new Uri(url).ForceCanonical();
                        }
                        else
                        {
                            var pathAndQuery = url.Split("?".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                            destUrl = new UriBuilder
                                      {
                                          Scheme = Uri.UriSchemeHttp,
                                          Host = host,
                                          Path = pathAndQuery.Length != 0 ? pathAndQuery[0] : string.Empty,
                                          Query = pathAndQuery.Length > 1 ? pathAndQuery[1] : string.Empty
                                      }.Uri
                                              .ForceCanonical();
                        }
                    }
                    catch
                    {
                        try
                        {
                            // Second attempt: the host is simply prefixed to the raw url text. If
                            // this also fails, the request is let go untouched.
                            destUrl = new Uri(!string.IsNullOrEmpty(host)
                                ? Uri.UriSchemeHttp + "://" + host + url
                                : url)
                                .ForceCanonical();
                        }
                        catch
                        {
                            DebugWriteLine("LetGo", "pFunFilter: result");
                            return FilterResult.LetGo;
                        }
                    }
                    address = destUrl.AbsoluteUri;
                    // An address that is already being processed is not handled a second time.
                    if (VideoDownloader.ProcessingUrls.ContainsKey(address))
                    {
                        DebugWriteLine("Abandon", "pFunFilter: result");
                        return FilterResult.Abandon;
                    }
                    // Each pair must have a non-empty key and at least one value part. Extra '='
                    // parts are joined back, so "s=a=b" gives s → "a=b". Keys are de-duplicated
                    // first because ToDictionary throws on a repeated key.
                    var queries = destUrl
                        .Query
                        .TrimStart('?')
                        .Split("&".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        .Where(s => !string.IsNullOrEmpty(s))
                        .Select(s => s.Split("=".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
                        .Where(strings => strings.Length > 1 && !string.IsNullOrEmpty(strings[0]))
                        .Distinct(strings => strings[0], null)
                        .ToDictionary(strings => strings[0], strings => string.Join("=", strings.Skip(1)));

                    var hostUri = destUrl.Host;
                    if (new[] { "youtube.com", "youtu.be" }.Any(s => hostUri.Contains(s, StringComparison.OrdinalIgnoreCase)))
                    {
                        var adTypeValue = queries.ContainsKey("ad_type") ? queries["ad_type"] : null;
                        var vidValue = queries.ContainsKey("v")
                                       && destUrl.Segments.Contains("watch", StringComparer.OrdinalIgnoreCase)
                            ? queries["v"]
                            : (queries.ContainsKey("video_id")
                                ? queries["video_id"]
                                : (hostUri.Contains("youtu.be", StringComparison.OrdinalIgnoreCase) && destUrl.Segments.Length > 1
                                    ? destUrl.Segments[1]
                                    : (destUrl.Segments.SkipWhile(s => !s.Contains("embed/", StringComparison.OrdinalIgnoreCase)).Skip(1).FirstOrDefault())));
                        // URLs that carry ad_type are not taken over even when they have a video
                        // id.
                        if (!string.IsNullOrEmpty(vidValue) && string.IsNullOrEmpty(adTypeValue))
                        {
                            var videoPath = hostUri.Contains("youtu.be", StringComparison.OrdinalIgnoreCase)
                                ? "/"
                                : "/watch?v=";
                            outUrl = destUrl.GetLeftPart(UriPartial.Authority).TrimEnd('/') + videoPath + vidValue;
                            originalUrl = address;
                            DebugWriteLine("TakeOver", "pFunFilter: result");
                            return FilterResult.TakeOver;
                        }
                    }
                    else if (destUrl.Host.Contains("googlevideo.com", StringComparison.OrdinalIgnoreCase))
                    {
                        // Playback requests with a range parameter are chunks of a stream, so they
                        // are abandoned rather than treated as new downloads.
                        if (destUrl.Segments.Any(s => s.Contains("videoplayback", StringComparison.OrdinalIgnoreCase))
                            && queries.ContainsKey("range"))
                        {
                            DebugWriteLine("Abandon", "pFunFilter: result");
                            return FilterResult.Abandon;
                        }
                    }
                    else if (destUrl.Host.Contains("api.letvcloud.com", StringComparison.OrdinalIgnoreCase))
                    {
                        if (destUrl.Segments.Any(s => s.Contains("gpc.php", StringComparison.OrdinalIgnoreCase))
                            && queries.ContainsKey("page_url"))
                        {
                            // The address is rejected if any active downloader already uses it as
                            // Url or OriginalUrl. Otherwise TryAdd claims it in ProcessingUrls,
                            // and a false result means another caller got there first.
                            if (downloadingList.Any(downloader => string.Equals(downloader.Url, address, StringComparison.OrdinalIgnoreCase))
                                || downloadingList.Any(downloader => string.Equals(downloader.OriginalUrl, address, StringComparison.OrdinalIgnoreCase))
                                || !VideoDownloader.ProcessingUrls.TryAdd(address, null))
                            {
                                DebugWriteLine("Abandon", "pFunFilter: result");
                                return FilterResult.Abandon;
                            }
                            try
                            {
                                string content;
                                using (var client = new XWebClient { UserAgent = userAgent, Encoding = System.Text.Encoding.UTF8 })
                                {
                                    // The API response is fetched again here, with the captured
                                    // user agent and UTF-8 decoding.
                                    content = client.DownloadString(address);
                                }
                                var doc = XElement.Parse(content);
                                // Only a response whose code element is "0" is decoded. Any
                                // missing element or bad payload throws into the empty catch
                                // below.
                                if (string.Equals(doc.XPathSelectElement("./code").Value, "0"))
                                {
                                    var vcode = doc.XPathSelectElement("./data/v_code").Value;
                                    // v_code is Base64 text holding an XML document, and the
                                    // playurl element of that document holds JSON.
                                    var playObj = JObject.Parse(XElement.Parse(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(vcode))).XPathSelectElement("./playurl").Value);
                                    // Only the first dispatch object present is used. Each of its
                                    // properties becomes a string array of its child values, and
                                    // only arrays with exactly four entries are kept as
                                    // candidates.
                                    var playUris = new[] {
                                                             playObj["dispatch"] as JObject, playObj["dispatchbak"] as JObject, playObj["dispatchbak1"] as JObject, playObj["dispatchbak2"] as JObject
                                                         }
                                        .Where(token => token != null)
                                        .Take(1)
                                        .SelectMany(token => token.Properties().Select(property => property.Value.Children().OfType<JValue>().Select(Convert.ToString).ToArray()).ToArray())
                                        .Where(strings => strings.Length == 4)
                                        .ToArray();
                                    if (playUris.Length != 0)
                                    {
                                        // The index comes from the two quality values, and
                                        // EnsureRange is given the bounds 0 and the last
                                        // candidate. For example, Item2 3 and Item1 0 give 2,
                                        // which selects the third candidate.
                                        var i = (quality.Item2 - 1 - quality.Item1).EnsureRange(0, playUris.Length - 1);
                                        outUrl = playUris[i][0];
                                        // Entry 0 is the stream URL and entry 2 supplies the file
                                        // name.
                                        suggestedName = Path.GetFileName(playUris[i][2]);
                                        originalUrl = address;
                                        DebugWriteLine("TakeOver", "pFunFilter: result");
                                        return FilterResult.TakeOver;
                                    }
                                }
                            }
                            catch
                            {
                            }
                            // Not taken over: the address is released so a later request is read again.
                            object unused;
                            VideoDownloader.ProcessingUrls.TryRemove(address, out unused);
                        }
                    }
                    else if (string.Equals(destUrl.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase))
                    {
                        outUrl = address;
                        suggestedName = Path.GetFileName(destUrl.LocalPath);
                        originalUrl = address;
                        DebugWriteLine("NeedFilter", "pFunFilter: result");
                        return FilterResult.NeedFilter;
                    }
                }
            }
            // Plain http URLs on other hosts, and requests with no usable URL, end here.
            DebugWriteLine("LetGo", "pFunFilter: result");
            return FilterResult.LetGo;
        }

        #endregion Public Methods

        #region Private Methods

        [Conditional("DEBUG")]
        private static void DebugWriteLine(string message, string category)
        {
            if (enableDebugWriteLine)
                Trace.WriteLine(DateTime.Now.ToString("[MM-dd HH:mm:ss.fffffff][" + category + "]", CultureInfo.InvariantCulture) + " " + (message ?? (@"<null>")));
        }

        #endregion Private Methods

        #region Public Enums

        /// <summary>
        /// Outcome of Test, and the result tells the caller which out values are filled.
        /// </summary>
        public enum FilterResult
        {
            /// <summary>
            /// Returned when there is no usable URL, the URL cannot be built, or nothing matches.
            /// </summary>
            LetGo,
            /// <summary>
            /// Returned when a YouTube id or a letvcloud stream URL was found. outUrl then holds
            /// the replacement.
            /// </summary>
            TakeOver,
            /// <summary>
            /// Returned for https URLs that match no known host.
            /// </summary>
            NeedFilter,
            /// <summary>
            /// Returned for addresses that are already processing or downloading, and for ranged
            /// playback chunks.
            /// </summary>
            Abandon
        }

        #endregion Public Enums
    }
}
