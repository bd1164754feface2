''' <summary>
''' One set of the routing tool's channel counters, a row per channel.
''' </summary>
Public Class LivewireStatistics
    Public Rows As New List(Of RowData)

    Public Class RowData
        Public RowIndex As Integer
        Public TxPkts As Integer
        Public TxErr As Integer
        Public RxPkts As Integer
        Public RxBytes As Long
        Public RxUlr As Integer
        Public RxOr As Integer
        Public RxsEqErr As Integer
    End Class
End Class
