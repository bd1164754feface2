' Stand-in for the MulticastReceiver library, which no registry serves. It joins a multicast group
' on a local address and port, raises DataReceived2 with each datagram sent to that group, and
' repacks Livewire's 24-bit big-endian samples into little-endian samples.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class MulticastReceiver
    Public Event DataReceived2(rx As MulticastReceiver, bytes As Byte())

    Private ReadOnly datagramSize As Integer
    Private ReadOnly socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
    Private group As IPAddress
    Private localAddress As IPAddress

    Private Declare Function setsockopt Lib "libc" (socket As IntPtr, level As Integer, name As Integer, ByRef value As Integer, length As Integer) As Integer

    Public Sub New(datagramSize As Integer)
        Me.datagramSize = datagramSize
    End Sub

    Public Sub Connect(group As String, port As Integer, reuseAddress As Boolean, localAddress As IPAddress)
        Me.localAddress = localAddress
        socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, reuseAddress)
        ' Linux's IP_MULTICAST_ALL (49) off: the socket, bound to the port, gets only the groups it joined.
        setsockopt(socket.Handle, SocketOptionLevel.IP, 49, 0, 4)
        socket.Bind(New IPEndPoint(IPAddress.Any, port))
        UpdateMcast(group)
        Dim reader As New Thread(AddressOf Receive) With {.IsBackground = True}
        reader.Start()
    End Sub

    ''' <summary>
    ''' Leaves the current group, if any, and joins this one.
    ''' </summary>
    Public Sub UpdateMcast(group As String)
        DropMcast()
        Me.group = IPAddress.Parse(group)
        socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(Me.group, localAddress))
    End Sub

    Public Sub DropMcast()
        If group Is Nothing Then Return
        Try
            socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership, New MulticastOption(group, localAddress))
        Catch ex As SocketException
        End Try
        group = Nothing
    End Sub

    Public Sub Disconnect()
        socket.Close()
    End Sub

    Private Sub Receive()
        Dim buffer(datagramSize - 1) As Byte
        Try
            Do
                Dim count = socket.Receive(buffer)
                Dim datagram(count - 1) As Byte
                Array.Copy(buffer, datagram, count)
                RaiseEvent DataReceived2(Me, datagram)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' Turns interleaved 24-bit big-endian samples into little-endian samples of bits bits: the
    ''' most significant bytes are kept, and any bytes past the 24 are zero.
    ''' </summary>
    Public Shared Function RepackStream(payload As Byte(), bits As Integer, channels As Integer) As Byte()
        Dim bytesPerSample = bits \ 8
        Dim samples = payload.Length \ 3
        Dim output(samples * bytesPerSample - 1) As Byte
        For i As Integer = 0 To samples - 1
            For b As Integer = 0 To bytesPerSample - 1
                Dim source = bytesPerSample - 1 - b
                If source < 3 Then output(i * bytesPerSample + b) = payload(i * 3 + source)
            Next
        Next
        Return output
    End Function
End Class
