/*
 * Calls DownloadFilters.Test directly with request lines as the capture proxy hands them over and
 * an empty downloader list, then checks the verdict (TakeOver, LetGo, Abandon or NeedFilter) and
 * the out values. The helper keeps the three out values in fields, so each assertion reads the
 * address, name and original from the last call. The cases cover how the address is rebuilt, where
 * YouTube ids come from, ad and googlevideo range requests, HTTPS addresses, addresses already
 * being processed, and an info request that is read again.
 */
using System;
using Xunit;
using Zenvitor.VideoDownloadCapture.Download;
using static Zenvitor.VideoDownloadCapture.Download.DownloadFilters;

namespace Zenvitor.Tests.Detect
{
    /// <summary>
    /// DownloadFilters.Test on request lines as the capture proxy hands them over.
    /// </summary>
    public class DownloadFiltersTests
    {
        /// <summary>
        /// Overwritten by every call; outUrl is null when the verdict is LetGo.
        /// </summary>
        private string outUrl, name, original;

        private FilterResult Test(params string[] lines)
        {
            return DownloadFilters.Test(lines, Tuple.Create(1, 4), new VideoDownloader[0], out outUrl, out name, out original);
        }

        [Fact]
        public void AddressIsRebuiltFromRequestLineAndHostOrTakenWhole()
        {
            Assert.Equal(FilterResult.TakeOver, Test("GET /watch?v=abc123&t=5 HTTP/1.1", "Host: www.youtube.com", "User-Agent: Mozilla/5.0"));
            // The taken-over address keeps only v, while original keeps every parameter, t=5
            // included.
            Assert.Equal("http://www.youtube.com/watch?v=abc123", outUrl);
            Assert.Equal("http://www.youtube.com/watch?v=abc123&t=5", original);

            // An absolute request line wins over the Host header.
            Assert.Equal(FilterResult.TakeOver, Test("GET http://m.youtube.com/watch?v=def456 HTTP/1.1", "Host: elsewhere.example"));
            Assert.Equal("http://m.youtube.com/watch?v=def456", outUrl);

            // A bare address line.
            Assert.Equal(FilterResult.TakeOver, Test("http://www.youtube.com/embed/ghi789"));
            // An embed address is rewritten as a watch address with the same id.
            Assert.Equal("http://www.youtube.com/watch?v=ghi789", outUrl);

            // Only GET request lines are read.
            Assert.Equal(FilterResult.LetGo, Test("POST http://www.youtube.com/watch?v=abc123 HTTP/1.1"));
            Assert.Null(outUrl);
        }

        [Fact]
        public void YouTubeIdSourcesAndAdRequests()
        {
            Assert.Equal(FilterResult.TakeOver, Test("GET http://www.youtube.com/get_video_info?video_id=vid1&el=detailpage HTTP/1.1"));
            // get_video_info gives its video_id, and youtu.be keeps its short form with the query
            // dropped.
            Assert.Equal("http://www.youtube.com/watch?v=vid1", outUrl);
            Assert.Equal(FilterResult.TakeOver, Test("GET http://youtu.be/short1?t=3 HTTP/1.1"));
            Assert.Equal("http://youtu.be/short1", outUrl);

            // v counts only on /watch.
            Assert.Equal(FilterResult.LetGo, Test("GET http://www.youtube.com/results?v=vid2 HTTP/1.1"));
            // Ad requests are never taken over.
            Assert.Equal(FilterResult.LetGo, Test("GET http://www.youtube.com/watch?v=vid3&ad_type=video HTTP/1.1"));
            Assert.Null(outUrl);
        }

        [Fact]
        public void GoogleVideoRangeRequestsAreDropped()
        {
            // Only the range parameter decides: the same address without it passes.
            Assert.Equal(FilterResult.Abandon, Test("GET http://r3.googlevideo.com/videoplayback?id=1&range=0-65535 HTTP/1.1"));
            Assert.Equal(FilterResult.LetGo, Test("GET http://r3.googlevideo.com/videoplayback?id=1 HTTP/1.1"));
        }

        [Fact]
        public void HttpsAddressesNeedFilteringPlainOnesPass()
        {
            Assert.Equal(FilterResult.NeedFilter, Test("GET https://cdn.example.com/media/clip.mp4?t=1 HTTP/1.1"));
            // The out address keeps the query, while the name is the last path segment without it.
            Assert.Equal("https://cdn.example.com/media/clip.mp4?t=1", outUrl);
            Assert.Equal("clip.mp4", name);
            Assert.Equal(FilterResult.LetGo, Test("GET http://cdn.example.com/media/clip.mp4 HTTP/1.1"));
        }

        [Fact]
        public void AddressesBeingProcessedAreDropped()
        {
            const string address = "https://cdn.example.com/media/busy.mp4";
            // ProcessingUrls is static and shared; TryAdd must succeed, so the address was not
            // there already, and finally removes it so that later tests see the same state.
            Assert.True(VideoDownloader.ProcessingUrls.TryAdd(address, null));
            try
            {
                Assert.Equal(FilterResult.Abandon, Test("GET " + address + " HTTP/1.1"));
            }
            finally
            {
                object unused;
                VideoDownloader.ProcessingUrls.TryRemove(address, out unused);
            }
            // Once removed, the same address is filtered normally again.
            Assert.Equal(FilterResult.NeedFilter, Test("GET " + address + " HTTP/1.1"));
        }

        [Fact]
        public void InfoRequestNotTakenOverIsReadAgainNextTime()
        {
            using (var site = new Zenvitor.Tests.Download.TedVimeoServer())
            {
                // The test server acts as the proxy for the info request and answers the letvcloud
                // address with code 1.
                site.BeProxy();
                site.Add("http://api.letvcloud.com/gpc.php", "<r><code>1</code></r>", "text/xml");
                // A non-zero code, then a failed request (no such page).
                foreach (var request in new[] { "GET http://api.letvcloud.com/gpc.php?page_url=p HTTP/1.1", "GET http://api.letvcloud.com/none/gpc.php?page_url=p HTTP/1.1" })
                {
                    Assert.Equal(FilterResult.LetGo, Test(request));
                    // The same request twice gives LetGo both times, so a request that was not
                    // taken over is read again rather than remembered.
                    Assert.Equal(FilterResult.LetGo, Test(request));
                }
            }
        }
    }
}
