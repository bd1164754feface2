' Converts between byte fields, Int32-packed IPv4 addresses and strings; GetIp and EncodeIp are
' inverses, each reversing BitConverter's byte order.
Imports System.Text
Imports System.Net
Public Class Common
    Public Shared Function GetString(ByVal msg As Byte()) As String
        Return Encoding.ASCII.GetString(msg).Replace(vbNullChar, "")
    End Function
    Public Shared Function GetIp(ByVal address As Int32) As Net.IPAddress
        ' On a little-endian machine 0x0A000001 becomes 10.0.0.1.
        Return New Net.IPAddress(BitConverter.GetBytes(address).Reverse.ToArray)
    End Function
    Public Shared Function ToLivewireAddress(axianum As Integer) As Net.IPAddress
        'convert axianum to axia address
        Dim axia1 As Integer
        Dim axia2 As Integer
        ' Splits the number into high and low bytes: 300 gives 1 and 44, so the address is
        ' 239.192.1.44.
        axia2 = axianum Mod 256
        axia1 = axianum \ 256
        Dim globalId As Integer
        globalId = axia1
        Return Net.IPAddress.Parse("239.192." & CStr(globalId) & "." & CStr(axia2))
    End Function
    Public Shared Function EncodeIp(ByVal ip As Net.IPAddress) As Int32
        Return BitConverter.ToInt32(ip.GetAddressBytes.Reverse.ToArray, 0)
    End Function
    Public Shared Function EncodeString(ByVal msg As String, ByVal count As Integer) As Byte()
        ' The padding count uses the character count: "ABC" with count 8 gives three data bytes,
        ' then five zeros.
        Dim padding As Byte() = New Byte(count - msg.Length - 1) {}
        Dim data As Byte() = Encoding.UTF8.GetBytes(msg)
        Dim buffer As Byte() = New Byte(padding.Length + data.Length - 1) {}
        data.CopyTo(buffer, 0)
        padding.CopyTo(buffer, data.Length)
        Return buffer

    End Function

End Class
