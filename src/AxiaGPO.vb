''' <summary>
''' Holds an id and pins string from construction; snakemode starts empty.
''' </summary>
Public Class AxiaGPO
    Public id As Integer

    Public pins As String = ""

    Public snakemode As String = ""

    Public Sub New(id As Integer, pins As String)
        Me.id = id
        Me.pins = pins
    End Sub
End Class
