' Holds the web server port (default 83), a loopback bind address and a LiteDB database.
Imports LiteDB

Public Class RemoteServerSettings
    Public webservport As Short = 83
    Public axiabind As String = "127.0.0.1"
    Public db As LiteDatabase

End Class
