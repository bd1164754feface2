' Stand-in for the RTP packet reader of the NF library, which no registry serves: Data is the
' payload after the RTP header, its CSRC list and its extension.
Namespace Global.NF

    Public Class RTPPacket
        Public ReadOnly Data As Byte()

        Public Sub New(packet As Byte())
            Dim offset As Integer = 12 + 4 * (packet(0) And &HF)
            If (packet(0) And &H10) <> 0 Then
                offset += 4 + 4 * ((CInt(packet(offset + 2)) << 8) Or packet(offset + 3))
            End If
            Data = New Byte(packet.Length - offset - 1) {}
            Array.Copy(packet, offset, Data, 0, Data.Length)
        End Sub
    End Class

End Namespace
