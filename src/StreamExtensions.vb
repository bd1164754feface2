' Reads a stream's contents into a byte array.
Imports System.IO

Public Module StreamExtensions
    Public Function ReadAllBytes(instream As Stream) As Byte()
        ' ToArray returns a MemoryStream's whole buffer whatever its position, while other streams
        ' are copied only from their current position.
        If TypeOf instream Is MemoryStream Then
            Return DirectCast(instream, MemoryStream).ToArray()
        End If

        Using memoryStream = New MemoryStream()
            instream.CopyTo(memoryStream)
            Return memoryStream.ToArray()
        End Using
    End Function
End Module
