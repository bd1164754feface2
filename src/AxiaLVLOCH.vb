''' <summary>
''' Holds left and right string values under an integer id. Each property setter stores its value in
''' the public backing field and copies it to that side's state: l_low and l_clip feed leftstate,
''' r_low and r_clip feed rightstate, so each state is whichever of its pair was set last, starting
''' empty. Writing a backing field directly skips that copy.
''' </summary>
Public Class AxiaLVLOCH
    Public id As Integer
    Public _l_low As String = ""
    Public _l_clip As String = ""
    Public _r_low As String = ""
    Public _r_clip As String = ""
    Public Property l_low As String
        Get
            Return _l_low
        End Get
        Set(value As String)
            _l_low = value
            leftstate = value
        End Set
    End Property
    Public Property r_low As String
        Get
            Return _r_low
        End Get
        Set(value As String)
            _r_low = value
            rightstate = value
        End Set
    End Property
    Public Property r_clip As String
        Get
            Return _r_clip
        End Get
        Set(value As String)
            _r_clip = value
            rightstate = value
        End Set
    End Property
    Public Property l_clip As String
        Get
            Return _l_clip
        End Get
        Set(value As String)
            _l_clip = value
            leftstate = value
        End Set
    End Property


    Public leftstate As String = ""


    Public rightstate As String = ""

    Public Sub New(id As Integer)
        Me.id = id
    End Sub
End Class
