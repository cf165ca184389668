' Resolves a video page whose query string carries f, chapter and title values into an RTMP stream
' address stored in a SpideredVideoInfo. GetInfo takes the title from the query, or else from the
' page, then reads the XML file named by f and picks the rtmp and movie attributes for the
' chapter's group. Failures are reported through ErrorMessage instead of being thrown.
Imports Zenvitor.Net.Video.Utils
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports Zenvitor.Net.Video.Extend.Utils
Imports System.Web

Namespace VideoInfoParser
Public Class NHKOrJP 
Implements VideoInfoParserInterface
    
    Public Function GetExampleUrls() As String()
        Return New String() {}
    End Function

    Public Function GetInfo(webpageUrl As String) As SpideredVideoInfo Implements VideoInfoParserInterface.GetInfo
       
       
        Dim info As New SpideredVideoInfo
        info.WebpageUrl = webpageUrl
        
        Try

            Dim title As String = Zenvitor.CommUtilities.Utils.GetHtmlTitle( XWebClient.GetHtmlFromCache(webpageUrl,"shift-jis"))
            Dim webpage As Uri = New Uri(webpageUrl)
            Dim queryStr As String = webpage.Query
            Dim xmlFile As String = HttpUtility.ParseQueryString(queryStr).Get("f")
            Dim chapter_id As String = HttpUtility.ParseQueryString(queryStr).Get("chapter")
            Dim videoName As String = Zenvitor.CommUtilities.Utils.RemoveInvalidChars(HttpUtility.ParseQueryString(queryStr).Get("title"))
            
            ' A non-empty title query value wins over the page title, which was fetched as
            ' Shift-JIS.
            If Not String.IsNullOrEmpty(videoName) Then
                info.Title = videoName
            Else
                info.Title = title
            End If

            ' Both f and chapter must be present, or no stream lookup is attempted.
            If Not String.IsNullOrEmpty(xmlFile) AndAlso Not String.IsNullOrEmpty(chapter_id) Then

                Dim source As String = XWebClient.GetHtmlFromCache(GetParentUriString(webpage) & "archive/" + xmlFile)

                If Not String.IsNullOrEmpty(source) Then

                    ' The pattern begins at the group tag whose id equals the chapter value, so
                    ' the two lookups below search from that group on.
                    Dim groupPart As String = Zenvitor.CommUtilities.Utils.RegexGet(source, "<group id=""" + chapter_id + """.*", True)

                    Dim serverPart As String = Zenvitor.CommUtilities.Utils.RegexGet(groupPart, "rtmp="".*?""", True).Replace("rtmp=", "").Replace("""", "").Trim()

                    Dim moviePart As String = Zenvitor.CommUtilities.Utils.RegexGet(groupPart, "movie="".*?""", True).Replace("movie=", "").Replace("""", "").Trim()

                    Dim result As String = serverPart + moviePart

                    ' The result is empty only when both attributes yield nothing.
                    If Not String.IsNullOrEmpty(result) Then
                        info.ExtensionName = "mp4"
                        info.ProtocolType = enumProtocolType.RTMP
                        info.VideoUrl = result

                    Else
                        info.ErrorMessage = "Sorry about that, the video you have requested Is Not available."
                    End If

                Else
                    info.ErrorMessage = "Sorry about that, the video you have requested Is Not available."
                End If


            Else
                info.ErrorMessage = "Error: the xml file or chapter id is empty"
            End If
        Catch ex As Exception
            info.ErrorMessage = "Excepion:" + ex.Message

        End Try

        Return info
    End Function
End Class
End Namespace
