''' <summary>
''' A request's cookies, indexed by name.
''' </summary>
Public Class ExtendedCookie
    Public cookie As New Net.CookieCollection
End Class
