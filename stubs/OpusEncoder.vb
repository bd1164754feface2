' Stand-in for FragLabs.Audio.Codecs' OpusEncoder, a wrapper of the native Opus library that no
' registry serves. It hands the encoding on to the managed Opus encoder of the Concentus package.
Namespace Global.FragLabs.Audio.Codecs

    Namespace Opus
        Public Enum Application
            Audio = Concentus.Enums.OpusApplication.OPUS_APPLICATION_AUDIO
        End Enum
    End Namespace

    Public Class OpusEncoder
        Private ReadOnly encoder As Concentus.Structs.OpusEncoder
        Private ReadOnly channels As Integer

        Private Sub New(sampleRate As Integer, channels As Integer, application As Opus.Application)
            encoder = New Concentus.Structs.OpusEncoder(sampleRate, channels, CType(application, Concentus.Enums.OpusApplication))
            Me.channels = channels
        End Sub

        Public Shared Function Create(sampleRate As Integer, channels As Integer, application As Opus.Application) As OpusEncoder
            Return New OpusEncoder(sampleRate, channels, application)
        End Function

        Public Property Bitrate As Integer
            Get
                Return encoder.Bitrate
            End Get
            Set(value As Integer)
                encoder.Bitrate = value
            End Set
        End Property

        ''' <summary>
        ''' The bytes of 16-bit PCM that hold frames samples of every channel.
        ''' </summary>
        Public Function FrameByteCount(frames As Integer) As Integer
            Return frames * channels * 2
        End Function

        ''' <summary>
        ''' Encodes length bytes of 16-bit little-endian PCM as one Opus packet, returned from index 0.
        ''' </summary>
        Public Function Encode(pcm As Byte(), length As Integer, ByRef encodedLength As Integer) As Byte()
            Dim samples(length \ 2 - 1) As Short
            Buffer.BlockCopy(pcm, 0, samples, 0, samples.Length * 2)
            Dim packet(3999) As Byte
            encodedLength = encoder.Encode(samples, 0, samples.Length \ channels, packet, 0, packet.Length)
            Return packet
        End Function
    End Class

End Namespace
