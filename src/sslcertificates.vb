''' <summary>
''' Holds one certificate entry: a file name and its password, descriptive fields such as common
''' name, issuer, dates, key usage, strength, algorithm, serial and status, an active flag, and a
''' GUID assigned by the constructor. Nothing here reads the file, and callers fill in every field
''' other than the GUID.
''' </summary>
Public Class sslcertificates
    Private _filename As String
    Private _password As String

    Public Property _guid As String
    Public Property Id As Integer

    Public Property CommonName As String
    Public Property Organization As String
    Public Property Issuer As String
    Public Property IssueDate As Date
    Public Property ExpirationDate As Date
    Public Property KeyUsage As String
    Public Property EncryptionStrength As Integer
    Public Property SignatureAlgorithm As String
    Public Property SerialNumber As String
    Public Property Status As String
    Public Property isActive As Boolean = False

    Public Sub New()
        _guid = Guid.NewGuid.ToString
    End Sub

    Public Property Filename() As String
        Get
            Return Me._filename
        End Get
        Set(ByVal value As String)
            Me._filename = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me._password
        End Get
        Set(ByVal value As String)
            Me._password = value
        End Set
    End Property
End Class
