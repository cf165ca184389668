''' <summary>
''' Reads a video page's information by handing the address on to yt-dlp, which prints what it
''' finds as JSON ("yt-dlp -J").
''' </summary>
Public Class VideoSpider

    ''' <summary>
    ''' The page's title, duration, thumbnail and formats, checked by CheckData. A failure comes back
    ''' in ErrorMessage with no formats, never as an exception. The entry of authenticationInfos whose
    ''' Domain is the page's host (or a domain it belongs to) gives the site's user name, password and
    ''' video password; a proxy address, when given, is used for the page as well.
    ''' </summary>
    Public Shared Function GetInfo(url As String, authenticationInfos As IEnumerable(Of SpiderVideoAuthenticationInfo), proxy As String) As SpideredVideoInfo
        Dim info As New SpideredVideoInfo With {.WebpageUrl = url, .Formats = New SpideredVideoFormatItem() {}}
        Try
            Dim host = New Uri(url).Host.ToLower().Replace("www.", "")
            Dim args As New List(Of String) From {"-J", "--no-playlist"}
            If Not String.IsNullOrEmpty(proxy) Then args.AddRange({"--proxy", proxy})
            Dim auth = If(authenticationInfos, Enumerable.Empty(Of SpiderVideoAuthenticationInfo)()).FirstOrDefault(
                Function(a) a IsNot Nothing AndAlso Not String.IsNullOrEmpty(a.Domain) AndAlso
                    ("." & host).EndsWith("." & a.Domain.ToLower().Replace("www.", "")))
            If auth IsNot Nothing Then
                If Not String.IsNullOrEmpty(auth.UserName) Then args.AddRange({"--username", auth.UserName, "--password", auth.UserPassword})
                If Not String.IsNullOrEmpty(auth.Viewpassword) Then args.AddRange({"--video-password", auth.Viewpassword})
            End If
            args.Add(url)

            ' Under Mono the argument line is split like a shell line, so each argument is quoted.
            Dim start As New ProcessStartInfo("yt-dlp", String.Join(" ", args.Select(Function(a) """" & a.Replace("\", "\\").Replace("""", "\""") & """"))) With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardOutput = True, .RedirectStandardError = True,
                .StandardOutputEncoding = Encoding.UTF8, .StandardErrorEncoding = Encoding.UTF8}
            Dim output, errors As String
            Using p = Process.Start(start)
                Dim errorReading = p.StandardError.ReadToEndAsync()
                output = p.StandardOutput.ReadToEnd()
                errors = errorReading.Result
                p.WaitForExit()
            End Using
            ' When it finds nothing, yt-dlp prints "null" and ends its report with the reason, e.g.
            ' "ERROR: Unsupported URL: ...".
            Dim page As JToken = TryCast(If(String.IsNullOrWhiteSpace(output), Nothing, JToken.Parse(output)), JObject)
            If page Is Nothing Then
                Dim reason = errors.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault(Function(l) l.StartsWith("ERROR: "))
                info.ErrorMessage = If(reason Is Nothing, "No video information: " & errors.Trim(), reason.Substring(7))
                Return info
            End If
            ' A page with several videos comes back as a list; its first video is taken.
            page = If(page("entries")?.FirstOrDefault(), page)
            Dim duration = CLng(Number(page, "duration"))
            Fill(info, page, Text(page, "title"), duration)
            info.VideoID = Text(page, "id")
            info.Thumbnail = Text(page, "thumbnail")
            ' A page with one plain file has no format list; the page entry is its one format.
            Dim formats = If(TryCast(page("formats"), JArray), New JArray(page))
            info.Formats = formats.Select(Function(f) Fill(New SpideredVideoFormatItem(), f, info.Title, duration)).ToArray()
            info.CheckData()
        Catch ex As Exception
            info.ErrorMessage = ex.Message
        End Try
        Return info
    End Function

    Private Shared Function Fill(Of T As SpideredBasicVideoInfo)(item As T, json As JToken, title As String, duration As Long) As T
        item.Title = title
        item.Duration = duration
        item.FormatID = Text(json, "format_id")
        item.FormatName = Text(json, "format")
        item.FormatNote = Text(json, "format_note")
        ' IsDash reads the note: a format that holds only video or only audio says "DASH" there.
        If Text(json, "vcodec") = "none" Then
            item.FormatNote = Trim("DASH audio " & item.FormatNote)
        ElseIf Text(json, "acodec") = "none" Then
            item.FormatNote = Trim("DASH video " & item.FormatNote)
        End If
        item.ExtensionName = Text(json, "ext")
        item.Width = CInt(Number(json, "width"))
        item.Height = CInt(Number(json, "height"))
        item.FileSize = CLng(If(Number(json, "filesize") > 0, Number(json, "filesize"), Number(json, "filesize_approx")))
        item.AudioBitrate = CInt(Number(json, "abr"))
        item.VideoUrl = Text(json, "url")
        item.PlayPath = Text(json, "play_path")
        item.HttpHeaderUserAgent = Text(json("http_headers"), "User-Agent")
        item.HttpHeaderCookie = Text(json("http_headers"), "Cookie")
        item.HttpHeaderReferer = Text(json("http_headers"), "Referer")
        item.ProtocolType = ProtocolOf(Text(json, "protocol"))
        Return item
    End Function

    Private Shared Function ProtocolOf(protocol As String) As enumProtocolType
        If protocol.StartsWith("rtmp") Then Return enumProtocolType.Protocol_RTMP
        Select Case protocol
            Case "http", "https" : Return enumProtocolType.Protocol_HTTP
            Case "m3u8", "m3u8_native" : Return enumProtocolType.Protocol_HLS_M3U8
            Case "f4m" : Return enumProtocolType.Protocol_HDS_F4M
            Case "rtsp" : Return enumProtocolType.Protocol_RTSP
            Case "mms" : Return enumProtocolType.Protocol_MMS
            Case "ism" : Return enumProtocolType.Protocol_SILVERLIGHT
        End Select
        Return enumProtocolType.Protocol_UNKNOWN
    End Function

    Private Shared Function Text(json As JToken, name As String) As String
        Dim value = TryCast(TryCast(json, JObject)?(name), JValue)
        Return If(value?.Value?.ToString(), String.Empty)
    End Function

    Private Shared Function Number(json As JToken, name As String) As Double
        Dim value = TryCast(TryCast(json, JObject)?(name), JValue)
        Return If(value?.Value Is Nothing, 0, CDbl(value.Value))
    End Function
End Class
