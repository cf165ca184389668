''' <summary>
''' Websites a search can target; YouTube is the only member, with value zero.
''' </summary>
Public Enum enumSearchWebsite
    Website_YouTube
End Enum
