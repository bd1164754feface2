''' <summary>
''' Tracks a cookie's password, selector and expiry checks and login state; every flag starts false.
''' </summary>
Public Class CookieUser
    Public isPasswordVerified As Boolean = False
    Public isSelectorVerified As Boolean = False
    Public isExpiryDateVerified As Boolean = False
    Public cookie As RPCookie
    Public isLoggedIn As Boolean = False

End Class
