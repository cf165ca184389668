''' <summary>
''' Holds one page of playlist results: title, total count, page number and page size, per-item
''' string dictionaries and any error text.
''' </summary>
Public Class PlaylistVideoInfo

    Public Property Title As String = String.Empty

    Public Property TotalCount As Integer = 0

    Public Property CurrentPage As Integer = 1
    Public Property Items() As Dictionary(Of String, String)() = Nothing

    Public Property ErrorMessage As String = String.Empty
    Public Property CountPerPage As Integer = 20

End Class
