' Tracks one Livewire terminal seen in advertisements, together with the sources it offers, plus
' an event-argument type that reports a terminal change or removal. A terminal is created from
' advertisement values and stamped with the current time. Each later contact must call
' UpdateLastContact, and Lapsed reports when no contact has come for more than 60 seconds. Newer
' advertisement values are applied with Update, and HasChanged spots a different version. Sources
' are added through CreateSource, which keys each one by its source address and tags it with the
' terminal's current version and its lock status from the supplied lock list.
Imports System.Net

Public Class TerminalChangeEventArgs
    Inherits EventArgs
    Private m_Terminal As LivewireTerminal
    Private m_Removed As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Terminal As LivewireTerminal
        Get
            Return m_Terminal
        End Get
        Set(Value As LivewireTerminal)
            m_Terminal = Value
        End Set
    End Property

    ''' <summary>
    ''' Lets handlers tell a removal apart from other terminal changes.
    ''' </summary>
    Public Property Removed As Boolean
        Get
            Return m_Removed
        End Get
        Set(Value As Boolean)
            m_Removed = Value
        End Set
    End Property
    ''' <summary>
    ''' Delegates to the terminal, so it throws if Terminal is unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Terminal.ToString
    End Function

End Class


''' <summary>Defines the local object that represent a terminal.
''' </summary>
Public Class LivewireTerminal
    Implements IDisposable

    Private _HardwareId As Integer
    Private _LastContact As DateTime
    Private _AdvertismentVersion As Integer
    Private _Ip As Net.IPAddress
    Private _PortListen As Short
    Private _TerminalName As String
    Private _processCount As Integer = 0

    ''' <summary>
    ''' Keyed by each source's multicast address, so a given address can appear at most once per
    ''' terminal.
    ''' </summary>
    Private _Sources As New Dictionary(Of Net.IPAddress, LivewireSource)()
    ''' <summary>
    ''' Assembly-internal cache of packets per source address, with a separate timestamp recording
    ''' when it last changed.
    ''' </summary>
    Friend CachedSourceMessages As New Dictionary(Of Net.IPAddress, CMsgPacket)
    Friend CachedSourceMessagesChanged As DateTime

    ''' <summary>Creates a new terminal object from the specified advertisement values.
    ''' </summary>
    Sub New(hardwareId As Integer, advertismentVersion As Integer, ip As Net.IPAddress, portListen As Short, terminalName As String, sourceCount As Short, ByRef locklist As Dictionary(Of Net.IPAddress, String))
        _HardwareId = hardwareId
        ' Starting the contact clock at creation keeps a new terminal from counting as lapsed
        ' before its first UpdateLastContact.
        _LastContact = DateTime.Now
        _AdvertismentVersion = advertismentVersion
        _Ip = ip
        _PortListen = portListen
        _TerminalName = terminalName


    End Sub
    Public Sub UpdateLastContact()
        _LastContact = DateTime.Now
    End Sub
    Public Function Lapsed() As Boolean
        ' Uses local wall-clock time on both sides; a last contact 61 seconds ago returns True,
        ' while exactly 60 seconds returns False.
        Return (DateTime.Now - _LastContact) > TimeSpan.FromSeconds(60)
    End Function

    ''' <summary>Indicates whether this terminal has changed from the specifed version</summary>
    Public Function HasChanged(advertismentVersion As UInt32) As Boolean
        ' The Integer field is widened to compare against the unsigned version, so a negative
        ' stored version never equals any advertised one.
        Return _AdvertismentVersion <> advertismentVersion
    End Function
    ''' <summary>
    ''' Returns the live dictionary itself, so callers that add or remove entries change this
    ''' terminal's sources directly.
    ''' </summary>
    Public ReadOnly Property Sources() As Dictionary(Of Net.IPAddress, LivewireSource)
        Get
            Return _Sources
        End Get
    End Property

    Public ReadOnly Property SourceCount() As Integer
        Get
            Return _Sources.Count
        End Get
    End Property


    ''' <summary> Fills the object with data based on the specified advertisement values. Note that 
    ''' this should ONLY be used when you know the supplied information is in fact newer than this object as 
    ''' this function re-initializes all the objects information.</summary>
    Public Sub Update(advertismentVersion As Integer, ip As Net.IPAddress, portListen As Short, terminalName As String, sourceCount As Short)
        ' Only the terminal's own fields are replaced; existing sources and the last-contact time
        ' stay as they were, so callers must refresh those separately.
        _AdvertismentVersion = advertismentVersion
        _Ip = ip
        _PortListen = portListen
        _TerminalName = terminalName

    End Sub

    Public ReadOnly Property AdvertismentVersion() As Integer
        Get
            Return _AdvertismentVersion
        End Get
    End Property

    Public ReadOnly Property HardwareId() As Integer
        Get

            Return _HardwareId
        End Get
    End Property

    ''' <summary>
    ''' Starts at zero and is changed only by callers.
    ''' </summary>
    Public Property ProcessCount() As Integer
        Get
            Return _processCount
        End Get
        Set(ByVal value As Integer)
            _processCount = value
        End Set
    End Property

    Public ReadOnly Property TerminalName() As String
        Get
            Return _TerminalName
        End Get
    End Property

    Public ReadOnly Property IpAddress() As Net.IPAddress
        Get
            Return _Ip
        End Get
    End Property

    Public ReadOnly Property ListenPort() As Short
        Get
            Return _PortListen
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return String.Format("Terminal {0}-{1} ({2}  )", HardwareId, TerminalName, IpAddress)
    End Function

    Public Sub CreateSource(sourceName As String, fast As Byte, sourceAddress As Net.IPAddress, backfeedAddress As Net.IPAddress, ByRef locklist As Dictionary(Of Net.IPAddress, String))

        ' The lock state is looked up once and fixed into the new source; later edits to the lock
        ' list reach it only through LivewireSource.Update.
        Dim locked As Boolean = LivewireAdvertismentClient.checkLockStatus(sourceAddress, locklist)

        Dim _source As New LivewireSource(Me, _AdvertismentVersion, sourceName, fast, sourceAddress, backfeedAddress, Sources.Count + 1, LivewireSource.encodeFormat.PCMStereo, 0, locked)

        ' Dictionary.Add throws ArgumentException if this address is already a source of the
        ' terminal, so an existing entry must be removed or updated instead.
        Me.Sources.Add(sourceAddress, _source)
    End Sub

    ''' <summary>Creates and adds a new <see cref="LivewireSource"/> to the source collection based on the specified name and IP.</summary>
    Public Sub CreateSource(sourceName As String, fast As Byte, sourceAddress As Net.IPAddress, backfeedAddress As Net.IPAddress, format As LivewireSource.encodeFormat, ByRef locklist As Dictionary(Of Net.IPAddress, String), iPortGroup As Integer)
        ' Same as the other overload, except that the caller picks the encoding and the port group
        ' instead of PCM stereo and zero.
        Dim _source As New LivewireSource(Me, _AdvertismentVersion, sourceName, fast, sourceAddress, backfeedAddress, Sources.Count + 1, format, iPortGroup, LivewireAdvertismentClient.checkLockStatus(sourceAddress, locklist))
        Me.Sources.Add(sourceAddress, _source)
    End Sub

    Private Function getChunk(body As String, startTag As String, endTag As String) As String
        'Reading here: <srv_status id="22024">  
        If (body.IndexOf(startTag) < body.IndexOf(endTag)) Then
            ' Returns the text between the first start tag and the first end tag; for body
            ' "<a>x</a>" with tags "<a>" and "</a>", the start is 0+3 = 3 and the length is 4-3 =
            ' 1, giving "x".
            Return body.Substring(body.IndexOf(startTag) + startTag.Length(), body.IndexOf(endTag) - (body.IndexOf(startTag) + startTag.Length))
        Else

            ' Reached when the end tag comes first or both tags are missing, because -1 < -1 is
            ' false.
            Return "unknown"
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
