' Stand-in for the licensing library TreeksLicensingLibraryCore, the client of a licensing
' server that this machine cannot reach. It always refuses: MyLicense stays Nothing, every
' activation answers with a refusal, and Register registers nothing.
Namespace Global.TreeksLicensingLibraryCore

    Public Class TLLInterface
        Public Const Refusal As String = "Licensing server not available: activation refused."

        Public ReadOnly Property MyLicense As License = Nothing
        Public ReadOnly Property HWID As New HardwareID

        Public Sub New(initChunk As Byte(), passphrase As String, flag As Boolean)
        End Sub

        Public Function ActivateTrial(owner As String) As String
            Return Refusal
        End Function

        Public Function ActivateSerial(serial As String, name As String, company As String, email As String) As String
            Return Refusal
        End Function

        Public Sub Register(path As String)
        End Sub

        Public Class License
            Public IsDemo As Boolean
            Public OwnerName As String
            Public SerialNumber As String
            Public ExpirationDateEnabled As Boolean
            Public ExpirationDate As String
            Public AllowedFeatures As New List(Of String)
        End Class
    End Class

    Public Class HardwareID
        Public Function ActualHardwareID(flag As Boolean) As String
            Return Environment.MachineName
        End Function
    End Class

End Namespace
