''' <summary>
''' Describes one audio input device by product name, product GUID string and channel count.
''' </summary>
Public Class WaveInDeviceInfo

    Public Property ProductName As String
    Public Property ProductGuid As String
    Public Property Channels As Integer

End Class
