''' <summary>
''' Playlist source websites numbered zero to seven, with None as value eight.
''' </summary>
Public Enum enumVideoPlaylistWebsite
    YouTube = 0
    Vevo = 1
    SafariBooksonline = 2
    Lynda = 3
    NHKOrJP = 4
    RaiTV = 5
    TuDou = 6
    LeTV = 7
    None = 8
End Enum
