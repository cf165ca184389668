' Turns a YouTube channel, user, playlist or watch-with-list URL into one page of playlist entries
' through the YouTube Data API v3. GetList resolves the page URL to a playlistItems request,
' fetches it through XWebClient.GetHtmlFromCache and passes the JSON to ParseYouTubeDataJson. That
' parser then makes a second videos request to add durations. Paging tokens from each response go
' into a shared table keyed by URL and page number. So page N above 1 can only send a token after
' page N-1 or N+1 of the same URL has been parsed in this process.
Imports System.Text
Imports System.Web
Imports Zenvitor.CommUtilities
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class YouTubePlaylistParser
    Implements VideoPlaylistParserInterface

    Private Shared Function RandomYouTubeApiKey() As String
        Dim items = {"YOUR_YOUTUBE_API_KEY_1", "YOUR_YOUTUBE_API_KEY_2",
                     "YOUR_YOUTUBE_API_KEY_3", "YOUR_YOUTUBE_API_KEY_4"}
        ' Every URL builder calls this, so each request picks one of the four entries at random
        ' and consecutive requests may carry different keys.
        Dim index = (New Random).Next(0, items.Length)
        Return items(index)
    End Function

    ''' <summary>
    ''' Maps "url#page" to the page token returned by the API. It is shared by all instances and
    ''' lives for the process, and nothing removes entries.
    ''' </summary>
    Private Shared YouTubePageTokenDict As New Hashtable

    Private Shared Function BuildYouTubePlaylistItemsUrl(playlistid As String, Optional pageToken As String = "") As String
        ' The first page has no token, so the parameter is left out of the query entirely rather
        ' than sent empty.
        If Not String.IsNullOrEmpty(pageToken) Then
            pageToken = "&pageToken=" & pageToken
        End If
        ' maxResults=50 here matches the CountPerPage of 50 set in ParseYouTubeDataJson, and the
        ' fields filter trims the response to the items, token and pageInfo parts the parser
        ' reads.
        Return String.Format("https://www.googleapis.com/youtube/v3/playlistItems?part=snippet&maxResults=50&playlistId={0}&key={1}&fields=items(contentDetails%2FvideoId%2Csnippet(channelId%2CchannelTitle%2CpublishedAt%2CresourceId%2FvideoId%2Ctitle))%2CnextPageToken%2CpageInfo%2CprevPageToken%2CtokenPagination{2}",
                             playlistid, RandomYouTubeApiKey(), pageToken)
    End Function

    Private Shared Function BuildYouTubeRelatedUrl(vid As String) As String
        Return String.Format("https://www.googleapis.com/youtube/v3/search?part=snippet&maxResults=20&relatedToVideoId={0}&type=video&key={1}",
                             vid, RandomYouTubeApiKey())
    End Function

    Private Shared Function BuildYouTubeChannelUrl(queryKey As String, queryValue As String) As String
        ' The channels lookup returns only the channel's uploads playlist id, which is then paged
        ' like any other playlist.
        Return String.Format("https://www.googleapis.com/youtube/v3/channels?part=contentDetails&{0}={1}&key={2}&fields=items(contentDetails(relatedPlaylists(uploads)))",
                             queryKey, queryValue, RandomYouTubeApiKey())
    End Function

    Private Shared Function GetYouTubePlaylistAPIUrl(webpageUrl As String, page As Integer) As String
        ' The token is fetched before the URL is parsed; it stays empty for page 1 or when no
        ' adjacent page has been parsed yet.
        Dim pageToken As String = GetYouTubePageToken(webpageUrl, page)
        Dim playlistId As String = String.Empty
        Dim target As String = String.Empty
        Try
            Dim uri As New Uri(webpageUrl)
            Dim path As String = uri.AbsolutePath
            If path.StartsWith("/user") OrElse path.StartsWith("/channel") Then
                ' For "/user/name" the segments are "/", "user/", "name", so index 2 yields
                ' "name". A bare "/user" throws here; the catch logs it and the empty playlist id
                ' produces an empty result.
                Dim queryValue As String = uri.Segments(2).Replace("/", "")
                Dim infoUrl As String = String.Empty
                If path.StartsWith("/user") Then
                    infoUrl = BuildYouTubeChannelUrl("forUsername", queryValue)
                Else
                    infoUrl = BuildYouTubeChannelUrl("id", queryValue)
                End If
                ' Responses starting with "Exception" are error text from the web client, not
                ' JSON, so they are skipped and the playlist id stays empty.
                Dim html As String = XWebClient.GetHtmlFromCache(infoUrl)
                If Not String.IsNullOrEmpty(html) AndAlso Not html.StartsWith("Exception") Then
                    Dim jsonObj As JObject = JObject.Parse(html)
                    Dim jsonArr As JArray = jsonObj.Item("items")
                    If jsonArr IsNot Nothing AndAlso jsonArr.Count > 0 Then
                        playlistId = Utils.GetJsonValue(jsonArr(0), {"contentDetails", "relatedPlaylists", "uploads"})
                    End If
                End If
            ElseIf path.StartsWith("/playlist") Then
                ' For "/playlist?list=abc-1" the match is "list=abc-1", which becomes "abc-1"
                ' after the prefix is stripped.
                playlistId = Zenvitor.CommUtilities.Utils.RegexGet(uri.PathAndQuery, "list=[\w\-]+", True).Replace("list=", "").Trim()
            ElseIf path.StartsWith("/watch") Then
                playlistId = Zenvitor.CommUtilities.Utils.RegexGet(uri.PathAndQuery, "list=[\w\-]+", True).Replace("list=", "").Trim()
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        If Not String.IsNullOrEmpty(playlistId) Then
            target = BuildYouTubePlaylistItemsUrl(playlistId, pageToken)
        End If
        Return target
    End Function

    Private Shared Function ParseYouTubeDuration(duration As String) As Integer
        Try
            ' Each part takes the number before its unit letter; an ISO 8601 value such as
            ' "PT1H2M3S" gives 1, 2 and 3, so the total is 3600 + 120 + 3 = 3723.
            Dim hours As String = Zenvitor.CommUtilities.Utils.RegexGet(Zenvitor.CommUtilities.Utils.RegexGet(duration, "\d+H", True), "\d+", True)
            Dim minutes As String = Zenvitor.CommUtilities.Utils.RegexGet(Zenvitor.CommUtilities.Utils.RegexGet(duration, "\d+M", True), "\d+", True)
            Dim seconds As String = Zenvitor.CommUtilities.Utils.RegexGet(Zenvitor.CommUtilities.Utils.RegexGet(duration, "\d+S", True), "\d+", True)
            Dim lengthSeconds As Integer = 0
            If Not String.IsNullOrEmpty(hours) AndAlso IsNumeric(hours) Then
                lengthSeconds += CDbl(hours) * 3600
            End If
            If Not String.IsNullOrEmpty(minutes) AndAlso IsNumeric(minutes) Then
                lengthSeconds += CDbl(minutes) * 60
            End If
            If Not String.IsNullOrEmpty(seconds) AndAlso IsNumeric(seconds) Then
                lengthSeconds += CDbl(seconds)
            End If
            Return lengthSeconds
        Catch ex As Exception
        End Try
        ' Reached only when parsing throws, so an unreadable duration counts as zero seconds.
        Return 0
    End Function

    Private Shared Function FormatYouTubeDuration(seconds As Long)
        Dim durationStr As String
        Dim ts As TimeSpan = TimeSpan.FromSeconds(seconds)
        ' Minutes are the floored total, so 3599 seconds prints as "59:59".
        durationStr = String.Format("{0:D2}:{1:D2}", CInt(Math.Floor(ts.TotalMinutes)), ts.Seconds)
        ' The test is strictly greater, so exactly 3600 seconds stays in minute form as "60:00",
        ' while 3723 becomes "01:02:03".
        If seconds > 3600 Then
            durationStr = String.Format("{0:D2}:{1:D2}:{2:D2}", CInt(Math.Floor(ts.TotalHours)), ts.Minutes, ts.Seconds)
        End If
        Return durationStr
    End Function

    Private Shared Sub SetYouTubePageToken(webpageUrl As String, page As Integer, token As String)
        ' The key joins the page URL and page number, for example "url#3", so tokens for different
        ' URLs never collide.
        Dim key As String = String.Format("{0}#{1}", webpageUrl, page)
        If YouTubePageTokenDict.ContainsKey(key) Then
            YouTubePageTokenDict(key) = token
        Else
            YouTubePageTokenDict.Add(key, token)
        End If
    End Sub

    Private Shared Function GetYouTubePageToken(webpageUrl As String, page As Integer) As String
        Dim key As String = String.Format("{0}#{1}", webpageUrl, page)
        ' Page 1 always requests without a token even if one was stored for it from a later page's
        ' prevPageToken.
        If page > 1 AndAlso YouTubePageTokenDict.ContainsKey(key) Then
            Return YouTubePageTokenDict(key)
        End If
        Return String.Empty
    End Function

    Private Shared Function ParseYouTubeDataJson(webpageUrl As String, html As String, currentPage As Integer) As PlaylistVideoInfo
        Try
            Dim playlistVideoInfo As New PlaylistVideoInfo
            playlistVideoInfo.CountPerPage = 50

            Dim title As String = String.Empty
            Dim channelId As String = String.Empty
            Dim jsonObj As JObject = JObject.Parse(html)

            Dim pageInfo As JObject = jsonObj.Item("pageInfo")
            ' TotalCount starts as the API's totalResults and is reduced below for each duplicate
            ' video id on this page.
            playlistVideoInfo.TotalCount = pageInfo.Item("totalResults")
            Dim prevPageToken = Utils.GetJsonValue(jsonObj, "prevPageToken", True)
            Dim nextPageToken = Utils.GetJsonValue(jsonObj, "nextPageToken", True)
            ' Storing both neighbours lets the caller step forward or back one page from any page
            ' already parsed.
            If Not String.IsNullOrEmpty(nextPageToken) Then
                SetYouTubePageToken(webpageUrl, currentPage + 1, nextPageToken)
            End If
            If Not String.IsNullOrEmpty(prevPageToken) Then
                SetYouTubePageToken(webpageUrl, currentPage - 1, prevPageToken)
            End If

            Dim items As New Dictionary(Of String, Dictionary(Of String, String))
            Dim orderedIds As New List(Of String)
            Dim itemArr As JArray = jsonObj.Item("items")
            For Each itemObj As JObject In itemArr
                Dim snippet As JObject = itemObj.Item("snippet")
                ' Items from the search endpoint carry the id under "id", while playlistItems
                ' carry it under snippet.resourceId, so both places are tried.
                Dim vid = Utils.GetJsonValue(itemObj.Item("id"), "videoId", True)
                If String.IsNullOrEmpty(vid) Then
                    vid = Utils.GetJsonValue(snippet.Item("resourceId"), "videoId", True)
                End If
                Dim url As String = String.Format("https://www.youtube.com/watch?v={0}", vid)
                Dim itemTitle = Utils.GetJsonValue(snippet, "title", True)
                Dim date_ = Utils.GetJsonValue(snippet, "publishedAt", True)
                ' The result's title is the channel title of the first item that has one, not a
                ' playlist name.
                If String.IsNullOrEmpty(title) Then
                    title = Utils.GetJsonValue(snippet, "channelTitle", True)
                End If
                If String.IsNullOrEmpty(channelId) Then
                    channelId = Utils.GetJsonValue(snippet, "channelId", True)
                End If
                Dim publishedDate As DateTime
                ' A parsable timestamp is rewritten with DateTime.ToString in the current culture;
                ' otherwise the raw API text is kept.
                If DateTime.TryParse(date_, publishedDate) Then
                    date_ = publishedDate.ToString
                End If

                ' A video listed twice keeps only its first entry, so 50 items with 2 repeats give
                ' 48 rows and TotalCount drops by 2.
                If Not items.ContainsKey(vid) Then
                    items.Add(vid, New Dictionary(Of String, String) From {
                              {"id", vid}, {"url", url}, {"title", itemTitle}, {"date", date_}
                    })
                    orderedIds.Add(vid)
                Else
                    playlistVideoInfo.TotalCount -= 1
                End If
            Next
            ' At most 50 ids per page, which fits one videos request.
            Dim videoIds As String = String.Join(",", orderedIds)
            Dim videoDetailUrl As String = String.Format("https://www.googleapis.com/youtube/v3/videos?part=contentDetails&id={0}" _
                    & "&fields=items(ageGating%2CcontentDetails(contentRating%2CcountryRestriction%2Cdefinition%2Cduration)%2Cid%2Csnippet%2Cstatistics%2Cstatus)" _
                    & "&key={1}",
                             videoIds, RandomYouTubeApiKey())
            ' Durations are only in the videos endpoint, hence this second request; any failure
            ' here is caught below and the whole page becomes Nothing.
            Dim detailItems As JToken = JObject.Parse(XWebClient.GetHtmlFromCache(videoDetailUrl)).Item("items")
            For Each item As JObject In detailItems
                Dim vid = Utils.GetJsonValue(item, "id", True)
                Dim durationSeconds As Integer = ParseYouTubeDuration(item.Item("contentDetails").Item("duration"))
                Dim duration As String = FormatYouTubeDuration(durationSeconds)
                ' The lookup expects every returned id to be one collected above; rows the API
                ' omits simply have no "duration" key.
                items(vid).Add("duration", duration)
            Next
            playlistVideoInfo.Items = items.Values.ToArray
            playlistVideoInfo.Title = title
            playlistVideoInfo.CurrentPage = currentPage
            Return playlistVideoInfo
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetList(webpageUrl As String, page As Integer) As PlaylistVideoInfo Implements VideoPlaylistParserInterface.GetList
        Dim playlistVideoInfo As New PlaylistVideoInfo
        Try
            Dim apiUrl As String = GetYouTubePlaylistAPIUrl(webpageUrl, page)
            If Not String.IsNullOrEmpty(apiUrl) Then
                Dim html As String = XWebClient.GetHtmlFromCache(apiUrl)
                ' When the parser fails, playlistVideoInfo is Nothing and that is what GetList
                ' returns.
                If html.StartsWith("Exception:") Then
                    playlistVideoInfo.ErrorMessage = html
                Else
                    playlistVideoInfo = ParseYouTubeDataJson(webpageUrl, html, page)
                End If
            Else
                ' Also reached when a channel or user lookup found no uploads playlist or the URL
                ' had no list parameter.
                playlistVideoInfo.ErrorMessage = "Invalid Playlist URL"
            End If
        Catch ex As Exception
            playlistVideoInfo.ErrorMessage = ex.Message
        End Try
        Return playlistVideoInfo
    End Function

    Public ReadOnly Property Columns As String() Implements VideoPlaylistParserInterface.Columns
        Get
            ' These names match the keys written into each item dictionary by
            ' ParseYouTubeDataJson.
            Return {"title", "duration", "date"}
        End Get
    End Property

    Public Function IsPlaylist(uri As Uri) As Boolean Implements VideoPlaylistParserInterface.IsPlaylist
        Dim path = uri.AbsolutePath
        Dim query = uri.Query
        ' Channel, user and playlist paths qualify by path alone, but a watch page qualifies only
        ' when its query carries a list parameter.
        If path.StartsWith("/channel") OrElse path.StartsWith("/user") OrElse path.StartsWith("/playlist") OrElse
            (path.StartsWith("/watch") AndAlso query.Contains("list=")) Then
            Return True
        End If
        Return False
    End Function
End Class
