Imports System.ServiceProcess

''' <summary>
''' Polls one Windows service's status at an interval on a background timer and raises
''' StatusChanged when it differs from the last one seen. A failed read is logged at debug level
''' and the polling goes on.
''' </summary>
Public Class ServiceWatcher
    Public Event StatusChanged(serviceName As String, newStatus As ServiceControllerStatus)

    Private ReadOnly serviceName As String
    Private WithEvents PollTimer As Timers.Timer
    Private lastStatus As ServiceControllerStatus?

    Public Sub New(serviceName As String, intervalMilliseconds As Integer)
        Me.serviceName = serviceName
        PollTimer = New Timers.Timer(intervalMilliseconds) With {.AutoReset = True}
    End Sub

    Public Sub Start()
        PollTimer.Start()
    End Sub

    Private Sub Poll(sender As Object, e As Timers.ElapsedEventArgs) Handles PollTimer.Elapsed
        Try
            Using sc As New ServiceController(serviceName)
                Dim status = sc.Status
                If Not lastStatus.HasValue OrElse lastStatus.Value <> status Then
                    lastStatus = status
                    RaiseEvent StatusChanged(serviceName, status)
                End If
            End Using
        Catch ex As Exception
            LivewireService.logger.Debug(ex.ToString())
        End Try
    End Sub
End Class
