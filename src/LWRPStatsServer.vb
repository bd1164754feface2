' Polls a statistics snapshot once a second, but only while at least one client is connected. Each
' poll runs axialwrd.exe with "-stat" and parses its text output into 24 rows of counters.
' OnConnected and OnDisconnected keep the count that gates the timer callback. Each poll fills a
' new LivewireStatistics and assigns it to globalStats only after all 24 rows parse, so
' GlobalLWRPStatistics returns either the previous snapshot or a complete new one. Option Compare
' Text makes string comparisons such as value <> ":" case-insensitive.
Option Compare Text

Imports System.ServiceProcess
Imports log4net

Public Class LWRPStatsServer

    ''' <summary>
    ''' Number of connected clients, changed only by OnConnected and OnDisconnected; the timer
    ''' callback polls only while it is above zero.
    ''' </summary>
    Private ConnectedUsersCount As Integer = 0
    ''' <summary>
    ''' WithEvents is required for the Handles MyTimer.Elapsed clause on MyTimer_Elapsed to bind.
    ''' </summary>
    Private WithEvents MyTimer As System.Timers.Timer
    ''' <summary>
    ''' Latest parsed snapshot; it is replaced as a whole by each successful poll rather than edited
    ''' in place.
    ''' </summary>
    Private globalStats As New LivewireStatistics

    ''' <summary>
    ''' A value set here lasts only until the next successful poll, which assigns a new object over
    ''' it.
    ''' </summary>
    Public Property GlobalLWRPStatistics() As LivewireStatistics
        Get
            Return globalStats
        End Get
        Set(ByVal value As LivewireStatistics)
            globalStats = value
        End Set
    End Property

    Public Sub OnConnected()
        ConnectedUsersCount += 1
    End Sub

    Public Sub OnDisconnected()
        ' An extra disconnect at zero is ignored, so the count cannot go negative. Example: count
        ' 0, disconnect leaves it at 0, and one connect makes it 1 so polling resumes.
        If ConnectedUsersCount > 0 Then
            ConnectedUsersCount -= 1
        End If
    End Sub

    Public Sub New()
        ' 1000 ms interval; the timer starts here, so polling checks begin as soon as the object
        ' is constructed.
        MyTimer = New System.Timers.Timer(1000)
        ' AutoReset keeps Elapsed firing every second; System.Timers raises it on thread-pool
        ' threads, so a slow poll can overlap the next tick.
        MyTimer.AutoReset = True
        MyTimer.Start()
    End Sub

    Private Sub MyTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyTimer.Elapsed
        ' With no clients connected the external process is not launched at all, and globalStats
        ' keeps its last value.
        If ConnectedUsersCount > 0 Then
            GetLWRPStats()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the named service reports Running; any exception, such as the name
    ''' not matching an installed service, is logged at Debug level and treated as not running.
    ''' </summary>
    Private Function IsServiceRunning(serviceName As String) As Boolean
        Try
            Dim sc As New ServiceController(serviceName)
            Return sc.Status = ServiceControllerStatus.Running
        Catch ex As Exception
            LWRPServer.logger.Debug(ex.ToString())
            Return False
        End Try
    End Function

    Private Sub GetLWRPStats()
        Dim tempStats As New LivewireStatistics
        ' Two preconditions: the axialwrd service must be running, and no more than one axialwrd
        ' process may exist.
        If Not IsServiceRunning("axialwrd") Then
            LWRPServer.logger.Error("AxiaRouting Service Not Running")
            Return
        Else
            ' The "-stat" run below is itself an axialwrd process, so a poll still running from an
            ' earlier tick raises this count above one and this tick exits without starting
            ' another.
            If Process.GetProcessesByName("axialwrd").Length > 1 Then
                LWRPServer.logger.Error("Too Many AxiaLwrd.exe running - GetLWRPStats will bail")
                Return
            End If
        End If
        Try
            ' Fixed path under SysWOW64; if the file is absent, Start throws and the Catch below
            ' logs it.
            Dim startinfo As ProcessStartInfo = New ProcessStartInfo("C:\Windows\SysWOW64\axialwrd.exe")
            startinfo.Arguments = "-stat"
            ' Reading standard output requires redirecting it, and redirection requires
            ' UseShellExecute False.
            startinfo.RedirectStandardOutput = True
            startinfo.UseShellExecute = False
            startinfo.CreateNoWindow = True
            Using statProcess As New Process()
                statProcess.StartInfo = startinfo
                statProcess.Start()
                ' ReadToEnd blocks until the process closes its output. Empty lines are dropped,
                ' so the row indices below count only non-empty lines.
                Dim statoutput As String() = statProcess.StandardOutput.ReadToEnd().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                ' Index 5 is the sixth non-empty line and the first row of the first block of
                ' eight columns.
                Dim rowIndex As Integer = 5 ' Array Index ( minus One )
                'Row 6
                Dim TxPkts As String() = statoutput(rowIndex).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       ' Every row is parsed the same way: split on spaces, drop
                                       ' the first token (the row label), and remove lone ":"
                                       ' tokens, leaving the numeric columns. Example: "TxPkts :
                                       ' 10 20" becomes {"10", "20"}.
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim TxErr As String() = statoutput(rowIndex + 1).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                ' Offsets from the block start are +0, +1, +7, +8, +9, +10 and +17; the lines in
                ' between are not read.
                Dim RxPkts As String() = statoutput(rowIndex + 7).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxBytes As String() = statoutput(rowIndex + 8).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxUlr As String() = statoutput(rowIndex + 9).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxOr As String() = statoutput(rowIndex + 10).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxSeqErr As String() = statoutput(rowIndex + 17).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                'Row 25

                rowIndex = 24
                ' The second block starts at index 24, nineteen lines after the first, and is read
                ' with the same offsets.
                Dim TxPktsV2 As String() = statoutput(rowIndex).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim TxErrV2 As String() = statoutput(rowIndex + 1).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxPktsV2 As String() = statoutput(rowIndex + 7).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxBytesV2 As String() = statoutput(rowIndex + 8).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxUlrV2 As String() = statoutput(rowIndex + 9).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxOrV2 As String() = statoutput(rowIndex + 10).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxSeqErrV2 As String() = statoutput(rowIndex + 17).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                'Row 44

                rowIndex = 43
                ' The third block starts at index 43, again nineteen lines later, with the same
                ' offsets.
                Dim TxPktsV3 As String() = statoutput(rowIndex).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim TxErrV3 As String() = statoutput(rowIndex + 1).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxPktsV3 As String() = statoutput(rowIndex + 7).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxBytesV3 As String() = statoutput(rowIndex + 8).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxUlrV3 As String() = statoutput(rowIndex + 9).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxOrV3 As String() = statoutput(rowIndex + 10).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                Dim RxSeqErrV3 As String() = statoutput(rowIndex + 17).Split({" "}, StringSplitOptions.RemoveEmptyEntries) _
                    .Skip(1).Where(Function(value)
                                       Return value <> ":"
                                   End Function).ToArray()

                ' Column rowCounter of each row becomes one RowData. Every array needs at least
                ' eight entries, or the index throws and the Catch keeps the old snapshot.
                For rowCounter As Integer = 0 To 7
                    ' RxBytes is parsed as Long and the other counters as Integer, so a counter
                    ' above Integer.MaxValue throws OverflowException and the whole poll is
                    ' discarded.
                    Dim rowData As New LivewireStatistics.RowData With {
                    .RowIndex = rowCounter + 1,
                    .TxPkts = Integer.Parse(TxPkts(rowCounter)),
                    .TxErr = Integer.Parse(TxErr(rowCounter)),
                    .RxPkts = Integer.Parse(RxPkts(rowCounter)),
                    .RxBytes = Long.Parse(RxBytes(rowCounter)),
                    .RxUlr = Integer.Parse(RxUlr(rowCounter)),
                    .RxOr = Integer.Parse(RxOr(rowCounter)),
                    .RxsEqErr = Integer.Parse(RxSeqErr(rowCounter))
                }
                    tempStats.Rows.Add(rowData)
                Next
                ' Second block: columns 0 to 7 become RowIndex 9 to 16.
                For rowCounter As Integer = 0 To 7
                    Dim rowData As New LivewireStatistics.RowData With {
                    .RowIndex = rowCounter + 9,
                    .TxPkts = Integer.Parse(TxPktsV2(rowCounter)),
                    .TxErr = Integer.Parse(TxErrV2(rowCounter)),
                    .RxPkts = Integer.Parse(RxPktsV2(rowCounter)),
                    .RxBytes = Long.Parse(RxBytesV2(rowCounter)),
                    .RxUlr = Integer.Parse(RxUlrV2(rowCounter)),
                    .RxOr = Integer.Parse(RxOrV2(rowCounter)),
                    .RxsEqErr = Integer.Parse(RxSeqErrV2(rowCounter))
                }
                    tempStats.Rows.Add(rowData)
                Next
                ' Third block: columns 0 to 7 become RowIndex 17 to 24, giving 24 rows in total.
                For rowCounter As Integer = 0 To 7
                    Dim rowData As New LivewireStatistics.RowData With {
                .RowIndex = rowCounter + 17,
                .TxPkts = Integer.Parse(TxPktsV3(rowCounter)),
                .TxErr = Integer.Parse(TxErrV3(rowCounter)),
                .RxPkts = Integer.Parse(RxPktsV3(rowCounter)),
                .RxBytes = Long.Parse(RxBytesV3(rowCounter)),
                .RxUlr = Integer.Parse(RxUlrV3(rowCounter)),
                .RxOr = Integer.Parse(RxOrV3(rowCounter)),
                .RxsEqErr = Integer.Parse(RxSeqErrV3(rowCounter))
            }
                    tempStats.Rows.Add(rowData)
                Next
                ' Assigned only after all 24 rows are built, so a failure partway through leaves
                ' the previous snapshot untouched.
                globalStats = tempStats
            End Using
        Catch ex As Exception
            ' Any exception is logged only at Debug level, including missing lines, non-numeric
            ' text and a failed launch. globalStats keeps its prior value.
            LWRPServer.logger.Debug(ex.ToString())
        End Try
    End Sub

End Class
