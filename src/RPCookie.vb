''' <summary>
''' Holds one record of credentials and session data: an Id, a username, a password hash, a selector
''' hash, a session ID, a directory group and an expiry. Every property passes straight through to
''' its private field, with no validation or derived values. The string fields start as empty
''' strings, so a fresh instance returns "" rather than Nothing until a caller assigns Nothing.
''' </summary>
Public Class RPCookie
    Private _Id As Integer
    Private _username As String = ""
    Private _passwordhash As String = ""
    Private _selector_hash As String = ""
    ''' <summary>
    ''' Changes only through isExpired; it is not computed from the Expirey string.
    ''' </summary>
    Private _isExpired As Boolean = False
    ''' <summary>
    ''' Kept as raw text and never parsed here, so whatever format a caller stores comes back
    ''' unchanged.
    ''' </summary>
    Private _Expiry As String = ""
    Private _session_id As String = ""
    Private _adGroup As String = ""

    Public Property Id As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Integer)
            Me._Id = value
        End Set
    End Property

    Public Property adGroup() As String
        Get
            Return Me._adGroup
        End Get
        Set(ByVal value As String)
            Me._adGroup = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return Me._username
        End Get
        Set(ByVal value As String)
            Me._username = value
        End Set
    End Property

    Public Property PasswordHash() As String
        Get
            Return Me._passwordhash
        End Get
        Set(ByVal value As String)
            Me._passwordhash = value
        End Set
    End Property

    Public Property SelectorHash() As String
        Get
            Return Me._selector_hash
        End Get
        Set(ByVal value As String)
            Me._selector_hash = value
        End Set
    End Property

    Public Property isExpired As Boolean
        Get
            Return Me._isExpired
        End Get
        Set(ByVal value As Boolean)
            Me._isExpired = value
        End Set
    End Property

    Public Property Expirey As String
        Get
            Return Me._Expiry
        End Get
        Set(ByVal value As String)
            Me._Expiry = value
        End Set
    End Property
    Public Property SessionID As String
        Get
            Return Me._session_id
        End Get
        Set(ByVal value As String)
            Me._session_id = value
        End Set
    End Property
End Class
