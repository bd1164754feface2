' Holds the state of one advertised Livewire source, a list entry for excluded source addresses,
' and an event-argument type that carries a source. A terminal builds each LivewireSource from the
' values in an advertisement and stamps it with that advertisement's version. Later advertisements
' overwrite the source's fields in place through Update. HasChanged lets a caller compare an
' incoming version with the stored one before doing so. The Livewire channel number is not stored;
' it is worked out from the source's multicast address each time it is read.
Imports System.Net

Public Class LivewireSourceAllocationChangeEventArgs
    Inherits EventArgs
    Private m_Source As LivewireSource


    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Source As LivewireSource
        Get
            Return m_Source
        End Get
        Set(Value As LivewireSource)
            m_Source = Value
        End Set
    End Property
    ''' <summary>
    ''' Delegates to the carried source, so it throws if Source was never set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Source.ToString
    End Function

End Class

''' <summary>Defines the local object that represent a terminal's source.</summary>
Public Class LivewireSource
    Public version As Integer
    Public name As String
    Public fast As Byte


    ''' <Summary>The charateristics of this particular source</Summary>
    Public sourceaddress, backfeed As Net.IPAddress

    ''' <Summary>Set if we see an allocation happen.</Summary>
    Public AllocationRcvd As Boolean = False

    Public Busy As Int64

    Public BusyFaderAddress As System.Net.IPEndPoint
    Public AllocatedTerminal As String
    Public SourceName As String
    Public PrimarySourceId As Object
    Public Terminal As LivewireTerminal
    Public Enum encodeFormat
        PCMStereo = 1
    End Enum
    Public AllocationText As String
    Public Group As String

    Public locked As Boolean


    ''' <summary>
    ''' Computed on each read, so it follows any address that Update replaces; it throws for a
    ''' non-IPv4 address.
    ''' </summary>
    Public ReadOnly Property LivewireNumber As Integer
        Get
            Return IPAddressToLivewire(sourceaddress)

        End Get
    End Property
    ReadOnly Property MulticastSourceAddress As String
        Get
            Return sourceaddress.ToString
        End Get
    End Property

    ReadOnly Property MulticastBackFeedAddress As String
        Get
            Return backfeed.ToString
        End Get
    End Property

    Sub New(term As LivewireTerminal, version As Integer, name As String, fast As Byte, sourceaddress As Net.IPAddress, backfeedaddress As Net.IPAddress, count As Integer, encode As encodeFormat, int As Integer, locked As Boolean, Optional group As String = "")
        Me.version = version
        Me.name = name
        Me.fast = fast
        Me.sourceaddress = sourceaddress
        Me.backfeed = backfeedaddress
        Terminal = term
        Me.Group = group
        Me.locked = locked
    End Sub

    Function IPAddressToLivewire(ByVal ipAddress As System.Net.IPAddress) As Integer
        If ipAddress.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then
            Throw New ArgumentException("Only IPv4 addresses are supported.")
        End If
        Dim addressBytes() As Byte = ipAddress.GetAddressBytes()
        Dim thirdOctet As Integer = addressBytes(2)
        Dim fourthOctet As Integer = addressBytes(3)
        Dim finalNumber As Integer
        finalNumber = thirdOctet * 256 + fourthOctet
        Return finalNumber
    End Function

    ''' <summary>
    ''' Overwrites the advertised fields in place, including the version, so HasChanged called with
    ''' that same version returns False afterwards; Terminal, Group and the allocation fields are
    ''' kept.
    ''' </summary>
    Sub Update(ByVal advertismentVer As Integer, sourceName As String, fast As Byte, sourceAddress As Net.IPAddress, backfeedAddress As Net.IPAddress, locked As Boolean)
        version = advertismentVer
        name = sourceName
        Me.fast = fast
        Me.sourceaddress = sourceAddress
        Me.backfeed = backfeedAddress
        Me.locked = locked
    End Sub

    Public Function HasChanged(version As Integer) As Boolean
        ' True for any difference, whether the new version is higher or lower.
        If Me.version <> version Then Return True Else Return False
    End Function


End Class
''' <summary>
''' Pairs an address with an optional group, which defaults to an empty string.
''' </summary>
Public Class LivewireSourceBlackList

    Public sourceaddress As Net.IPAddress


    Public Group As String

    Sub New(sourceaddress As Net.IPAddress, Optional group As String = "")
        Me.sourceaddress = sourceaddress

        Me.Group = group
    End Sub

End Class
