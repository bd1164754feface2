' Reads and writes a tagged binary message: a 4-byte id, a big-endian 16-bit tag count, then for
' each tag a 4-byte name, a type byte and a value. GetCMsg wraps a buffer in a reader for the
' parsing constructor, which loops over the tags and hands each value to ReadValue, recursing
' through GetCMsg for nested messages. Packets built in code get their values through AddTag or
' AddTags, and ToBytes writes the Id and tags back out, with WriteValue choosing each type byte.
' Multi-byte numbers pass through the Read and Write helpers, which reverse byte order.
Option Compare Text
Imports System.IO
Imports System.Text

Public Class CMsgPacket
    ''' <summary>
    ''' Each member's number is the type byte on the wire and also its index into TypePrefix, so
    ''' [Byte] (7) gets the prefix "b".
    ''' </summary>
    Public Enum DataTypes As Byte
        None = 0
        DWordInt32 = &H1
        [String] = &H2
        ByteArray = &H3
        WordArray = &H4
        DWordArray = &H5
        NestMessage = &H6
        [Byte] = &H7
        WordInt16 = &H8
        QWordInt64 = &H9
    End Enum
    Private Shared ReadOnly SPECIALTAG1 As String = Encoding.Default.GetString(New Byte() {255, 255, 255, 255}) ' indicates NULL
    Friend Shared ReadOnly SPECIALTAG2 As String = Encoding.Default.GetString(New Byte() {255, 255, 255, 254}) ' indicates START of a list
    Public ReadOnly Values As New Dictionary(Of String, Object)()
    ''' <summary>
    ''' The parsing constructor puts the entry at a type byte's index in front of the tag name, so
    ''' type 2 gives "s"; AddTag reads the same letters back off the front of a tag.
    ''' </summary>
    Public TypePrefix As String() = {"n", "d", "s", "bv", "wv", "dv", "m", "b", "w", "q"}
    ''' <summary>
    ''' Parses a whole buffer as one message; the reader and stream are disposed once the
    ''' constructor returns, so the packet holds no reference to them.
    ''' </summary>
    Public Shared Function GetCMsg(bytes As Byte()) As CMsgPacket
        Using stream = New MemoryStream(bytes)
            Using reader = New BinaryReader(stream)
                Return New CMsgPacket(reader)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' The same fixed 4 bytes serve as the message id and as each tag name; near the end of the
    ''' stream ReadBytes returns fewer bytes and the string is shorter.
    ''' </summary>
    Protected Shared Function ReadHeader(bin As BinaryReader) As String
        Return Encoding.Default.GetString(bin.ReadBytes(4))
    End Function
    Friend Shared Function ReadValue(bin As BinaryReader) As Object
        ' The type byte is consumed here, so the caller must leave the stream on it; the
        ' constructor steps back one byte for this.
        Dim dataType = DirectCast(bin.ReadByte(), DataTypes)
        Select Case dataType
            Case DataTypes.None
                Return Nothing
            Case DataTypes.Byte
                Return bin.ReadByte
            Case DataTypes.DWordInt32
                Return ReadInt32(bin)
            Case DataTypes.String
                Dim len = ReadInt16(bin)
                Return Encoding.Default.GetString(bin.ReadBytes(len))
            Case DataTypes.ByteArray
                Dim len = ReadInt16(bin)
                Return bin.ReadBytes(len)
            ' Type bytes 49 and 78 have no enum member and are read like ByteArray: a big-endian
            ' length, then that many raw bytes.
            Case CType(49, DataTypes), CType(78, DataTypes)
                Dim len = ReadInt16(bin)
                Return bin.ReadBytes(len)
            Case DataTypes.WordInt16
                Return ReadInt16(bin)
            ' Reads one big-endian signed 16-bit value through ReadInt16Array, with no length in
            ' front.
            Case DataTypes.WordArray
                Return ReadInt16Array(bin)
            ' Only the nested message's length is returned; the constructor reads that many bytes
            ' itself and parses them with GetCMsg.
            Case DataTypes.NestMessage
                Return ReadInt16(bin)
            Case DataTypes.QWordInt64
                Return ReadInt64(bin)
            ' Any other type byte, including DWordArray (5), stops parsing with
            ' NotSupportedException.
            Case Else
                Throw New NotSupportedException($"Data type '{dataType}' not known")
        End Select
    End Function
    Protected Shared Function ReadInt16(bin As BinaryReader) As UInt16
        Dim bytes = bin.ReadBytes(2)
        ' Wire order is big-endian; reversing gives the order BitConverter uses on a little-endian
        ' machine, so 00 05 reads as 5. Returning UInt16 lets lengths reach 65535.
        Array.Reverse(bytes)
        Return BitConverter.ToUInt16(bytes, 0)
    End Function
    Protected Shared Function ReadInt16Array(bin As BinaryReader) As Short
        Dim bytes = bin.ReadBytes(2)
        Array.Reverse(bytes)
        Return BitConverter.ToInt16(bytes, 0)
    End Function
    Protected Shared Function ReadInt32(bin As BinaryReader) As Int32
        Dim bytes = bin.ReadBytes(4)
        Array.Reverse(bytes)
        Return BitConverter.ToInt32(bytes, 0)
    End Function
    Protected Shared Function ReadInt64(bin As BinaryReader) As Int64
        Dim bytes = bin.ReadBytes(8)
        Array.Reverse(bytes)
        Return BitConverter.ToInt64(bytes, 0)
    End Function
    ''' <summary>
    ''' Mirrors the readers: GetBytes gives machine order and the reverse writes big-endian, so 5
    ''' goes out as 00 05.
    ''' </summary>
    Protected Shared Sub WriteInt16(bin As BinaryWriter, value As Int16)
        Dim bytes = BitConverter.GetBytes(value)
        Array.Reverse(bytes)
        bin.Write(bytes)
    End Sub
    Protected Shared Sub WriteInt32(bin As BinaryWriter, value As Int32)
        Dim bytes = BitConverter.GetBytes(value)
        Array.Reverse(bytes)
        bin.Write(bytes)
    End Sub
    Protected Shared Sub WriteInt64(bin As BinaryWriter, value As Int64)
        Dim bytes = BitConverter.GetBytes(value)
        Array.Reverse(bytes)
        bin.Write(bytes)
    End Sub

    ''' <summary>
    ''' The reader must sit at the start of a message; on return it sits just past the last tag,
    ''' which for a nested message is the end of its slice.
    ''' </summary>
    Protected Sub New(bin As BinaryReader)
        Id = ReadHeader(bin)
        ' ReadInt16 gives a UInt16 and subtracting the Integer 1 yields an Integer, so a count of
        ' 0 becomes -1 and the loop never runs, while a count of 3 runs i from 0 to 2.
        Dim tagCount = ReadInt16(bin) - 1
        For i = 0 To tagCount
            Dim tagName = ReadHeader(bin)
            Dim dataType = CType(bin.ReadByte(), DataTypes)
            ' Types below 10 get their TypePrefix letter, so a String tag named "Name" becomes key
            ' "sName"; type bytes of 10 or more, such as 49, get "?".
            If dataType < TypePrefix.Length Then
                tagName = $"{TypePrefix(dataType)}{tagName}"
            Else
                tagName = $"?{tagName}"
            End If

            ' Steps back over the type byte so ReadValue can read it again to choose its branch.
            bin.BaseStream.Position -= 1
            If dataType = DataTypes.NestMessage Then
                ' ReadValue consumes the type byte and the length; the next len bytes are the
                ' nested message, parsed into its own packet.
                Dim len = Convert.ToUInt16(ReadValue(bin))
                Dim cMsg = GetCMsg(bin.ReadBytes(len))
                ' Here and below, two tags with the same name and type give the same key, and
                ' Dictionary.Add throws ArgumentException.
                Values.Add(tagName, cMsg)
            Else
                If dataType = DataTypes.None Then
                    ' The type byte stepped back over is read again; the tag has no value.
                    bin.ReadByte()
                Else
                    Values.Add(tagName, ReadValue(bin))
                End If

            End If
        Next
    End Sub
    Public Sub New(id As String)
        Me.Id = id
    End Sub
    ''' <summary>
    ''' values is an n-by-2 array of prefixed tag and value, handed to AddTags.
    ''' </summary>
    Public Sub New(id As String, values As Object(,))
        Me.Id = id
        AddTags(values)
    End Sub

    Public ReadOnly Id As String
    ''' <summary>
    ''' Formats each entry by kind: nulls as "key=NULL" with leading spaces, nested packets
    ''' recursively inside angle brackets, byte arrays as hex with type and length, and anything
    ''' else with its runtime type; the trailing ", " is trimmed.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim tags As New Text.StringBuilder
        For Each kvp As KeyValuePair(Of String, Object) In Values
            If kvp.Value Is Nothing Then
                tags.AppendFormat("    {0}=NULL, ", kvp.Key)
            ElseIf TypeOf kvp.Value Is CMsgPacket Then
                tags.AppendFormat("<{0}={1}>, ", kvp.Key, kvp.Value)
            ElseIf TypeOf kvp.Value Is Byte() Then
                Dim b As Byte() = CType(kvp.Value, Byte())
                tags.AppendFormat("{0}={1}({2}({3})), ", kvp.Key, BitConverter.ToString(b), b.GetType.ToString, b.Length)

            Else
                tags.AppendFormat("{0}={1}({2}), ", kvp.Key, kvp.Value, kvp.Value.GetType.ToString)
            End If
        Next
        Return $"CMsg ID={Id}, {tags.ToString.TrimEnd(","c, " "c)}"
    End Function
    ''' <summary>
    ''' Writes the layout the parsing constructor reads: the Id bytes with no length, so only a
    ''' 4-byte Id lines up with ReadHeader, then the tag count and each key's raw bytes followed by
    ''' its typed value.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Using stream = New MemoryStream()
            Using writer = New BinaryWriter(stream)
                writer.Write(Encoding.Default.GetBytes(Id))
                ' Convert.ToInt16 throws OverflowException above 32767 tags.
                Dim tagCount = Convert.ToInt16(Me.Values.Count())
                WriteInt16(writer, tagCount)
                For Each kvp In Values
                    writer.Write(Encoding.Default.GetBytes(kvp.Key))
                    WriteValue(writer, kvp.Value)

                Next
                Return stream.ToArray
            End Using
        End Using
    End Function
    ''' <summary>
    ''' The last four characters are the name and everything before them is the type prefix, so
    ''' "wvABCD" splits into "wv" and "ABCD"; a 4-character tag leaves an empty prefix and throws
    ''' NotSupportedException, and a shorter one makes Substring throw. Option Compare Text makes
    ''' the prefix match case-insensitive.
    ''' </summary>
    Public Sub AddTag(tag As String, value As Object)
        Dim type As String = tag.Substring(0, tag.Length - 4)
        Dim name As String = tag.Substring(type.Length, 4)
        If type = "b" Then
            ' For the scalar prefixes, the conversion yields the type whose WriteValue branch
            ' writes the matching type byte, e.g. "d" gives Int32 and DWordInt32.
            value = Convert.ToByte(value)
        ElseIf type = "w" Then
            value = CShort(value)
        ElseIf type = "wv" Then
            value = CType(value, Short())
        ElseIf type = "s" Then
            value = Convert.ToString(value)
        ElseIf type = "bv" Then
            value = CType(value, Byte())
        ElseIf type = "d" Then
            value = CInt(value)
        ElseIf type = "dv" Then
            value = CType(value, Integer())
        ElseIf type = "m" Then
            value = CType(value, CMsgPacket)
        ElseIf type = "q" Then
            value = CLng(value)
        Else
            Throw New NotSupportedException($"No data type prefix on tag '{tag}'")
        End If
        ' Keys stored here are the bare name, unlike the prefixed keys from the parsing
        ' constructor.
        Values.Add(name, value)
    End Sub
    Public Sub AddTags(values As Object(,))
        For i = 0 To values.GetLength(0) - 1
            AddTag(Convert.ToString(values(i, 0)), values(i, 1))
        Next
    End Sub
    ''' <summary>
    ''' Throws KeyNotFoundException for a missing key; a stored Nothing comes back as an empty
    ''' string.
    ''' </summary>
    Public Function getTagValueString(tag As String) As String
        Return Convert.ToString(Values(tag))
    End Function
    Public Function getTagValueByteArray(tag As String) As Byte()
        ' Throws InvalidCastException if the value is not a Byte(); a stored Nothing returns
        ' Nothing.
        Return CType(Values(tag), Byte())
    End Function

    ''' <summary>
    ''' A UInt16 is written as its two bytes; the other unsigned values go through the signed
    ''' conversions, which throw OverflowException past the signed maximum.
    ''' </summary>
    Friend Shared Sub WriteValue(bin As BinaryWriter, value As Object)
        If value Is Nothing Then
            bin.Write(CByte(DataTypes.None))
        ElseIf TypeOf value Is Byte Then
            bin.Write(CByte(DataTypes.Byte))
            bin.Write(Convert.ToByte(value))
        ElseIf TypeOf value Is UInt16 Then
            bin.Write(CByte(DataTypes.WordInt16))
            ' The UInt16 bits are reinterpreted as Int16 rather than converted, so 65535 becomes
            ' -1 and goes out as FF FF, which ReadInt16 reads back as 65535.
            WriteInt16(bin, BitConverter.ToInt16(BitConverter.GetBytes(CUShort(value)), 0))
        ElseIf TypeOf value Is Int16 Then
            bin.Write(CByte(DataTypes.WordInt16))
            WriteInt16(bin, Convert.ToInt16(value))
        ElseIf TypeOf value Is UInt32 Then
            bin.Write(CByte(DataTypes.DWordInt32))
            WriteInt32(bin, Convert.ToInt32(value))
        ElseIf TypeOf value Is Int32 Then
            bin.Write(CByte(DataTypes.DWordInt32))
            WriteInt32(bin, Convert.ToInt32(value))
        ElseIf TypeOf value Is UInt64 Then
            bin.Write(CByte(DataTypes.QWordInt64))
            WriteInt64(bin, Convert.ToInt64(value))
        ElseIf TypeOf value Is Int64 Then
            bin.Write(CByte(DataTypes.QWordInt64))
            WriteInt64(bin, Convert.ToInt64(value))
        ElseIf TypeOf value Is String Then
            bin.Write(CByte(DataTypes.String))
            Dim temp As String = CType(value, String)
            ' The length is the character count, and ReadValue reads that many bytes back.
            Dim len = Convert.ToInt16(temp.Length)
            WriteInt16(bin, len)
            bin.Write(Encoding.Default.GetBytes(temp))
        ElseIf TypeOf value Is Byte() Then
            bin.Write(CByte(DataTypes.ByteArray))
            Dim temp As Byte() = CType(value, Byte())
            Dim len = Convert.ToInt16(temp.Length)
            WriteInt16(bin, len)
            bin.Write(temp)
        ElseIf TypeOf value Is CMsgPacket Then
            bin.Write(CByte(DataTypes.NestMessage))
            ' The nested packet is serialised first so its byte length can go in front; lengths
            ' above 32767 make Convert.ToInt16 throw.
            Dim temp As Byte() = CType(value, CMsgPacket).ToBytes()
            Dim len = Convert.ToInt16(temp.Length)
            WriteInt16(bin, len)
            bin.Write(temp)
        Else
            Throw New NotSupportedException(String.Format("Data type '{0}' not known", value.GetType()))
        End If
    End Sub

End Class
