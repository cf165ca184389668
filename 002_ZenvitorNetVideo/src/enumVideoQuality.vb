''' <summary>
''' Values are implicit (0 to 5), so inserting a member renumbers later ones.
''' </summary>
Public Enum enumVideoQuality
    Quality_3D
    Quality_4K
    Quality_HD
    Quality_SD
    Quality_LD
    Quality_Audio
    ' Other names for the same groups: the "other" group, and the levels the C# downloaders
    ' use (at least 2160, 1920, 1280 and 640 pixels wide), best to lowest.
    QUALITY_OTHER = Quality_SD
    UHD = Quality_4K
    Highest = Quality_4K
    FHD = Quality_HD
    High = Quality_HD
    HD = Quality_SD
    Medium = Quality_SD
    SD = Quality_LD
    Low = Quality_LD
    ' The format the user picked from the page's list; it belongs to no group.
    格式 = 6
End Enum
