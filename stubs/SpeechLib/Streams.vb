' Stand-in for SAPI's SpeechLib: audio formats and the streams that DTtts uses. SpFileStream reads
' and writes real PCM WAV files; SpMMAudioOut stands in for the sound device and drops what it gets.

Public Class SpAudioFormat
    Private Shared ReadOnly Rates() As Integer = {8000, 11025, 12000, 16000, 22050, 24000, 32000, 44100, 48000}

    Public Property Type As SpeechAudioFormatType = SpeechAudioFormatType.SAFT22kHz16BitMono

    Friend ReadOnly Property SamplesPerSec As Integer
        Get
            Return Rates((Type - 4) \ 4)
        End Get
    End Property

    Friend ReadOnly Property BitsPerSample As Integer
        Get
            Return If((Type And 2) <> 0, 16, 8)
        End Get
    End Property

    Friend ReadOnly Property Channels As Integer
        Get
            Return 1 + (Type And 1)
        End Get
    End Property

    Friend ReadOnly Property BlockAlign As Integer
        Get
            Return Channels * BitsPerSample \ 8
        End Get
    End Property

    ''' <summary>
    ''' The format of a WAV header's rate, bits and channels; one with no SAPI type throws.
    ''' </summary>
    Friend Shared Function FromWave(ByVal rate As Integer, ByVal bits As Integer, ByVal channels As Integer) As SpAudioFormat
        Dim rateStep = Array.IndexOf(Rates, rate)
        If rateStep < 0 OrElse (bits <> 8 AndAlso bits <> 16) OrElse channels < 1 OrElse channels > 2 Then
            Throw New FormatException("The WAV file's format has no SpeechAudioFormatType.")
        End If
        Return New SpAudioFormat With {.Type = CType(4 + 4 * rateStep + If(bits = 16, 2, 0) + channels - 1, SpeechAudioFormatType)}
    End Function
End Class

Public Interface ISpeechBaseStream
    Property Format As SpAudioFormat
    ''' <summary>
    ''' Reads up to NumberOfBytes from the position into Buffer, sized to what was read.
    ''' </summary>
    Function Read(ByRef Buffer As Byte(), ByVal NumberOfBytes As Integer) As Integer
    Function Write(ByVal Buffer As Byte()) As Integer
    Function Seek(ByVal Position As Object, ByVal Origin As SpeechStreamSeekPositionType) As Object
End Interface

''' <summary>
''' What the streams share: an IO.Stream whose positions count from DataStart.
''' </summary>
Public MustInherit Class SpBaseStream
    Implements ISpeechBaseStream

    Friend Inner As IO.Stream = IO.Stream.Null
    Friend DataStart As Long

    Public Property Format As New SpAudioFormat Implements ISpeechBaseStream.Format

    Public Function Read(ByRef Buffer As Byte(), ByVal NumberOfBytes As Integer) As Integer Implements ISpeechBaseStream.Read
        ReDim Buffer(NumberOfBytes - 1)
        Read = Inner.Read(Buffer, 0, NumberOfBytes)
        ReDim Preserve Buffer(Read - 1)
    End Function

    Public Function Write(ByVal Buffer As Byte()) As Integer Implements ISpeechBaseStream.Write
        Inner.Write(Buffer, 0, Buffer.Length)
        Return Buffer.Length
    End Function

    Public Function Seek(ByVal Position As Object, ByVal Origin As SpeechStreamSeekPositionType) As Object Implements ISpeechBaseStream.Seek
        Dim from = If(Origin = SpeechStreamSeekPositionType.SSSPTRelativeToEnd, Inner.Length, DataStart)
        Return Inner.Seek(from + CLng(Position), IO.SeekOrigin.Begin) - DataStart
    End Function
End Class

''' <summary>
''' A PCM WAV file: written in Format, its header completed on Close; read with the Format of its
''' header. Positions count from the start of the data chunk.
''' </summary>
Public Class SpFileStream
    Inherits SpBaseStream

    Private writing As Boolean

    Public Sub Open(ByVal FileName As String, ByVal FileMode As SpeechStreamFileMode, ByVal DoEvents As Boolean)
        writing = (FileMode = SpeechStreamFileMode.SSFMCreateForWrite)
        If writing Then
            Inner = New IO.FileStream(FileName, IO.FileMode.Create)
            DataStart = 44
            Inner.Write(New Byte(43) {}, 0, 44)
            Return
        End If
        Inner = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim reader As New IO.BinaryReader(Inner)
        If Not Text.Encoding.ASCII.GetString(reader.ReadBytes(12)) Like "RIFF????WAVE" Then
            Throw New FormatException(FileName & " is not a WAV file.")
        End If
        Do
            Dim id = Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
            Dim size = reader.ReadInt32()
            If id = "data" Then Exit Do
            Dim chunk = reader.ReadBytes(size + (size And 1))
            If id = "fmt " Then Format = SpAudioFormat.FromWave(BitConverter.ToInt32(chunk, 4), BitConverter.ToInt16(chunk, 14), BitConverter.ToInt16(chunk, 2))
        Loop
        DataStart = Inner.Position
    End Sub

    Public Sub Close()
        If writing Then
            Dim size = CInt(Inner.Length - DataStart)
            Dim writer As New IO.BinaryWriter(Inner)
            Inner.Position = 0
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + size)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(Format.Channels))
            writer.Write(Format.SamplesPerSec)
            writer.Write(Format.SamplesPerSec * Format.BlockAlign)
            writer.Write(CShort(Format.BlockAlign))
            writer.Write(CShort(Format.BitsPerSample))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(size)
        End If
        Inner.Close()
    End Sub
End Class

''' <summary>
''' Bytes held as given, header and all; the caller sets Format.
''' </summary>
Public Class SpMemoryStream
    Inherits SpBaseStream

    Public Sub SetData(ByVal Data As Object)
        Inner = New IO.MemoryStream(CType(Data, Byte()))
    End Sub
End Class

''' <summary>
''' Stand-in for the sound device, a voice's first AudioOutputStream: there is no device here, so
''' what is written to it is dropped.
''' </summary>
Public Class SpMMAudioOut
    Inherits SpBaseStream
End Class
