''' <summary>
''' Holds one source entry and renders it as a SRC line. Setting multicast is the only path that
''' derives lwch and the backfeed flag, and the constructor routes its argument through that setter.
''' ToString then writes the stored fields in a fixed key order, with its own conventions for
''' enabled and an unset rtpp.
''' </summary>
Public Class AxiaSource
    Public id As Integer

    Public enabled As Boolean = False


    Private _multicast As String = ""

    Public Property multicast() As String
        Get
            Return _multicast
        End Get
        Set
            _multicast = Value
            ' A Nothing multicast fails here, before lwch is updated.
            Dim split() As String = Value.Split(".")
            Dim secondOctet As Integer
            If split.Length > 1 Then
                If Int32.TryParse(split(1), secondOctet) Then
                    If secondOctet = 193 Then
                        isBackfeed = True
                    Else
                        isBackfeed = False
                    End If
                End If
            End If
            ' Recomputed on every set. Its setter is private, so only multicast changes it.
            lwch = Helpers.get_livewirenumber(Value)
        End Set
    End Property

    Public name As String = ""

    Public ingn As Integer

    Public nchn As Integer

    ''' <summary>
    ''' Nullable, so ToString can tell an unset RTPP from a real value.
    ''' </summary>
    Public rtpp? As Integer

    Public txto As Integer

    Public isBackfeed As Boolean = False


    Private _lwch As String = ""

    Public Property lwch() As String
        Get
            Return _lwch
        End Get
        Private Set
            _lwch = Value
        End Set
    End Property

    Public Sub New(id As Integer, enabled As Boolean, ByVal multicast As String, name As String, ingn As Integer, nchn As Integer, txto As Integer, Optional ByVal rtpp As Integer? = Nothing)

        Me.id = id
        Me.enabled = enabled
        ' This uses the property rather than the field, so isBackfeed and lwch are set as soon as
        ' the object exists.
        Me.multicast = multicast
        Me.name = name
        Me.ingn = ingn
        Me.nchn = nchn
        Me.rtpp = rtpp
        Me.txto = txto
    End Sub

    Public Overrides Function ToString() As String
        Dim myrtpp As String
        ' An unset RTPP is written as -1.
        If rtpp.HasValue Then
            myrtpp = rtpp.ToString()
        Else
            myrtpp = "-1"
        End If
        ' Enabled is written as 1 or 0.
        Return String.Format("SRC {0} PSNM:""{1}"" RTPE:{2} RTPA:""{3}"" INGN:{4} NCHN:{5} TXTO:{6} RTPP:{7}", id, name, If(enabled, "1", "0"), multicast, ingn, nchn, txto, myrtpp)
    End Function
End Class
