Public Enum enumProtocolType
    Protocol_HTTP = 0
    Protocol_RTMP = 1
    Protocol_HDS_F4M = 2
    Protocol_HLS_M3U8 = 3
    Protocol_RTSP = 4
    Protocol_MMS = 5
    Protocol_SILVERLIGHT = 6
    ''' <summary>
    ''' UNKNOWN is 7, not zero, so an unset value reads as HTTP.
    ''' </summary>
    Protocol_UNKNOWN = 7
    ' The names the C# downloaders use; M3U8 and Hls both mean HLS,
    ' and BILI (a site's own segmented stream) has no older name.
    Common = Protocol_HTTP
    RTMP = Protocol_RTMP
    M3U8 = Protocol_HLS_M3U8
    Hls = Protocol_HLS_M3U8
    UnKnow = Protocol_UNKNOWN
    BILI = 8
End Enum
