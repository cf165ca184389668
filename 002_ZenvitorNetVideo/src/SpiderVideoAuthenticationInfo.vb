''' <summary>
''' Holds domain, user name, password and view password strings, each starting as an empty string.
''' </summary>
Public Class SpiderVideoAuthenticationInfo

    Public Property Domain() As String = String.Empty
    Public Property UserName() As String = String.Empty
    Public Property UserPassword() As String = String.Empty
    Public Property Viewpassword() As String = String.Empty
End Class
