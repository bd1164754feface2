' Converts an RUDP message to and from bytes. The message has a fixed 16-byte header of
' 1+1+1+1+4+2+2+4 bytes, followed by a variable payload. The byte constructor reads the fields in
' the same order that ToBytes writes them, so one can rebuild the other's output. Multi-byte
' fields use big-endian order on the wire, and the shared helpers reverse bytes to convert to and
' from BitConverter's order on a little-endian machine.
Imports System.Text
Imports System.IO

' Carries the RUDP commands

Class RUDPPacket

    Private _Layer As Byte

    Private _MessageType As Byte
    Private _Payload As Byte
    Private _Version As Byte
    Private _MessageTid As UInt32

    Private _ResultPort As UInt16
    Private _LockId As UInt16
    Private _LockTid As UInt32

    Private _Data As Byte()

    ''' <summary>
    ''' The buffer must hold at least 16 bytes; a shorter one throws while the header fields are
    ''' read.
    ''' </summary>
    Sub New(bytes As Byte())
        Using mStream = New MemoryStream(bytes)

            Using reader = New BinaryReader(mStream)

                _Layer = reader.ReadByte()

                _MessageType = reader.ReadByte()
                _Payload = reader.ReadByte()
                _Version = reader.ReadByte()
                _MessageTid = ReadUInt32(reader)

                _ResultPort = ReadUInt16(reader)
                _LockId = ReadUInt16(reader)
                _LockTid = ReadUInt32(reader)

                ' Everything after the 16-byte header becomes Data; a buffer of exactly 16 bytes
                ' gives an empty array.
                _Data = reader.ReadBytes(Convert.ToInt32((mStream.Length - mStream.Position)))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The data array is stored by reference as passed, and ToBytes writes it after the header.
    ''' </summary>
    Sub New(layer As Byte, messageType As Byte, payload As Byte, version As Byte, messageTid As UInt32, resultPort As UInt16, lockId As UInt16, lockTid As UInt32, data As Byte())
        _Layer = layer
        _MessageType = messageType
        _Payload = payload
        _Version = version
        _MessageTid = messageTid
        _ResultPort = resultPort
        _LockId = lockId
        _LockTid = lockTid
        _Data = data
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("RUDP MsgId:{0}", _MessageTid)
    End Function

    Public Function ToBytes() As Byte()
        Using mStream = New MemoryStream()

            Using writer = New BinaryWriter(mStream)
                writer.Write(_Layer)
                writer.Write(_MessageType)
                writer.Write(_Payload)
                writer.Write(_Version)

                ' The helpers return Byte(), so BinaryWriter writes the raw bytes with no length
                ' prefix, keeping the header at exactly 16 bytes.
                writer.Write(WriteUInt32(_MessageTid))

                writer.Write(WriteUInt16(_ResultPort))
                writer.Write(WriteUInt16(_LockId))
                writer.Write(WriteUInt32(_LockTid))

                writer.Write(Data)

                ' ToArray is taken inside the Using blocks, before the writer and stream are
                ' disposed.
                Return mStream.ToArray()
            End Using
        End Using
    End Function

    Public ReadOnly Property Data() As Byte()
        Get
            Return _Data
        End Get
    End Property

    Public ReadOnly Property MessageID As UInt32
        Get
            Return _MessageTid
        End Get
    End Property

    ''' <summary>
    ''' Example: the wire bytes 0x01 0x02 become {0x02, 0x01} after reversing, which BitConverter
    ''' reads as 0x0102 = 258.
    ''' </summary>
    Protected Shared Function ReadUInt16(bin As BinaryReader) As UInt16
        Dim data As Byte() = bin.ReadBytes(2)
        Array.Reverse(data)
        Return BitConverter.ToUInt16(data, 0)
    End Function

    Protected Shared Function ReadUInt32(bin As BinaryReader) As UInt32
        Dim data As Byte() = bin.ReadBytes(4)
        Array.Reverse(data)
        Return BitConverter.ToUInt32(data, 0)
    End Function

    Protected Shared Function ReadUInt64(bin As BinaryReader) As UInt64
        Dim data As Byte() = bin.ReadBytes(8)
        Array.Reverse(data)
        Return BitConverter.ToUInt64(data, 0)
    End Function

    ''' <summary>
    ''' Example: 258 gives {0x02, 0x01} from GetBytes on a little-endian machine, and reversing
    ''' yields the big-endian wire order {0x01, 0x02}.
    ''' </summary>
    Protected Shared Function WriteUInt32(value As UInt32) As Byte()
        Dim data = BitConverter.GetBytes(value)
        Array.Reverse(data)
        Return data
    End Function

    Protected Shared Function WriteUInt16(value As UInt16) As Byte()
        Dim data = BitConverter.GetBytes(value)
        Array.Reverse(data)
        Return data
    End Function


End Class
