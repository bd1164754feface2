Imports System
Imports System.Collections.Concurrent
Imports System.Threading

Public Class MicroThreadPool

    ''' <summary>
    ''' Each call starts a new background thread for the action, and no thread is reused. Background
    ''' threads do not keep the process alive.
    ''' </summary>
    Public Sub EnqueueTask(action As Action)
        Dim thread = New Thread(New ThreadStart(AddressOf action.Invoke)) With {
        .Name = "Micto pooled thread",
        .IsBackground = True
    }
        thread.Start()
    End Sub

End Class
