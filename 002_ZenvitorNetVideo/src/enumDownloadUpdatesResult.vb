''' <summary>
''' Outcomes of an update download: success, failure, cancellation, or a needed restart.
''' </summary>
Public Enum enumDownloadUpdatesResult
    Success = 0
    Failed = 1
    Cancelled = 2
    NeedRestart = 3
End Enum
