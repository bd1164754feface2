''' <summary>
''' Holds the counts and version strings of a GPIO device, with its TCP connection and a connected
''' flag. The field comments show the axiagpio element these values mirror.
''' </summary>
Public Class AxiaGPIO
    Public ngpo As Integer = 0 'axiagpio <axiagpio ngpo="#" ngpi="#" nsrc="#" ndst="#" ver="X.X.X (YYYY-MM-DD)" sysver="X.X">
    Public ngpi As Integer = 0 'axiagpio <axiagpio ngpo="#" ngpi="#" nsrc="#" ndst="#" ver="X.X.X (YYYY-MM-DD)" sysver="X.X">
    Public nsrc As Integer = 0 'axiagpio <axiagpio ngpo="#" ngpi="#" nsrc="#" ndst="#" ver="X.X.X (YYYY-MM-DD)" sysver="X.X">
    Public ndst As Integer = 0 'axiagpio <axiagpio ngpo="#" ngpi="#" nsrc="#" ndst="#" ver="X.X.X (YYYY-MM-DD)" sysver="X.X">
    Public ver As String = "" 'axiagpio <axiagpio ngpo="#" ngpi="#" nsrc="#" ndst="#" ver="X.X.X (YYYY-MM-DD)" sysver="X.X">
    Public sys As String = "" 'axiagpio <axiagpio ngpo="#" ngpi="#" nsrc="#" ndst="#" ver="X.X.X (YYYY-MM-DD)" sysver="X.X">

    ''' <summary>
    ''' Declared without a type, so it holds an Object. AxiaConnected converts it to Boolean on
    ''' read.
    ''' </summary>
    Public _axiaconnected = False

    Public Property AxiaConnected As Boolean
        Get
            Return _axiaconnected
        End Get
        Set
            _axiaconnected = Value
        End Set
    End Property

    Public _connection As TCPConnection
    Public Sub New(ByRef connection As TCPConnection)
        Me.connection = connection
    End Sub
    Public Property connection As TCPConnection
        Get
            Return _connection
        End Get
        Set
            _connection = Value
        End Set
    End Property
End Class
