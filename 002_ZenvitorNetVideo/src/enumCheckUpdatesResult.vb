''' <summary>
''' Outcomes of checking for updates; zero means none were found and one means some were.
''' </summary>
Public Enum enumCheckUpdatesResult
    NoUpdates = 0
    FoundUpdates = 1
    NoResponse = 2
    InvalidUpdateUrl = 3
    InvalidResponse = 4
    Failed = 5
End Enum
