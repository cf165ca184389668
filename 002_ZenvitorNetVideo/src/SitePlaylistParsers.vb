' Four parsers behind VideoPlaylistParserInterface turn a site's playlist into a PlaylistVideoInfo
' whose Items are string dictionaries holding "id", "url" and the keys named by Columns.
' IsPlaylist judges the address alone, and GetList fetches the data, walks its entries with
' GetJsonValue and gathers them in a dictionary keyed by item id. The data comes from cached page
' HTML, a site JSON address or VideoHelper.GetOutput. Every item lands on one page, so the counts
' equal the item count, and the page argument is only echoed back into CurrentPage. Any failure
' comes back as ErrorMessage, never as an exception.
Imports Newtonsoft.Json.Linq

''' <summary>
''' Parse Vevo Official Website
''' </summary>
Class VevoPlaylistParser
    Implements VideoPlaylistParserInterface
    Function IsPlaylist(uri As Uri) As Boolean Implements VideoPlaylistParserInterface.IsPlaylist
        ' Only the path is tested, so host and query play no part; "/watch/playlist/abc" and
        ' "/watch/playlists" both pass.
        If uri.AbsolutePath.StartsWith("/watch/playlist") Then
            Return True
        End If
        Return False
    End Function



    Public ReadOnly Property Columns() As String() Implements VideoPlaylistParserInterface.Columns
        Get
            ' These names are the item keys GetList fills besides "id" and "url", so the two must
            ' stay in step.
            Return New String() {"title", "duration", "artist", "date"}
        End Get
    End Property

    Public Function GetList(webpageUrl As String, page As Integer) As PlaylistVideoInfo Implements VideoPlaylistParserInterface.GetList
        Dim ret As New PlaylistVideoInfo
        Try
            Dim html As String = XWebClient.GetHtmlFromCache(webpageUrl)
            If Not String.IsNullOrEmpty(html) Then
                ' The greedy ".*" makes the capture run to the last closing brace the match can
                ' reach; text that then fails to parse ends in the Catch below as ErrorMessage.
                Dim storeJson = Zenvitor.CommUtilities.Utils.RegexGetGroup(html, "window.__INITIAL_STORE__\s+=\s+(\{.*\})", 1, True)
                If String.IsNullOrEmpty(storeJson) Then
                    ret.ErrorMessage = "Invalid Playlist URL"
                    Return ret
                End If
                Dim json As JObject = JObject.Parse(storeJson)
                If json IsNot Nothing AndAlso json("default") IsNot Nothing AndAlso json("default")("videos") IsNot Nothing Then
                    Dim entries As JToken = json("default")("videos")

                    Dim itemsById As New Dictionary(Of String, Dictionary(Of String, String))
                    For Each e As JToken In entries
                        ' Each entry under "videos" is taken as a named member, and First steps
                        ' from it to the value object that holds the fields read below.
                        e = e.First
                        ' The isrc is the default id and builds a Vevo watch address; a non-empty
                        ' youTubeId replaces both the id and the address.
                        Dim id = GetJsonValue(e, "isrc", True)
                        Dim url = String.Format("http://www.vevo.com/watch/{0}", id)
                        Dim youTubeId = GetJsonValue(e, "youTubeId", True)
                        If Not String.IsNullOrEmpty(youTubeId) Then
                            id = youTubeId
                            url = String.Format("http://www.youtube.com/watch?v={0}", youTubeId)
                        End If
                        Dim title = GetJsonValue(e, "title", True)
                        Dim dateText = GetJsonValue(e, "releaseDate", True)
                        Dim duration = GetJsonValue(e, "duration", True)
                        Dim artistName = GetJsonValue(e, "artistName", True)
                        Dim durationText = duration
                        ' A numeric duration such as "215" is passed to
                        ' FormatTimeFromSecond2String as seconds; anything else is shown
                        ' unchanged.
                        If IsNumeric(duration) Then
                            durationText = Zenvitor.CommUtilities.Utils.FormatTimeFromSecond2String(duration, True)
                        End If
                        Dim releaseDate As DateTime
                        ' A parseable date is rewritten in the current culture's default DateTime
                        ' format; otherwise the raw text is kept.
                        If DateTime.TryParse(dateText, releaseDate) Then
                            dateText = releaseDate.ToString
                        End If
                        ' Dictionary.Add throws on a repeated id, such as two entries with the
                        ' same youTubeId; the Catch then turns the whole list into an error.
                        itemsById.Add(id, New Dictionary(Of String, String) From {{"id", id}, {"url", url}, {"title", title}, {"duration", durationText}, {"artist", artistName}, {"date", dateText}})

                    Next
                    ' Nothing is paged, so the per-page and total counts are the same.
                    ret.CountPerPage = itemsById.Count
                    ret.TotalCount = itemsById.Count
                    ret.Title = Utils.GetTitleFromHtml(html)
                    ret.CurrentPage = page
                    ret.Items = itemsById.Values.ToArray
                Else
                    ret.ErrorMessage = "Invalid Playlist URL"
                End If
            Else
                ret.ErrorMessage = "Invalid Playlist URL"
            End If
        Catch ex As Exception
            ret.ErrorMessage = ex.Message
        End Try
        Return ret
    End Function
End Class

Class TudouPlaylistParser
    Implements VideoPlaylistParserInterface
    Function IsPlaylist(uri As Uri) As Boolean Implements VideoPlaylistParserInterface.IsPlaylist
        Return Not String.IsNullOrEmpty(getPlaylistID(uri))
    End Function

    Private Function getPlaylistID(uri As Uri) As String
        ' Group 2 is the run of word characters after "/albumplay/"; "/albumplay/abc_12.html"
        ' gives "abc_12" because "." ends the run, and any other path gives empty.
        Return Zenvitor.CommUtilities.Utils.RegexGetGroup(uri.AbsolutePath, "/\b(albumplay)\b/(\w+)", 2, True)
    End Function

    Public ReadOnly Property Columns() As String() Implements VideoPlaylistParserInterface.Columns
        Get
            Return New String() {"title", "duration"}
        End Get
    End Property

    Public Function GetList(webpageUrl As String, page As Integer) As PlaylistVideoInfo Implements VideoPlaylistParserInterface.GetList
        Dim ret As New PlaylistVideoInfo
        Try
            Dim id As String = getPlaylistID(New Uri(webpageUrl))
            ' The playlist code is sent to the site's JSON list address, and the page itself is
            ' never downloaded.
            Dim json As JObject = JObject.Parse(XWebClient.GetHtmlFromCache(String.Format("http://www.tudou.com/tvp/alist.action?acode={0}", id)))
            If json IsNot Nothing AndAlso json("items") IsNot Nothing Then
                Dim entries As JToken = json("items")
                Dim itemsById As New Dictionary(Of String, Dictionary(Of String, String))
                For Each e As JToken In entries
                    Dim code = GetJsonValue(e, "icode", True)
                    Dim url = String.Format("http://www.tudou.com/programs/view/{0}", code)
                    Dim title = GetJsonValue(e, "kw", True)
                    Dim duration = GetJsonValue(e, "time", True)
                    ' A repeated "icode" makes Add throw, and the whole list becomes an error.
                    itemsById.Add(code, New Dictionary(Of String, String) From {{"id", code}, {"url", url}, {"title", title}, {"duration", duration}})

                Next
                ret.CountPerPage = itemsById.Count
                ret.TotalCount = itemsById.Count
                ret.CurrentPage = page
                ret.Items = itemsById.Values.ToArray
                ' The response read here carries no list title, so the first item's title stands
                ' in, and an empty list keeps Title unset.
                If ret.Items IsNot Nothing AndAlso ret.Items.Length > 0 Then
                    ret.Title = ret.Items(0)("title")
                End If
            Else
                ret.ErrorMessage = "Invalid Playlist URL"
            End If
        Catch ex As Exception
            ret.ErrorMessage = ex.Message
        End Try
        Return ret
    End Function
End Class

Class LeTVPlaylistParser
    Implements VideoPlaylistParserInterface
    Public ReadOnly Property Columns() As String() Implements VideoPlaylistParserInterface.Columns
        Get
            Return New String() {"title", "duration"}
        End Get
    End Property

    Public Function GetList(webpageUrl As String, page As Integer) As PlaylistVideoInfo Implements VideoPlaylistParserInterface.GetList
        Dim ret As New PlaylistVideoInfo
        Try
            ' The text returned for the page is parsed as JSON, and its "entries" array gives the
            ' items; a non-JSON result lands in the Catch.
            Dim json As JObject = JObject.Parse(VideoHelper.GetOutput(webpageUrl, ""))
            If json IsNot Nothing AndAlso json("entries") IsNot Nothing Then
                Dim itemsById As New Dictionary(Of String, Dictionary(Of String, String))
                Dim entries As JToken = json("entries")
                For Each e As JToken In entries
                    Dim id = GetJsonValue(e, "id", True)
                    Dim url = String.Format("http://www.le.com/ptv/vplay/{0}.html", id)
                    Dim title = GetJsonValue(e, "title", True)
                    Dim duration = GetJsonValue(e, "duration", True)
                    ' Each item's address is rebuilt from its id in the single-video form that
                    ' IsPlaylist below rejects.
                    itemsById.Add(id, New Dictionary(Of String, String) From {{"id", id}, {"url", url}, {"title", title}, {"duration", duration}})
                Next
                ret.CountPerPage = itemsById.Count
                ret.TotalCount = itemsById.Count
                ret.CurrentPage = page
                ret.Items = itemsById.Values.ToArray
                If ret.Items IsNot Nothing AndAlso ret.Items.Length > 0 Then
                    ret.Title = ret.Items(0)("title")
                End If
            Else
                ret.ErrorMessage = "Invalid Playlist URL"
            End If
        Catch ex As Exception
            ret.ErrorMessage = ex.Message
        End Try
        Return ret
    End Function

    Public Function IsPlaylist(uri As Uri) As Boolean Implements VideoPlaylistParserInterface.IsPlaylist
        ' Every address is taken as a playlist except a single-video "/ptv/vplay/" path.
        If uri.AbsolutePath.Contains("/ptv/vplay/") Then
            Return False
        End If
        Return True
    End Function

    Private Function getPlaylistID(uri As Uri) As String
        Return Zenvitor.CommUtilities.Utils.RegexGetGroup(uri.AbsolutePath, "/\b(albumplay)\b/(\w+)", 2, True)
    End Function
End Class


Class LyndaPlaylistParser
    Implements VideoPlaylistParserInterface
    Public Function IsPlaylist(uri As Uri) As Boolean Implements VideoPlaylistParserInterface.IsPlaylist
        Return Not String.IsNullOrEmpty(getCourseID(uri.ToString))
    End Function

    Public ReadOnly Property Columns() As String() Implements VideoPlaylistParserInterface.Columns
        Get
            Return New String() {"title", "duration", "date", "locked"}
        End Get
    End Property

    Public Shared Function getCourseID(ByVal url As String) As String
        Return Zenvitor.CommUtilities.Utils.RegexGetGroup(url, "lynda.com/[^/]+/[^/]+/(\d+)-\d.html", 1, True)
    End Function

    Private Shared Function getCoursePath(ByVal url As String) As String
        Return Zenvitor.CommUtilities.Utils.RegexGetGroup(url, "(http.*lynda.com/[^/]+/[^/]+/\d+)-\d.html", 1, True)
    End Function


    Public Function GetList(ByVal webpageUrl As String, ByVal page As Integer) As PlaylistVideoInfo Implements VideoPlaylistParserInterface.GetList
        Dim plVideoInfo As New PlaylistVideoInfo()
        Try
            Dim id As String = getCourseID(webpageUrl)
            ' The "_" value joins the current year, month, day, hour, minute and second without
            ' padding, so the requested address changes from one second to the next.
            Dim json = XWebClient.GetHtmlFromCache(String.Format("http://www.lynda.com/ajax/player?courseId={0}&type=course&_={1}", id, String.Format("{0}{1}{2}{3}{4}{5}", Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)))
            If Not String.IsNullOrEmpty(json) Then
                Dim jsonObj = JObject.Parse(json)
                If jsonObj IsNot Nothing AndAlso jsonObj("Chapters") IsNot Nothing Then
                    Dim chapters As JToken = jsonObj("Chapters")
                    Dim itemsById As New Dictionary(Of String, Dictionary(Of String, String))
                    ' Videos from all chapters go into one flat list in chapter order, and a
                    ' chapter with no "Videos" adds nothing.
                    For Each chapter As JToken In chapters
                        Dim chapterTitle = GetJsonValue(chapter, "Title", True)
                        Dim chapterCourseId = GetJsonValue(chapter, "CourseId", True)
                        Dim coursePath = getCoursePath(webpageUrl)
                        Dim videos = chapter("Videos")
                        If videos IsNot Nothing Then
                            For Each video As JToken In videos
                                Dim videoId = GetJsonValue(video, "ID", True)
                                Dim url = String.Format("{0}/{1}-4.html", coursePath, videoId)
                                ' The chapter title is prefixed, as in "Intro - Welcome", so
                                ' videos with the same title in different chapters stay apart.
                                Dim title = String.Format("{0} - {1}", chapterTitle, GetJsonValue(video, "Title", True))
                                Dim dateText = GetJsonValue(video, "DateReleasedUtc", True)
                                Dim durationSrc = GetJsonValue(video, "DurationInSeconds", True)
                                ' Only a "HasAccess" reading "true" in any case leaves the video
                                ' unlocked; "false" or an empty value marks it locked.
                                Dim locked = GetJsonValue(video, "HasAccess", True).ToString.ToLower <> "true"
                                Dim duration = durationSrc
                                If IsNumeric(durationSrc) Then
                                    duration = Zenvitor.CommUtilities.Utils.FormatTimeFromSecond2String(durationSrc, True)
                                End If
                                Dim releaseDate As DateTime
                                If DateTime.TryParse(dateText, releaseDate) Then
                                    dateText = releaseDate.ToString
                                End If
                                ' The Boolean locked is stored as the text "True" or "False", and
                                ' a video ID repeated in another chapter makes Add throw.
                                itemsById.Add(videoId, New Dictionary(Of String, String) From {{"id", videoId}, {"url", url}, {"title", title}, {"duration", duration}, {"date", dateText}, {"locked", locked}})
                            Next
                        End If
                    Next
                    plVideoInfo.CountPerPage = itemsById.Count
                    plVideoInfo.TotalCount = itemsById.Count
                    ' Unlike the other parsers, the list title comes from the top-level "Title" of
                    ' the course JSON.
                    plVideoInfo.Title = GetJsonValue(jsonObj, "Title", True)
                    plVideoInfo.CurrentPage = page
                    plVideoInfo.Items = itemsById.Values.ToArray
                Else
                    plVideoInfo.ErrorMessage = "Invalid Playlist URL"
                End If
            Else
                plVideoInfo.ErrorMessage = "Invalid Playlist URL"
            End If
        Catch ex As Exception
            plVideoInfo.ErrorMessage = ex.Message
        End Try
        Return plVideoInfo
    End Function
End Class
