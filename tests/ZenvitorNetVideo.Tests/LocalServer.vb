''' <summary>
''' A small HTTP server on 127.0.0.1 for the tests: serves the files it is given by path (GET and
''' HEAD) and answers 404 for any other path.
''' </summary>
Friend NotInheritable Class LocalServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly files As New Dictionary(Of String, Tuple(Of String, Byte()))

    Public ReadOnly Property BaseUrl As String

    Public Sub New()
        BaseUrl = $"http://127.0.0.1:{FreePort()}/"
        listener.Prefixes.Add(BaseUrl)
        listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub Add(path As String, contentType As String, content As Byte())
        SyncLock files
            files(path) = Tuple.Create(contentType, content)
        End SyncLock
    End Sub

    Public Sub Add(path As String, contentType As String, text As String)
        Add(path, contentType, Encoding.UTF8.GetBytes(text))
    End Sub

    ''' <summary>
    ''' A port nothing listens on at the moment.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Private Sub Serve()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Return
            End Try
            Dim file As Tuple(Of String, Byte()) = Nothing
            SyncLock files
                files.TryGetValue(context.Request.Url.AbsolutePath, file)
            End SyncLock
            Try
                If file Is Nothing Then
                    context.Response.StatusCode = 404
                Else
                    context.Response.ContentType = file.Item1
                    context.Response.ContentLength64 = file.Item2.Length
                    If context.Request.HttpMethod <> "HEAD" Then
                        context.Response.OutputStream.Write(file.Item2, 0, file.Item2.Length)
                    End If
                End If
                context.Response.Close()
            Catch
                ' The client went away; the next request is served as usual.
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
