' Sends an HTTP HEAD request for a URL and keeps the closed response in a shared per-URL
' dictionary, so later calls reuse it; a failed request is stored as Nothing and is never retried.
Imports System.Net

Friend Class EasyHttp

    Private Shared HeadedDict As New Dictionary(Of String, HttpWebResponse)

    Public Shared Function Head(url As String) As HttpWebResponse
        If HeadedDict.ContainsKey(url) Then
            Return HeadedDict(url)
        End If
        Dim response As HttpWebResponse = Nothing
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "HEAD"
            response = CType(request.GetResponse(), HttpWebResponse)
            response.Close()
            request.Abort()
        Catch ex As Exception
        End Try

        If Not HeadedDict.ContainsKey(url) Then
            HeadedDict.Add(url, response)
        End If
        Return response
    End Function


End Class
