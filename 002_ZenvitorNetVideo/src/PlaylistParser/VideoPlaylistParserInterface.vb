' A playlist parser contract: test whether a URI is a playlist, expose column names, and fetch one
' page of a list.
Namespace PlaylistParser
Friend Interface VideoPlaylistParserInterface
    Function IsPlaylist(ByVal uri As Uri) As Boolean
    ReadOnly Property Columns() As String()
    Function GetList(webpageUrl As String, page As Integer) As PlaylistVideoInfo
End Interface
End Namespace
