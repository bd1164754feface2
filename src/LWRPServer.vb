''' <summary>
''' The service's shared logger, under the name LWRPStatsServer and rpsocket use.
''' </summary>
Public Module LWRPServer
    Public ReadOnly Property logger As log4net.ILog
        Get
            Return LivewireService.logger
        End Get
    End Property
End Module
