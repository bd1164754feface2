Imports System.Net
Imports log4net
Imports log4net.Appender
Imports log4net.Core
Imports log4net.Layout
Imports log4net.Repository.Hierarchy
Imports log4net.Util

Public Class Logger4net

    ''' <summary>
    ''' Gets or creates the named logger and casts it to the hierarchy Logger. The cast throws
    ''' InvalidCastException if the logger does not come from a hierarchy repository.
    ''' </summary>
    Public Sub AddAppender(loggerName As String, appender As IAppender)
        Dim log As ILog = LogManager.GetLogger(loggerName)
        CType(log.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(appender)
    End Sub

    Public Shared Sub AddAppender2(log As ILog, appender As IAppender)
        CType(log.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(appender)
    End Sub
    Public Shared Sub RemoveAppender2(log As ILog, appender As IAppender)
        CType(log.Logger, log4net.Repository.Hierarchy.Logger).RemoveAppender(appender)
    End Sub

    Public Shared Sub SetLevel(loggerName As String, levelName As String)
        Dim l As log4net.Repository.Hierarchy.Logger
        Dim log As ILog = LogManager.GetLogger(loggerName)
        l = CType(log.Logger, log4net.Repository.Hierarchy.Logger)
        ' levelName is looked up in the hierarchy's LevelMap, so it must be a registered level
        ' name such as DEBUG or INFO.
        l.Level = l.Hierarchy.LevelMap(levelName)
    End Sub

    Public Shared Function CreateFileAppender(name As String, fileName As String) As IAppender
        Dim appender As New RollingFileAppender()

        appender.Name = name
        appender.File = fileName
        appender.AppendToFile = True
        ' Rolls by date. Because StaticLogFileName is False and PreserveLogFileNameExtension is
        ' True, the date suffix goes before the file extension rather than after it.
        appender.RollingStyle = RollingFileAppender.RollingMode.Date
        appender.MaximumFileSize = "30000KB"
        appender.MaxSizeRollBackups = 10
        appender.DatePattern = "-yyyyMMdd"
        appender.StaticLogFileName = False
        appender.PreserveLogFileNameExtension = True

        Dim layout As New PatternLayout()
        layout.ConversionPattern = "%date [%-5level] - %message%newline"
        ' MinimalLock opens the file only for each write, so other processes can reach it between
        ' writes.
        appender.LockingModel = New FileAppender.MinimalLock()
        layout.ActivateOptions()

        appender.Layout = layout
        ' Called last, after every property and the layout are set, because log4net applies the
        ' settings when ActivateOptions runs.
        appender.ActivateOptions()

        Return appender
    End Function

    Public Shared Function CreateUDPAppender(name As String, remoteaddress As String, remoteport As String) As IAppender
        Try
            'We now have a DNS name, may need to lookup address
            Dim d As IPAddress = Nothing
            ' For a host name, TryParse leaves d as Nothing, which sends it to DNS; the first
            ' resolved address is then used, whether IPv4 or IPv6.
            IPAddress.TryParse(remoteaddress, d)

            If d Is Nothing Then
                Dim potentialhosts As IPHostEntry = Dns.GetHostEntry(remoteaddress)
                If potentialhosts.AddressList.Count > 0 Then
                    remoteaddress = potentialhosts.AddressList(0).ToString
                Else
                    Return Nothing
                End If
            End If

            Dim appender As New UdpAppender()

            appender.Name = name
            appender.RemoteAddress = IPAddress.Parse(remoteaddress)
            ' CInt throws on non-numeric text such as "abc"; the Catch turns that, like a DNS
            ' failure, into a Nothing return.
            appender.RemotePort = CInt(remoteport)
            appender.LocalPort = 0
            Dim layout As New PatternLayout()
            layout.ConversionPattern = "%date [%-5level] - %message%newline"

            layout.ActivateOptions()

            appender.Layout = layout
            appender.ActivateOptions()

            Return appender
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
