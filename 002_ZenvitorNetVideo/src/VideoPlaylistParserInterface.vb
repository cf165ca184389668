''' <summary>
''' Declares members to test whether a URI is a playlist, expose column names, and fetch one page of
''' video info for a webpage URL.
''' </summary>
Friend Interface VideoPlaylistParserInterface
    Function IsPlaylist(uri As Uri) As Boolean

    ReadOnly Property Columns As String()
    Function GetList(webpageUrl As String, page As Integer) As PlaylistVideoInfo
End Interface
