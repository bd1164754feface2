''' <summary>
''' Holds the network and clock settings for one SET line and turns them into text on request. Each
''' property stores its value without any check. ToString reads all seven and formats them in one
''' fixed order.
''' </summary>
Public Class SetConfiguration


    Private _IPCLK_ADDR As String
    Private _ADIP As String
    Private _NIC_IPADDR As String
    Private _NIC_NAME As String
    ''' <summary>
    ''' Integers start at 0, so a setting never assigned prints the same as an explicit 0.
    ''' </summary>
    Private _PTP_DOM As Integer
    Private _RTP_IP_TOS As Integer
    Private _LWCLK_MODE As Integer

    Public Property IPCLK_ADDR() As String
        Get
            Return _IPCLK_ADDR
        End Get
        Set
            _IPCLK_ADDR = Value
        End Set
    End Property

    Public Property ADIP() As String
        Get
            Return _ADIP
        End Get
        Set
            _ADIP = Value
        End Set
    End Property

    Public Property NIC_IPADDR() As String
        Get
            Return _NIC_IPADDR
        End Get
        Set
            _NIC_IPADDR = Value
        End Set
    End Property

    Public Property NIC_NAME() As String
        Get
            Return _NIC_NAME
        End Get
        Set
            _NIC_NAME = Value
        End Set
    End Property

    Public Property PTP_DOM() As Integer
        Get
            Return _PTP_DOM
        End Get
        Set
            _PTP_DOM = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, so -1 prints as RTP_IP_TOS:-1 with no range check.
    ''' </summary>
    Public Property RTP_IP_TOS() As Integer
        Get
            Return _RTP_IP_TOS
        End Get
        Set
            _RTP_IP_TOS = Value
        End Set
    End Property

    Public Property LWCLK_MODE() As Integer
        Get
            Return _LWCLK_MODE
        End Get
        Set
            _LWCLK_MODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one SET line. Strings are quoted and numbers are not, so PTP_DOM 0 gives PTP_DOM:0.
    ''' An unset string prints as "", and quotes inside values are not escaped.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Placeholder indices must keep matching the argument order. Moving a key in the text
        ' without moving its argument writes the wrong value under that key.
        Return String.Format("SET IPCLK_ADDR:""{0}"" ADIP:""{1}"" NIC_IPADDR:""{2}"" NIC_NAME:""{3}"" PTP_DOM:{4} RTP_IP_TOS:{5} LWCLK_MODE:{6}", IPCLK_ADDR, ADIP, NIC_IPADDR, NIC_NAME, PTP_DOM, RTP_IP_TOS, LWCLK_MODE)
    End Function
End Class
