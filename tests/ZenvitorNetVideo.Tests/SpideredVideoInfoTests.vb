''' <summary>
''' SpideredVideoInfo: quality selection, CheckData and the rules they rest on.
''' </summary>
Public Class SpideredVideoInfoTests

    ''' <summary>
    ''' Builds a format with only the fields that selection and CheckData read here; every other
    ''' property keeps the default of a new SpideredVideoFormatItem, so FileSize starts at 0.
    ''' </summary>
    Private Shared Function Fmt(id As String, Optional url As String = "", Optional width As Integer = 0, Optional note As String = "",
                                   Optional protocol As enumProtocolType = enumProtocolType.Protocol_HTTP) As SpideredVideoFormatItem
        Return New SpideredVideoFormatItem With {.FormatID = id, .VideoUrl = url, .Width = width, .FormatNote = note, .ProtocolType = protocol}
    End Function

    ''' <summary>
    ''' A YouTube entry holding the given formats, checked so that Host is set.
    ''' </summary>
    Private Shared Function YouTube(ParamArray formats As SpideredVideoFormatItem()) As SpideredVideoInfo
        Dim info As New SpideredVideoInfo With {.WebpageUrl = "https://www.youtube.com/watch?v=abc", .VideoUrl = "http://127.0.0.1/main", .Formats = formats}
        info.CheckData()
        Return info
    End Function

    <Fact>
    Public Sub GetVideoQualityInfo_PicksTheQualityFallsBackAndPairsASplitTag()
        Using server As New LocalServer()
            ' New Byte(999) {} holds 1000 bytes because the bound is inclusive, and the server
            ' sends that length as Content-Length; 140 likewise gets 100 bytes.
            server.Add("/137", "video/mp4", New Byte(999) {})
            server.Add("/140", "audio/mp4", New Byte(99) {})
            ' Only 137 and 140 point at the server; 18 and 22 have no URL and are picked by tag
            ' alone.
            Dim info = YouTube(Fmt("18"), Fmt("22"), Fmt("137", server.BaseUrl & "137", 1920, "DASH video"), Fmt("140", server.BaseUrl & "140", 0, "DASH audio"))

            ' The HD group's split tag "137,299|141,140,139" comes before 22: one video and one audio.
            Dim hd = info.GetVideoQualityInfo(enumVideoQuality.Quality_HD)
            Assert.True(hd.IsDash)
            ' Audio comes before video in Items, although 137 precedes 140 in Formats.
            Assert.Equal({"140", "137"}, hd.Items.Select(Function(x) x.FormatID))
            ' The sizes are expected to equal the served lengths, since both formats started with
            ' a FileSize of 0.
            Assert.Equal({100L, 1000L}, hd.Items.Select(Function(x) x.FileSize))

            Dim sd = info.GetVideoQualityInfo(enumVideoQuality.Quality_SD)
            Assert.False(sd.IsDash)
            ' With 18 present, SD gives one plain format and no split pair.
            Assert.Equal("18", Assert.Single(sd.Items).FormatID)

            ' Nothing in the 4K group or below it but 22 and the split pair: 4K falls to the HD group.
            Assert.Equal("22", Assert.Single(YouTube(Fmt("22")).GetVideoQualityInfo(enumVideoQuality.Quality_4K).Items).FormatID)
        End Using

        ' A host without tag tables gives nothing.
        Dim other As New SpideredVideoInfo With {.WebpageUrl = "http://127.0.0.1/page", .Formats = {Fmt("22")}}
        other.CheckData()
        ' The result is Nothing rather than an empty list.
        Assert.Null(other.GetVideoQualityInfo(enumVideoQuality.Quality_HD))
    End Sub

    <Fact>
    Public Sub GetVideoQualityInfo_FallsBackToTheNearestBetterGroupButNeverTo3D()
        ' Requesting audio: nothing there, so groups 4, 3, 2, 1 are tried, HD (22) before 4K (38).
        Assert.Equal("22", Assert.Single(YouTube(Fmt("38"), Fmt("22"), Fmt("85")).GetVideoQualityInfo(enumVideoQuality.Quality_Audio).Items).FormatID)
        ' With 22 gone, the fallback reaches the 4K group and takes 38.
        Assert.Equal("38", Assert.Single(YouTube(Fmt("38"), Fmt("85")).GetVideoQualityInfo(enumVideoQuality.Quality_Audio).Items).FormatID)
        ' Format 85 alone gives Nothing, so the fallback never reaches the group that holds 85.
        Assert.Null(YouTube(Fmt("85")).GetVideoQualityInfo(enumVideoQuality.Quality_Audio))
        ' The downloaders' names are the same groups.
        Assert.Equal("38", Assert.Single(YouTube(Fmt("38"), Fmt("22")).GetVideoQualityInfo(enumVideoQuality.UHD).Items).FormatID)
    End Sub

    <Fact>
    Public Sub GetVideoQualityInfo_SplitTagTakesTheFirstPresentAlternativesAndSkipsAFailedHead()
        Using server As New LocalServer()
            ' 30 bytes of video and 10 bytes of audio; 272 is in Formats but not served, and this
            ' is never noticed because 313 is found first.
            server.Add("/313", "video/webm", New Byte(29) {})
            server.Add("/171", "audio/webm", New Byte(9) {})
            server.Add("/140", "audio/mp4", New Byte(9) {})
            ' 266 cannot be reached (404), so "266|141,140,139" is skipped for "315,313,272|172,171".
            Dim info = YouTube(Fmt("266", server.BaseUrl & "266"), Fmt("140", server.BaseUrl & "140"),
                               Fmt("272", server.BaseUrl & "272"), Fmt("313", server.BaseUrl & "313"), Fmt("171", server.BaseUrl & "171"))
            ' 315 is not among the formats, so 313 is the first present video alternative; 172 is
            ' absent, so 171 is its audio.
            Dim result = info.GetVideoQualityInfo(enumVideoQuality.Quality_4K)
            Assert.True(result.IsDash)
            Assert.Equal({"171", "313"}, result.Items.Select(Function(x) x.FormatID))
        End Using
    End Sub

    <Fact>
    Public Sub CheckData_SetsHostAdoptsTheWidestPlainHttpFormatAndSumsSegments()
        ' b is DASH and c is RTMP, so both are passed over despite their width of 1920; d and e
        ' tie at 1280.
        Dim info As New SpideredVideoInfo With {
            .WebpageUrl = "http://www.Example.com/watch?v=1",
            .Formats = {Fmt("a", "http://a", 640), Fmt("b", "http://b", 1920, "DASH video"), Fmt("c", "rtmp://c", 1920, "", enumProtocolType.Protocol_RTMP),
                        Fmt("d", "http://d", 1280), Fmt("e", "http://e", 1280)},
            .Segments = {New SpideredVideoSegmentItem With {.FileSize = 100}, New SpideredVideoSegmentItem With {.FileSize = 200, .HttpHeaderReferer = "http://ref"},
                         New SpideredVideoSegmentItem With {.FileSize = 300}}}
        info.CheckData()
        Assert.Equal("example.com", info.Host)
        Assert.Equal("http://e", info.VideoUrl)
        ' Of the two 1280-wide formats, the later one, e, is adopted.
        Assert.Equal("e", info.FormatID)
        ' 100 + 200 + 300 = 600, the sum of the segment sizes.
        Assert.Equal(600L, info.FileSize)
        ' The referer comes from the one segment that has one.
        Assert.Equal("http://ref", info.HttpHeaderReferer)

        ' One segment without a size leaves FileSize as it was; a plain HTTP entry keeps its URL.
        Dim unsized As New SpideredVideoInfo With {.WebpageUrl = "http://example.com/", .VideoUrl = "http://main", .FileSize = 7, .Formats = {Fmt("a", "http://a", 640)},
            .Segments = {New SpideredVideoSegmentItem With {.FileSize = 100}, New SpideredVideoSegmentItem}}
        unsized.CheckData()
        Assert.Equal("http://main", unsized.VideoUrl)
        ' The second segment's FileSize is 0, so the sum is dropped and 7 stays.
        Assert.Equal(7L, unsized.FileSize)
    End Sub

    <Fact>
    Public Sub CheckData_CopyFromSkipsEmptyTextButCopiesNumbers()
        Dim info As New SpideredVideoInfo With {.WebpageUrl = "http://example.com/", .FormatNote = "main note", .HttpHeaderUserAgent = "agent", .FileSize = 5,
            .ProtocolType = enumProtocolType.Protocol_HLS_M3U8, .VideoUrl = "http://main.m3u8", .Formats = {Fmt("f", "http://f", 320)}}
        info.Formats(0).AudioBitrate = 128
        info.CheckData()
        Assert.Equal("http://f", info.VideoUrl)
        Assert.Equal(enumProtocolType.Protocol_HTTP, info.ProtocolType)
        Assert.Equal(128, info.AudioBitrate)
        ' f's empty note and user agent do not overwrite the entry's text, while its numbers do:
        ' AudioBitrate becomes 128 and FileSize goes from 5 to 0.
        Assert.Equal("main note", info.FormatNote)
        Assert.Equal("agent", info.HttpHeaderUserAgent)
        Assert.Equal(0L, info.FileSize)
    End Sub

    <Fact>
    Public Sub Title_DropsInvalidCharactersAndFallsBackToAName()
        Dim item As New SpideredBasicVideoInfo()
        ' A new item with no title gets an automatic one shaped as 8 digits, a dash and 6 digits.
        Assert.Matches("^\d{8}-\d{6}$", item.Title)
        item.Title = " My <Clip>: part 1? "
        ' The characters <, >, : and ? are dropped and the outer spaces trimmed.
        Assert.Equal("My Clip part 1", item.Title)
        Assert.False(item.IsAutoTitle)
        item.Title = "<>|"
        ' A title that is empty after dropping characters falls back to the automatic form.
        Assert.Matches("^\d{8}-\d{6}$", item.Title)
        Assert.True(item.IsAutoTitle)
    End Sub
End Class
