''' <summary>
''' Plain holder with no logic. LWRP and SVER are Double, so they take only a numeric value such as
''' 2.5 and cannot hold a dotted version like 1.2.3.
''' </summary>
Public Class VERConfiguration
    ''' <summary>
    ''' Strings start as Nothing and numbers as 0, so an unset field and a real 0 look the same to a
    ''' reader.
    ''' </summary>
    Private _VER As String
    Private _LWRP As Double
    Private _DEVN As String
    ''' <summary>
    ''' These counts are stored as given and are never checked against any list of sources,
    ''' destinations or GPIO ports.
    ''' </summary>
    Private _NSRC As Integer
    Private _NDST As Integer
    Private _NGPI As Integer
    Private _NGPO As Integer
    ''' <summary>
    ''' As a Double, 2.10 is kept as 2.1, so a trailing zero in the version is lost.
    ''' </summary>
    Private _SVER As Double

    Public Property VER() As String
        Get
            Return _VER
        End Get
        Set
            _VER = Value
        End Set
    End Property

    Public Property LWRP() As Double
        Get
            Return _LWRP
        End Get
        Set
            _LWRP = Value
        End Set
    End Property
    Public Property DEVN() As String
        Get
            Return _DEVN
        End Get
        Set
            _DEVN = Value
        End Set
    End Property

    Public Property NSRC() As Integer
        Get
            Return _NSRC
        End Get
        Set
            _NSRC = Value
        End Set
    End Property

    Public Property NDST() As Integer
        Get
            Return _NDST
        End Get
        Set
            _NDST = Value
        End Set
    End Property


    Public Property NGPI() As Integer
        Get
            Return _NGPI
        End Get
        Set
            _NGPI = Value
        End Set
    End Property

    Public Property NGPO() As Integer
        Get
            Return _NGPO
        End Get
        Set
            _NGPO = Value
        End Set
    End Property

    Public Property SVER() As Double
        Get
            Return _SVER
        End Get
        Set
            _SVER = Value
        End Set
    End Property

End Class
