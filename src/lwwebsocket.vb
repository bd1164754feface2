Imports System
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports WebSocketSharp.Server

''' <summary>
''' WebSocketSharp creates one of these per session; opening and closing are re-raised as
''' ClientConnected and ClientDisconnected for outside listeners.
''' </summary>
Public Class lwwebsocket
    Inherits WebSocketBehavior

    Public SendAxiaMessage As Boolean = False
    Public SendDebugMessage As Boolean = False
    Public SendMeterMessage As Boolean = False
    Public slowmeter As Integer = 1000
    Public fastmeter As Integer = 100

    Public Event ClientConnected(sender As Object, e As EventArgs)
    Public Event ClientDisconnected(sender As Object, e As EventArgs)

    Public Function GetMeterData() As Byte()

        Return Nothing

    End Function

    Protected Overrides Sub OnOpen()
        RaiseEvent ClientConnected(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        ' e.Data is the message as text, handed to the same parser that callers can invoke
        ' directly.
        HandleWebSocketReceive(e.Data)
    End Sub

    Public Sub HandleWebSocketReceive(command As String)
        ' Malformed JSON, or a Nothing command that makes Trim throw, is swallowed by the empty
        ' Catch with no reply.
        Try
            ' Only text whose trimmed form starts with "{" is parsed as JSON; anything else is
            ' ignored.
            If command.Trim.StartsWith("{") Then
                Dim jo As JObject = JObject.Parse(command)
                Dim value As JToken = Nothing
                If jo.TryGetValue("delayunit", value) Then
                    Dim delayunit As String = jo.GetValue("delayunit").ToString()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnClose(e As CloseEventArgs)
        RaiseEvent ClientDisconnected(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnError(e As ErrorEventArgs)
    End Sub
End Class
