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
End Enum
