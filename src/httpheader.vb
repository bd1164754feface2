Imports System.Net

''' <summary>
''' Public fields only; httpHeaders starts as an empty Hashtable and the rest start as Nothing.
''' </summary>
Public Class HttpHeader
    Public httpHeaders As New Hashtable
    Public http_method As String
    Public http_url As String
    Public http_protocol_versionstring As String
    Public cookie As Cookie
    Public guid As String
End Class
