''' <summary>
''' Event data carrying both an update-check result and an update-download result.
''' </summary>
Public Class VideoHelperUpdateEventArgs
    Inherits EventArgs

    Public Property CheckUpdatesResult As enumCheckUpdatesResult
    Public Property DownloadUpdatesResult As enumDownloadUpdatesResult
End Class
