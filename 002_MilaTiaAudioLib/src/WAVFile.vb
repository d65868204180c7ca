Option Explicit On
Option Strict On

Public Class WAVFile
  Inherits AudioFileBase

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal bitsPerSample As Byte, ByVal sampleRate As Long, ByVal channels As Integer)
    MyBase.New(bitsPerSample, sampleRate, channels)
  End Sub

  Protected Overrides Function OnGetDataChunkID() As String
    Return "data"
  End Function

  Protected Overrides Function OnGetFormatChunkID() As String
    Return "fmt "
  End Function

  Protected Overrides Function OnGetHeaderChunk() As Byte()
    ' Returns a new twelve-byte array on each call, so a caller may change the returned bytes
    ' without affecting later calls.
    Return New Byte() {82, 73, 70, 70, 0, 0, 0, 0, 87, 65, 86, 69}
  End Function

  Protected Overrides Sub OnReadDataChunk(ByVal audioStreamReader As AudioStreamReader)
    ' The data chunk's byte length is turned into sample frames by integer division, first by
    ' m_WordLength and then by m_Channels; for example, 88200 bytes with a word length of 2 and 2
    ' channels gives 22050 frames, and any leftover bytes are dropped.
    Me.m_SampleFrames = audioStreamReader.ReadInt32 \ Me.m_WordLength \ Me.m_Channels
  End Sub

  Protected Overrides Sub OnReadFormatChunk(ByVal audioStreamReader As AudioStreamReader)
    ' Each read advances the stream, so the fields must be read in the same order
    ' OnWriteFormatChunk writes them: length, format tag, channels, sample rate, average bytes per
    ' second, block align, bits per sample.
    Dim chunkLength As Long = audioStreamReader.ReadInt32
    Dim wFormatTag As Short = audioStreamReader.ReadInt16
    Me.m_Channels = CByte(audioStreamReader.ReadInt16)
    Me.m_SampleRate = audioStreamReader.ReadInt32
    Dim dwAvgBytesPerSec As Long = audioStreamReader.ReadInt32
    Dim wBlockAlign As Short = audioStreamReader.ReadInt16
    Me.m_BitsPerSample = CByte(audioStreamReader.ReadInt16)
  End Sub

  Protected Overrides Sub OnWriteDataChunkHeader(ByVal audioStreamWriter As AudioStreamWriter)
    ' This is the inverse of OnReadDataChunk's division; CInt throws an OverflowException if the
    ' product exceeds Int32.MaxValue.
    audioStreamWriter.WriteInt32(CInt(Me.m_SampleFrames * Me.m_Channels * Me.m_WordLength))
  End Sub

  Protected Overrides Sub OnWriteUSample(ByVal audioStreamWriter As AudioStreamWriter, ByVal sample As Single)
    audioStreamWriter.WriteUSample(sample)
  End Sub

  Protected Overrides Sub OnWriteSample(ByVal audioStreamWriter As AudioStreamWriter, ByVal sample As Single)
    audioStreamWriter.WriteSample(sample)
  End Sub

  Protected Overrides Sub OnWriteFormatChunk(ByVal audioStreamWriter As AudioStreamWriter)
    ' 16 is the chunk body length and 1 is the PCM format tag; together they make the plain
    ' sixteen-byte format body that follows.
    audioStreamWriter.WriteInt32(16)
    audioStreamWriter.WriteInt16(1)
    audioStreamWriter.WriteInt16(Me.m_Channels)
    audioStreamWriter.WriteInt32(CInt(Me.m_SampleRate))

    ' The "/" here is floating-point division, so the block align is bytes per sample frame; for
    ' example, 2 channels at 16 bits give 4, and 44100 Hz then gives 176400 average bytes per
    ' second.
    Dim wBlockAlign As Short = CShort(Me.m_Channels * (Me.m_BitsPerSample / 8))
    Dim dwAvgBytesPerSec As Long = Me.m_SampleRate * wBlockAlign

    audioStreamWriter.WriteInt32(CInt(dwAvgBytesPerSec))
    audioStreamWriter.WriteInt16(wBlockAlign)
    audioStreamWriter.WriteInt16(Me.m_BitsPerSample)
  End Sub

  Protected Overrides Function OnGetFileType() As AudioFileType
    Return AudioFileType.WAV
  End Function

  Protected Overrides Function OnGetTempFile(ByVal bitsPerSample As Byte, ByVal sampleRate As Long, ByVal channels As Integer) As AudioFileBase
    Return New WAVFile(bitsPerSample, sampleRate, channels)
  End Function

  Protected Overrides Function OnReadSample(ByVal audioStreamReader As AudioStreamReader) As Single
    Return audioStreamReader.ReadSample
  End Function

  Protected Overrides Function OnReadUSample(ByVal audioStreamReader As AudioStreamReader) As Single
    Return audioStreamReader.ReadUSample
  End Function

  Protected Overrides Function OnGetHeaderSize() As Integer
    Return 36
  End Function

  ''' <summary>
  ''' BitConverter writes the bytes in the machine's byte order, which is little-endian on common
  ''' .NET platforms.
  ''' </summary>
  Protected Overrides Function OnGetFileSizeBytes(ByVal fileSize As Integer) As Byte()
    Return BitConverter.GetBytes(fileSize)
  End Function

End Class
