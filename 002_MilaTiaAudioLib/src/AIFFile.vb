Option Strict On

Imports MilaTia.Utilities
Imports System.BitConverter

''' <summary>
''' Represents an .AIF file.
''' </summary>
Public Class AIFFile
    Inherits MilaTia.AudioLib.AudioFileBase

#Region " Private Storage "
    ''' <summary>
    ''' Holds the bytes of the sound data chunk that lie beyond the sample data, so that
    ''' OnWriteDataChunkHeader can write them back unchanged.
    ''' </summary>
    Private m_DataChunkPadding As Byte()
    ''' <summary>
    ''' Count of those extra bytes; it stays 0 for a file built by a constructor, so no padding is
    ''' written for it.
    ''' </summary>
    Private m_DataChunkPaddingCount As Int64 = 0
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal bitsPerSample As Byte, ByVal sampleRate As Long, ByVal channels As Integer)
        MyBase.New(bitsPerSample, sampleRate, channels)
    End Sub

#End Region

#Region " Overrides "
    Protected Overrides Function OnGetDataChunkID() As String
        Return "SSND"
    End Function

    Protected Overrides Function OnGetFormatChunkID() As String
        Return "COMM"
    End Function

    Protected Overrides Function OnGetHeaderChunk() As Byte()
        'This is a little strange. Aiff apparently uses a different ID
        'for its main header depending on whether or not it supports
        'additional data in the chunk. This is only present to get things
        'working for basic files.
        Return New Byte() {70, 79, 82, 77, 0, 0, 103, 182, 65, 73, 70, 70}
    End Function

    Protected Overrides Sub OnReadDataChunk(ByVal audioStreamReader As AudioStreamReader)
        ' The three fields are read in the order OnWriteDataChunkHeader writes them, and the two
        ' fields after the size account for the 8 bytes subtracted below.
        Dim chunkSize As Long = audioStreamReader.ReadBigEndianInt32()
        Dim offset As Long = audioStreamReader.ReadBigEndianInt32()
        Dim blockSize As Long = audioStreamReader.ReadBigEndianInt32()

        ' This relies on m_SampleFrames, m_Channels and m_WordLength already being set, so the
        ' format chunk must be read first; for example, a size of 4012 with 1000 frames, 2
        ' channels and a word length of 2 gives 4004 - 4000 = 4 padding bytes.
        m_DataChunkPaddingCount = (chunkSize - 8) - (m_SampleFrames * m_Channels * m_WordLength)
        ' A count larger than the bytes left in the stream fails here, before any array is
        ' allocated.
        If m_DataChunkPaddingCount > audioStreamReader.BaseStream.Length - audioStreamReader.BaseStream.Position Then
            Throw New System.IO.InvalidDataException()
        End If
        ' The upper bound is the count minus 1, so a count of 0 gives an empty array.
        ReDim m_DataChunkPadding(CInt(m_DataChunkPaddingCount - 1))
        audioStreamReader.BaseStream.Read(m_DataChunkPadding, 0, CInt(m_DataChunkPaddingCount))
    End Sub

    Protected Overrides Sub OnReadFormatChunk(ByVal audioStreamReader As AudioStreamReader)
        Dim chunkLength As Long = audioStreamReader.ReadBigEndianInt32()
        'Flip Channels and Bits per sample to maintain consistency
        m_Channels = CByte(audioStreamReader.ReadBigEndianInt16())
        ' Fields are read in the same order and at the same widths as OnWriteFormatChunk writes
        ' them.
        m_SampleFrames = audioStreamReader.ReadBigEndianInt32()
        m_BitsPerSample = CByte(audioStreamReader.ReadBigEndianInt16())

        ' CLng rounds the floating sample rate to the nearest whole number rather than truncating
        ' it.
        m_SampleRate = CLng(audioStreamReader.ReadBigEndianLongDouble())
    End Sub

    Protected Overrides Sub OnWriteDataChunkHeader(ByVal audioStreamWriter As AudioStreamWriter)
        ' This is the reverse of the calculation on read: sample bytes plus 8 for the two fields
        ' below plus the kept padding. For example, 1000 frames × 2 channels × 2 bytes + 8 + 4
        ' gives 4012.
        audioStreamWriter.WriteBigEndianInt32(CInt((m_SampleFrames * m_Channels * m_WordLength) + 8 + m_DataChunkPaddingCount))
        audioStreamWriter.WriteBigEndianInt32(0) 'number of samples in option block
        audioStreamWriter.WriteBigEndianInt32(0) 'number of samples in data block
        If (m_DataChunkPaddingCount > 0) Then
            audioStreamWriter.BaseStream.Write(m_DataChunkPadding, 0, CInt(m_DataChunkPaddingCount))
        End If
    End Sub

    Protected Overrides Sub OnWriteUSample(ByVal audioStreamWriter As AudioStreamWriter, ByVal sample As Single)
        'Sign-magnitude bit depths of 16 or 24 will never occur here
        audioStreamWriter.WriteBigEndianUSample(sample)
    End Sub

    Protected Overrides Sub OnWriteSample(ByVal audioStreamWriter As AudioStreamWriter, ByVal sample As Single)
        'At time of writing, only sign-magnitude is supported.
        audioStreamWriter.WriteBigEndianUSample(sample)
    End Sub

    Protected Overrides Sub OnWriteFormatChunk(ByVal audioStreamWriter As AudioStreamWriter)
        ' 18 is the sum of 2 bytes for channels, 4 for frames, 2 for bits, and 10 for the
        ' extended-precision sample rate.
        audioStreamWriter.WriteBigEndianInt32(18) 'chunk length
        audioStreamWriter.WriteBigEndianInt16(m_Channels)
        audioStreamWriter.WriteBigEndianInt32(CInt(m_SampleFrames))
        audioStreamWriter.WriteBigEndianInt16(m_BitsPerSample)
        audioStreamWriter.WriteBigEndianLongDouble(m_SampleRate)
    End Sub

    Protected Overrides Function OnGetFileType() As AudioFileType
        Return AudioFileType.AIF
    End Function

    Protected Overrides Function OnGetTempFile(ByVal bitsPerSample As Byte, ByVal sampleRate As Long, ByVal channels As Integer) As AudioFileBase
        Return New AIFFile(bitsPerSample, sampleRate, channels)
    End Function

    Protected Overrides Function OnReadSample(ByVal audioStreamReader As AudioStreamReader) As Single
        ' Signed and unsigned reads both use the same big-endian unsigned routine.
        Return audioStreamReader.ReadBigEndianUSample()
    End Function

    Protected Overrides Function OnReadUSample(ByVal audioStreamReader As AudioStreamReader) As Single
        Return audioStreamReader.ReadBigEndianUSample()
    End Function

    Protected Overrides Function OnGetHeaderSize() As Integer
        Return 38
    End Function

    Protected Overrides Function OnGetFileSizeBytes(ByVal fileSize As Integer) As Byte()
        ' On a little-endian machine GetBytes puts the low byte first, so reversing it gives the
        ' big-endian order the rest of the header uses.
        Dim intBytes() As Byte = GetBytes(fileSize)
        Array.Reverse(intBytes)
        Return intBytes
    End Function

#End Region

End Class
