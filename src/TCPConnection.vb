Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A TCP client for the LWRP port of the local device. Connect returns at once; the connection is
''' opened and read on a background thread. DataReceived carries whole lines only: a partial last
''' line waits for the rest. A refused connection raises SockError and a dropped one Disconnected,
''' once each, unless Disconnect closed it.
''' </summary>
Public Class TCPConnection
    Implements IDisposable

    Public Event Connected(sender As TCPConnection)
    Public Event Disconnected(sender As TCPConnection)
    Public Event SockError(message As String)
    Public Event DataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)

    Private ReadOnly host As String
    Private ReadOnly port As Integer
    Private ReadOnly client As New TcpClient
    Private ReadOnly sendLock As New Object
    Private closing As Boolean = False

    Public Sub New(host As String, port As Integer)
        Me.host = host
        Me.port = port
    End Sub

    Public Sub Connect()
        Dim reader As New Thread(AddressOf Receive) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub Receive()
        Try
            client.Connect(host, port)
        Catch ex As Exception
            If Not closing Then RaiseEvent SockError(ex.Message)
            Return
        End Try
        RaiseEvent Connected(Me)

        Dim pending As String = ""
        Dim buffer(4095) As Byte
        Try
            Dim stream = client.GetStream()
            Do
                Dim count = stream.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                pending &= Encoding.ASCII.GetString(buffer, 0, count)
                Dim lineEnd = pending.LastIndexOf(vbLf)
                If lineEnd >= 0 Then
                    Dim lines = pending.Substring(0, lineEnd + 1)
                    pending = pending.Substring(lineEnd + 1)
                    RaiseEvent DataReceived(Me, lines, lines.Length)
                End If
            Loop
        Catch ex As Exception
        End Try
        If Not closing Then RaiseEvent Disconnected(Me)
    End Sub

    ''' <summary>
    ''' Writes the text. While not connected it is dropped; a failed write is left to the reader,
    ''' which sees the drop.
    ''' </summary>
    Public Sub SendData(text As String)
        Dim data = Encoding.ASCII.GetBytes(text)
        SyncLock sendLock
            Try
                If client.Connected Then client.GetStream().Write(data, 0, data.Length)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Sub Disconnect()
        closing = True
        client.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub
End Class
