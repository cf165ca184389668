''' <summary>
''' VideoSpider.GetInfo against pages served on 127.0.0.1, read by Debian's yt-dlp.
''' </summary>
Public Class VideoSpiderTests

    <Fact>
    Public Sub GetInfo_ReadsTitleDurationAndFormatsOfAPageWithAVideo()
        Dim clip = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".mp4")
        ' ffmpeg writes a one-second 320x240 test clip, and the wait makes sure the file is
        ' complete before its bytes are read.
        Dim ffmpeg = Process.Start(New ProcessStartInfo("ffmpeg", $"-v error -y -f lavfi -i testsrc=size=320x240:rate=10 -t 1 ""{clip}""") With {.UseShellExecute = False})
        ffmpeg.WaitForExit()
        Using server As New LocalServer()
            server.Add("/clip.mp4", "video/mp4", File.ReadAllBytes(clip))
            ' The page has only JSON-LD VideoObject data, from which the title, duration,
            ' thumbnail and file address are expected.
            server.Add("/watch.html", "text/html", "<html><head><title>Page</title><script type=""application/ld+json"">" &
                "{""@context"":""https://schema.org"",""@type"":""VideoObject"",""name"":""Sine: Clip?"",""duration"":""PT1M5S""," &
                $"""thumbnailUrl"":""{server.BaseUrl}thumb.jpg"",""contentUrl"":""{server.BaseUrl}clip.mp4"",""uploadDate"":""2020-01-01""}}" &
                "</script></head><body></body></html>")

            ' With an empty list and an empty proxy, only -J, --no-playlist and the address are
            ' passed to yt-dlp.
            Dim info = VideoSpider.GetInfo(server.BaseUrl & "watch.html", New List(Of SpiderVideoAuthenticationInfo), "")

            Assert.Equal("", info.ErrorMessage)
            ' "Sine: Clip?" loses its colon and question mark in the Title setter.
            Assert.Equal("Sine Clip", info.Title)
            ' PT1M5S is one minute and five seconds, 60 + 5 = 65.
            Assert.Equal(65L, info.Duration)
            Assert.Equal(server.BaseUrl & "thumb.jpg", info.Thumbnail)
            Assert.Equal("127.0.0.1", info.Host)
            Dim format = Assert.Single(info.Formats)
            Assert.Equal(server.BaseUrl & "clip.mp4", format.VideoUrl)
            Assert.Equal("mp4", format.ExtensionName)
            Assert.Equal(enumProtocolType.Protocol_HTTP, format.ProtocolType)
            ' The referer comes from the http_headers that yt-dlp reports for the format.
            Assert.Equal(server.BaseUrl & "watch.html", format.HttpHeaderReferer)
            ' CheckData adopts the single plain HTTP format as the entry's URL.
            Assert.Equal(server.BaseUrl & "clip.mp4", info.VideoUrl)
        End Using
        File.Delete(clip)
    End Sub

    <Fact>
    Public Sub GetInfo_ReportsAPageWithoutVideoAndAnUnreachableAddressInErrorMessage()
        Using server As New LocalServer()
            server.Add("/empty.html", "text/html", "<html><head><title>Nothing</title></head><body>no video here</body></html>")
            ' Nothing for the authentication list is replaced by an empty sequence inside GetInfo.
            Dim noVideo = VideoSpider.GetInfo(server.BaseUrl & "empty.html", Nothing, "")
            ' The message is the text after "ERROR: " on yt-dlp's report.
            Assert.Contains("Unsupported URL", noVideo.ErrorMessage)
            Assert.Empty(noVideo.Formats)
        End Using

        ' FreePort's port has no listener, so yt-dlp cannot fetch the page.
        Dim unreachable = VideoSpider.GetInfo($"http://127.0.0.1:{LocalServer.FreePort()}/watch", Nothing, "")
        Assert.Contains("Unable to download webpage", unreachable.ErrorMessage)
        Assert.Empty(unreachable.Formats)

        ' New Uri throws on this text, and GetInfo's catch turns that into ErrorMessage.
        Assert.NotEqual("", VideoSpider.GetInfo("not an address", Nothing, "").ErrorMessage)
    End Sub
End Class
