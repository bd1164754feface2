''' <summary>
''' Holds one user account: username, password, admin and directory flags, a players string, and a
''' GUID assigned by the constructor. Unlike in RPCookie, adGroup here is a Boolean.
''' </summary>
Public Class lwuser
    Private _username As String
    Private _password As String
    Public Property _guid As String
    Public Property Id As Integer

    Public Property isAdmin As Boolean = False
    Public Property adUser As Boolean = False
    Public Property players As String

    Public Property adGroup As Boolean = False

    Public Sub New()
        _guid = Guid.NewGuid.ToString
    End Sub
    Public Property Username() As String
        Get
            Return Me._username
        End Get
        Set(ByVal value As String)
            Me._username = value
        End Set
    End Property

    ''' <summary>
    ''' The password is stored and returned exactly as given; no hashing happens here.
    ''' </summary>
    Public Property Password() As String
        Get
            Return Me._password
        End Get
        Set(ByVal value As String)
            Me._password = value
        End Set
    End Property
End Class
