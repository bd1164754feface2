''' <summary>
''' Holds one grace-period record: start and end times, two flags, a hardware ID, a player count and
''' a GUID, all as strings except Id. The flags start as the text "False" and the count as "0", so
''' callers compare or parse text rather than booleans or numbers. The constructor gives each new
''' instance a fresh GUID, which the public setter can still replace.
''' </summary>
Public Class gracePeriod
    Private _datetimeStart As String
    Private _datetimeEnd As String
    Private _isGracePeriod As String = "False"
    Private _isExpired As String = "False"
    Private _hardwareId As String
    Private _playercount As String = "0"
    Public Property Id As Integer
    Public Property _guid As String

    Public Sub New()
        _guid = Guid.NewGuid.ToString
    End Sub

    Public Property datetimeStart() As String
        Get
            Return Me._datetimeStart
        End Get
        Set(ByVal value As String)
            Me._datetimeStart = value
        End Set
    End Property

    Public Property datetimeEnd() As String
        Get
            Return Me._datetimeEnd
        End Get
        Set(ByVal value As String)
            Me._datetimeEnd = value
        End Set
    End Property

    Public Property isGracePeriod() As String
        Get
            Return Me._isGracePeriod
        End Get
        Set(ByVal value As String)
            Me._isGracePeriod = value
        End Set
    End Property

    Public Property isExpired() As String
        Get
            Return Me._isExpired
        End Get
        Set(ByVal value As String)
            Me._isExpired = value
        End Set
    End Property

    Public Property hardwareID() As String
        Get
            Return Me._hardwareId
        End Get
        Set(ByVal value As String)
            Me._hardwareId = value
        End Set
    End Property

    Public Property playerCount() As String
        Get
            ' If Nothing was assigned, calling ToString on it throws NullReferenceException;
            ' otherwise the stored string comes back unchanged.
            Return Me._playercount.ToString
        End Get
        Set(ByVal value As String)
            Me._playercount = value
        End Set
    End Property

End Class
