' Models the video data gathered for a web page and chooses which stream to download.
' SpideredBasicVideoInfo describes one stream: its URL, format IDs, size, dimensions and the HTTP
' headers needed to fetch it. Format, segment and top-level info types build on it, and
' SpideredVideoInfo holds the chosen stream plus all alternative Formats and Segments. CheckData
' runs after extraction: it fills Host from WebpageUrl, swaps in the widest plain HTTP format when
' the current stream is unusable, and gathers sizes and headers from the segments.
' GetVideoQualityInfo picks a host-specific table of format-ID groups and searches Formats for the
' best match, using cached HEAD requests to size separate video and audio pairs.
Imports Zenvitor.CommUtilities
Imports System.Text
Imports System.Linq
Imports System.Net

''' <summary>
''' Result of a quality lookup: when IsDash is True, Items holds an audio stream followed by a video
''' stream; otherwise it holds one stream.
''' </summary>
Public Class SpideredVideoQualityInfo
    Public Property IsDash As Boolean = False
    Public Property Items() As SpideredBasicVideoInfo() = Nothing
End Class

''' <summary>
''' One downloadable stream, with the metadata and request headers needed to fetch it.
''' </summary>
Public Class SpideredBasicVideoInfo

    Public Property VideoID As String = String.Empty

    ''' <summary>
    ''' Starts as a time-based name, so Title has a value even if it is never assigned.
    ''' </summary>
    Private m_title = CommUtilities.Utils.GetFilenameFromTime(True, "-")

    ''' <summary>
    ''' True when Title holds a generated time-based name rather than text that was supplied.
    ''' </summary>
    Friend Property IsAutoTitle As Boolean = False

    Public Property Title As String
        Get
            Return m_title
        End Get
        Set(ByVal value As String)
            ' Invalid characters are stripped first; if nothing usable remains, a time-based name
            ' is used instead, so Title is never left empty.
            Dim filterValue = CommUtilities.Utils.RemoveInvalidChars(value)
            If String.IsNullOrEmpty(filterValue) Then
                filterValue = CommUtilities.Utils.GetFilenameFromTime(True, "-")
                Me.IsAutoTitle = True
            Else
                Me.IsAutoTitle = False
            End If
            m_title = filterValue
        End Set
    End Property

    Public Property VideoUrl As String = String.Empty

    Public Property PlayPath As String = String.Empty

    Public Property FormatName As String = String.Empty
    Public Property ExtensionName As String = String.Empty
    Public Property FormatNote As String = String.Empty
    Public Property FormatID As String = String.Empty

    ''' <summary>
    ''' CheckData compares Width to pick the widest plain HTTP format.
    ''' </summary>
    Public Property Width As Integer = 0
    Public Property Height As Integer = 0

    ''' <summary>
    ''' Summed from segments by CheckData; for DASH pairs it is overwritten with the HEAD
    ''' Content-Length, which is -1 when the server sends no length.
    ''' </summary>
    Public Property FileSize As Long = 0
    Public Property Duration As Long = 0
    ''' <summary>
    ''' Audio bitrate in kbit/s; 0 when the item has no audio or it is not known.
    ''' </summary>
    Public Property AudioBitrate As Integer = 0

    ''' <summary>
    ''' These three headers are copied up from segments by CheckData when the top-level value is
    ''' empty.
    ''' </summary>
    Public Property HttpHeaderUserAgent As String = String.Empty
    Public Property HttpHeaderCookie As String = String.Empty
    Public Property HttpHeaderReferer As String = String.Empty
    Public Property ProtocolType As enumProtocolType = enumProtocolType.Protocol_HTTP

    ''' <summary>
    ''' One-line summary, used for each format row in SpideredVideoInfo.ToString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{FormatID}, {ExtensionName}, {FormatName}, {FormatNote}, {ProtocolType}, {VideoUrl}"
    End Function
    ''' <summary>
    ''' Case-insensitive match on FormatNote, which must not be Nothing; CheckData skips these
    ''' streams when it chooses a single progressive stream.
    ''' </summary>
    Friend ReadOnly Property IsDash As Boolean
        Get
            Return FormatNote.ToLower().Contains("dash")
        End Get
    End Property
End Class

''' <summary>
''' An alternative encoding of the same video; it adds no members and serves as the element type of
''' Formats.
''' </summary>
Public Class SpideredVideoFormatItem
    Inherits SpideredBasicVideoInfo

End Class

''' <summary>
''' A piece of a video that can carry its own list of alternative formats.
''' </summary>
Public Class SpideredVideoSegmentItem
    Inherits SpideredBasicVideoInfo
    Public Property Formats() As SpideredVideoFormatItem() = Nothing

End Class

''' <summary>
''' Top-level extraction result: the inherited fields describe the currently chosen stream,
''' alongside page data, all Formats and any Segments.
''' </summary>
Public Class SpideredVideoInfo
    Inherits SpideredVideoSegmentItem

    Public Property WebpageUrl As String = String.Empty
    Public Property ErrorMessage As String = String.Empty
    Public Property Host As String = String.Empty


    Public Property Thumbnail As String = String.Empty
    Public Property SuggestedName As String = String.Empty
    ''' <summary>
    ''' When every segment reports a size, CheckData stores the total in FileSize.
    ''' </summary>
    Public Property Segments() As SpideredVideoSegmentItem() = Nothing


    ''' <summary>
    ''' Multi-line dump for inspection; the ",-10" alignment pads each label to 10 characters so the
    ''' values line up.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim output As New StringBuilder
        output.AppendLine($"********* SpideredVideoInfo ***********")
        output.AppendLine($"{"VideoID",-10}: {Me.VideoID}")
        output.AppendLine($"{"WebpageUrl",-10}: {Me.WebpageUrl}")
        output.AppendLine($"{"Title",-10}: {Me.Title}")
        output.AppendLine($"{"VideoUrl",-10}: {Me.VideoUrl}")
        output.AppendLine($"{"FormatID",-10}: {Me.FormatID}")
        output.AppendLine($"{"FormatName",-10}: {Me.FormatName}")
        output.AppendLine($"{"FormatNote",-10}: {Me.FormatNote}")
        output.AppendLine($"{"Duration",-10}: {Me.Duration}")
        output.AppendLine($"{"FileSize",-10}: {Me.FileSize}")
        output.AppendLine($"{"Thumbnail",-10}: {Me.Thumbnail}")
        output.AppendLine($"{"UserAgent",-10}: {Me.HttpHeaderUserAgent}")
        output.AppendLine($"{"Cookie",-10}: {Me.HttpHeaderCookie}")
        output.AppendLine($"{"Referer",-10}: {Me.HttpHeaderReferer}")

        If Not Me.Formats Is Nothing Then
            output.AppendLine($"{"Formats",-10}: {Me.Formats.Count}")
            For Each info In Me.Formats
                output.AppendLine($"{"",-10} {info}")
            Next
        Else
            output.AppendLine($"{"Formats",-10}: {0}")
        End If

        If Not Me.Segments Is Nothing Then
            output.AppendLine($"{"Segments",-10}: {Me.Segments.Count}")
            For Each seg In Segments
                output.AppendLine($"{"",-10}{seg}")
            Next
        Else
            output.AppendLine($"{"Segments",-10}: {0}")
        End If
        ' AppendLine(vbCrLf) writes vbCrLf plus its own line break, leaving a blank line after the
        ' dump.
        output.AppendLine(vbCrLf)
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Copies every public property of source's runtime type onto the same-named property here,
    ''' skipping values whose text is empty. Numbers always copy, even 0, because "0" is not
    ''' empty. Values on both sides must be non-Nothing, since ToString is called on each.
    ''' </summary>
    Friend Sub CopyFrom(source As SpideredBasicVideoInfo)
        For Each p As System.Reflection.PropertyInfo In source.GetType.GetProperties
            ' Me's runtime type derives from SpideredBasicVideoInfo, so each public property of a
            ' format item has a same-named property here; Title goes through its setter, so
            ' IsAutoTitle is recomputed, and because a source Title is never empty it always
            ' replaces this Title.
            Dim t As System.Reflection.PropertyInfo = Me.GetType().GetProperty(p.Name)
            Dim currentValue As String = t.GetValue(Me, Nothing).ToString()
            If Not String.IsNullOrEmpty(p.GetValue(source, Nothing).ToString()) Then
                t.SetValue(Me, p.GetValue(source, Nothing), Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The whole body sits inside a Try that swallows exceptions, so an unparsable WebpageUrl stops
    ''' every later step and leaves Host empty.
    ''' </summary>
    Friend Sub CheckData()
        Try

            Me.Host = New Uri(Me.WebpageUrl).Host.ToLower().Replace("www.", "")

            ' A replacement stream is chosen only when the current one is not plain HTTP or has no
            ' URL.
            If ProtocolType <> enumProtocolType.Protocol_HTTP OrElse String.IsNullOrEmpty(Me.VideoUrl) Then
                Dim info As SpideredVideoFormatItem = Nothing
                If Formats IsNot Nothing Then
                    ' Only HTTP, non-DASH formats qualify. Because of ">=" and a start of 0, a
                    ' width-0 format can still be chosen, and on equal widths the later one wins:
                    ' widths 640, 1280, 1280 select the third.
                    Dim max As Integer = 0
                    For Each f As SpideredVideoFormatItem In Me.Formats
                        If f.ProtocolType = enumProtocolType.Protocol_HTTP AndAlso Not f.IsDash AndAlso f.Width >= max Then
                            info = f
                            max = f.Width
                        End If
                    Next
                End If
                If Not info Is Nothing Then
                    ' Overwrites this object's fields with every non-empty value of the chosen
                    ' format, so VideoUrl, FormatID and ProtocolType now describe that format.
                    CopyFrom(info)
                End If

            End If

            ' The total is kept only if every segment has a positive size: sizes 100 and 200 give
            ' 300, while 100 and 0 leave FileSize unchanged. Each empty header is filled from the
            ' first segment that has one.
            If Segments IsNot Nothing Then
                Dim size As Long = 0
                Dim allSized = True
                For Each s In Segments
                    If s.FileSize > 0 Then
                        size = size + s.FileSize
                    Else
                        allSized = False
                    End If
                    If String.IsNullOrEmpty(Me.HttpHeaderCookie) AndAlso Not String.IsNullOrEmpty(s.HttpHeaderCookie) Then
                        Me.HttpHeaderCookie = s.HttpHeaderCookie
                    End If
                    If String.IsNullOrEmpty(Me.HttpHeaderReferer) AndAlso Not String.IsNullOrEmpty(s.HttpHeaderReferer) Then
                        Me.HttpHeaderReferer = s.HttpHeaderReferer
                    End If
                    If String.IsNullOrEmpty(Me.HttpHeaderUserAgent) AndAlso Not String.IsNullOrEmpty(s.HttpHeaderUserAgent) Then
                        Me.HttpHeaderUserAgent = s.HttpHeaderUserAgent
                    End If

                Next
                If allSized Then
                    Me.FileSize = size
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Tables are chosen by Host; an unrecognized host leaves qualities as Nothing, and the lookup
    ''' then returns Nothing. Each table holds six groups whose positions must match
    ''' enumVideoQuality's integer values, because the search indexes Tags by those values. Earlier
    ''' entries in a group take priority.
    ''' </summary>
    Public Function GetVideoQualityInfo(VideoQuality As enumVideoQuality) As SpideredVideoQualityInfo
        Dim qualities As Array() = Nothing
        Select Case Me.Host
            Case "youtube.com", "youtu.be"

                Dim q4K As String() = New String() {"85", "84", "83", "82"}
                ' "video|audio" entries describe separately stored streams: the first matching ID
                ' before "|" is the video and the first matching ID after it is the audio, e.g.
                ' "266|141,140,139".
                Dim q1080 As String() = New String() {"38", "266|141,140,139", "315,313,272|172,171", "264|141,140,139", "308,271|172,171"}
                Dim q720 As String() = New String() {"37", "137,299|141,140,139", "46", "170,248,303|172,171", "22", "136,298|141,140,139", "45", "169,247,302|172,171"}
                Dim qOther As String() = New String() {"59", "78", "18", "35", "34", "6", "5", "44", "43"}
                Dim qLow As String() = New String() {"6", "5", "36", "17", "3"}
                ' Audio-only IDs come first, followed by the progressive IDs from qOther and qLow;
                ' Union drops the repeated "6" and "5" and keeps first-occurrence order.
                Dim qAudio As String() = (New String() {"141", "172", "140", "171", "251", "250", "139", "249"}).Union(qOther).Union(qLow).ToArray
                qualities = New Array() {q4K, q1080, q720, qOther, qLow, qAudio}

            Case "dailymotion.com", "dai.ly"

                ' A group holding only an empty tag never matches, because empty tags are skipped,
                ' so the search moves on to the next group.
                Dim q1080 As String() = New String() {""}
                Dim q720 As String() = New String() {""}
                Dim qHD As String() = New String() {"hd1080", "hd", "hd720", "http-1080", "http-720"}
                Dim qSD As String() = New String() {"hq", "standard", "http-480", "http-380"}
                Dim qLow As String() = New String() {"ld", "http-240"}
                Dim qAudio As String() = qSD.Union(qLow).Union(qHD).ToArray
                qualities = New Array() {q1080, q720, qHD, qSD, qLow, qAudio}

            Case "vimeo.com"
                Dim q1080 As String() = New String() {""}
                Dim q720 As String() = New String() {""}
                Dim qHD As String() = New String() {"h264-hd", "hd", "http-1080p", "http-720p"}
                Dim qSD As String() = New String() {"h264-sd", "sd", "http-540p", "http-360p"}
                Dim qLow As String() = New String() {"h264-mobile", "mobile", "other", "http-270p"}
                Dim qAudio As String() = qSD.Union(qLow).Union(qHD).ToArray

                qualities = New Array() {q1080, q720, qHD, qSD, qLow, qAudio}

            Case "vevo.com"
                Dim q1080 As String() = New String() {""}
                Dim q720 As String() = New String() {""}
                Dim qHD As String() = New String() {"SMIL_4392", "SMIL_3328", "SMIL_2528", "6029", "4895", "3814", "High", "http-akamai-High", "http-amazon-High"}
                Dim qSD As String() = New String() {"SMIL_1728", "SMIL_1328", "SMIL_864", "SMIL_564", "Med", "3080", "1645", "1113", "766", "605", "http-akamai-Med", "http-amazon-Med"}
                Dim qLow As String() = New String() {"Low", "398", "225", "http-akamai-Low", "http-amazon-Low"}
                Dim qAudio As String() = qSD.Union(qLow).Union(qHD).ToArray
                qualities = New Array() {q1080, q720, qHD, qSD, qLow, qAudio}

        End Select

        Return GetVideoQualityInfoWithTags(VideoQuality, qualities)
    End Function

    ''' <summary>
    ''' First pass: searches each group from the requested quality through QUALITY_AUDIO and returns
    ''' on the first match. Formats must not be Nothing once a non-empty tag is reached. If nothing
    ''' matches, a single recursive pass tries the fallback order.
    ''' </summary>
    Private Function GetVideoQualityInfoWithTags(VideoQuality As enumVideoQuality, Tags As Array(), Optional Qualities As List(Of enumVideoQuality) = Nothing, Optional isRecursion As Boolean = False) As SpideredVideoQualityInfo
        If Tags Is Nothing Then
            Return Nothing
        End If
        Dim result As New SpideredVideoQualityInfo()

        If Qualities Is Nothing Then
            Qualities = New List(Of enumVideoQuality)

            ' Builds the search order in increasing enum value, from the requested group up to and
            ' including QUALITY_AUDIO.
            For i As Integer = VideoQuality To enumVideoQuality.QUALITY_AUDIO
                Qualities.Add(CType(i, enumVideoQuality))
            Next
        End If

        For Each qu As enumVideoQuality In Qualities
            ' Tags is typed Array(), so each group is cast back to String() before its tags are
            ' read.
            Dim tagGroup = CType(Tags(qu), String())
            For Each Tag As String In tagGroup
                ' for separated 1080p format
                If Tag.Contains("|") Then
                    ' "315,313,272|172,171" splits into video {"315","313","272"} and audio
                    ' {"172","171"}.
                    Dim videoTags = Tag.Split("|"c)(0).Split(","c)
                    Dim audioTags = Tag.Split("|"c)(1).Split(","c)

                    Dim videoFormat As SpideredBasicVideoInfo = Nothing
                    Dim audioFormat As SpideredBasicVideoInfo = Nothing
                    For Each videoTag As String In videoTags
                        ' Once a match is found, later IDs are ignored, so the leftmost available
                        ' ID wins.
                        If videoFormat Is Nothing Then
                            videoFormat = Me.Formats.FirstOrDefault(Function(x) x.FormatID = videoTag)
                        End If
                    Next
                    For Each audioTag As String In audioTags
                        If audioFormat Is Nothing Then
                            audioFormat = Me.Formats.FirstOrDefault(Function(x) x.FormatID = audioTag)
                        End If
                    Next

                    If videoFormat IsNot Nothing AndAlso audioFormat IsNot Nothing Then
                        ' EasyHttp.Head caches by URL, so repeated lookups send no new request. A
                        ' Nothing response means the HEAD failed, and Continue For moves on to the
                        ' next tag in the same group.
                        Dim videoHead = EasyHttp.Head(videoFormat.VideoUrl)
                        If videoHead Is Nothing Then
                            Continue For
                        End If
                        videoFormat.FileSize = videoHead.ContentLength
                        Dim audioHead = EasyHttp.Head(audioFormat.VideoUrl)
                        If audioHead Is Nothing Then
                            Continue For
                        End If
                        audioFormat.FileSize = audioHead.ContentLength
                        result.IsDash = True
                        ' Audio comes first and video second in Items.
                        result.Items = New SpideredBasicVideoInfo() {audioFormat, videoFormat}
                        Return result
                    End If

                ElseIf Not String.IsNullOrEmpty(Tag) Then
                    ' A plain tag may list comma-separated alternatives; the first ID found in
                    ' Formats is returned as a single stream.
                    Dim alternatives As String() = Tag.Split(","c)
                    For Each tagItem As String In alternatives
                        Dim format = Me.Formats.FirstOrDefault(Function(x) x.FormatID = tagItem)
                        If Not format Is Nothing Then
                            result.Items = New SpideredBasicVideoInfo() {format}
                            Return result
                        End If
                    Next
                End If

            Next
        Next

        ' The recursive pass sets isRecursion, which limits the search to two passes and returns
        ' Nothing if neither finds a match.
        If isRecursion Then
            Return Nothing
        End If

        ' Fallback order is the groups after the requested one up to QUALITY_OTHER, then
        ' earlier groups back to Quality_4K, never the 3D group at 0. Index 2 gives 3, 1.
        Dim downList As New List(Of enumVideoQuality)
        For i As Integer = VideoQuality To enumVideoQuality.QUALITY_OTHER
            If Not downList.Contains(i) AndAlso i <> VideoQuality Then
                downList.Add(i)
            End If
        Next
        ' Groups after the requested one were already searched in the first pass, so only the
        ' earlier groups can produce a new match here.
        For i As Integer = VideoQuality To enumVideoQuality.Quality_4K Step -1
            If Not downList.Contains(i) AndAlso i <> VideoQuality Then
                downList.Add(i)
            End If
        Next
        ' The first argument has no effect here, because Qualities is supplied and isRecursion
        ' skips this fallback block.
        Return GetVideoQualityInfoWithTags(enumVideoQuality.Quality_4K, Tags, downList, True)
    End Function
End Class
