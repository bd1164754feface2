''' <summary>
''' Holds left and right integers per id, both starting at -1000.
''' </summary>
Public Class AxiaMTRICH
    Public id As Integer
    Public left As Integer = -1000
    Public right As Integer = -1000
    Public Sub New(id As Integer)
        Me.id = id
    End Sub
End Class
