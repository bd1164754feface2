Option Compare Text
Imports System.Text.RegularExpressions
Public Class AxiaDestination
    Public id As Integer


    Public lwch As String = ""


    Private _multicast As String = ""

    Public Property multicast() As String
        Get
            Return _multicast
        End Get
        Set
            Dim m As Match = Regex.Match(Value, "\<(.*?)\>")
            If m.Success Then
                dstname = m.Groups(1).Value
            End If
            Dim strippeddname As String = Regex.Replace(Value, "\<.*?\>", String.Empty)
            _multicast = strippeddname
            lwch = Helpers.get_livewirenumber(strippeddname)
            Dim parts() As String = Split(strippeddname, ".")

            ' A second part of 193 marks a backfeed. Unlike in sources, a non-numeric part clears
            ' the flag.
            If parts.Length > 1 AndAlso parts(1) = "193" Then
                backfeed = True
            Else
                backfeed = False
            End If

        End Set
    End Property

    Public name As String = ""

    Public backfeed As Boolean = False

    Public ougn As Integer


    ''' <summary>
    ''' Nullable, so ToString can tell an unset buffer from an explicit 0.
    ''' </summary>
    Public buff? As Double

    Public nchn As Integer

    Private _dstname As String

    Public Property dstname() As String
        Get
            Return _dstname
        End Get
        Set
            _dstname = Value
        End Set
    End Property


    Public Sub New(id As Integer, ByVal multicast As String, name As String, ougn As Integer, nchn As Integer, Optional ByVal buff? As Double = Nothing)

        Me.id = id
        ' Runs before multicast, so a bracketed name in the constructor argument is kept.
        Me.dstname = ""
        ' This goes through the property setter, so lwch, backfeed and any bracketed dstname are
        ' derived during construction.
        Me.multicast = multicast
        Me.name = name
        Me.ougn = ougn
        Me.nchn = nchn
        Me.buff = buff
    End Sub

    Public Overrides Function ToString() As String
        Dim mybuff As String
        If buff.HasValue Then
            ' Double formatting drops trailing zeros and follows the current culture, so 1.0
            ' prints as "1" and 2.5 may print with a comma.
            mybuff = buff.ToString()
        Else
            ' An unset BUFF is written as 0.0.
            mybuff = "0.0"
        End If
        ' ADDR writes the stripped multicast, so a bracketed name given on input never reaches
        ' this line.
        Return String.Format("DST {0} NAME:""{1}"" OUGN:{2} BUFF:{3} ADDR:""{4}"" NCHN:{5}", id, name, ougn, mybuff, multicast, nchn)
    End Function
End Class
