' Contract for turning a web page URL into a SpideredVideoInfo result.
Namespace VideoInfoParser
Public Interface VideoInfoParserInterface
    Function GetInfo(ByVal webpageUrl As String) As SpideredVideoInfo
End Interface
End Namespace
