Option Strict On
Imports MilaTia.Utilities
Public MustInherit Class AudioFileBase
    Implements IDisposable

    ''' <summary>
    ''' An enumeration of currently supported audio file types.
    ''' </summary>
    Public Enum AudioFileType
        Unknown
        WAV
        AIF
    End Enum

    Protected m_BitsPerSample As Byte
    Protected m_SampleRate As Int64
    Protected m_Channels As Byte = 1
    Protected m_WordLength As Byte
    Protected m_SampleFrames As Int64
    Protected m_FileName As String
    Protected m_DataChunkStartIndex As Int64
    Protected m_Samples As Single(,)
    Protected m_PostHeaderChunkBytes As Byte()
    Protected m_PostFormatChunkBytes As Byte()
    Protected m_PostDataChunkBytes As Byte()
    Private m_MaxSample As Single

#Region " Abstract Methods "
    Protected MustOverride Function OnGetHeaderChunk() As Byte()

    Protected MustOverride Sub OnReadFormatChunk(ByVal audioStreamReader As AudioStreamReader)

    Protected MustOverride Sub OnReadDataChunk(ByVal audioStreamReader As AudioStreamReader)

    Protected MustOverride Sub OnWriteFormatChunk(ByVal audioStreamWriter As AudioStreamWriter)

    Protected MustOverride Sub OnWriteDataChunkHeader(ByVal audioStreamWriter As AudioStreamWriter)

    Protected MustOverride Function OnGetFormatChunkID() As String

    Protected MustOverride Function OnGetDataChunkID() As String

    ''' <summary>Retrieves the AudioFileType enum for the current instance.
    ''' </summary>
    ''' <value>The AudioFileType enum for the current instance.</value>
    Protected MustOverride Function OnGetFileType() As AudioFileType

    ''' <summary>Returns a temporary file of the same type as the implementing
    ''' instance for use during resampling and clip generation.
    ''' </summary>
    ''' <returns>An AudioFileBase implementation of matching type to the 
    ''' current instance.</returns>
    Protected MustOverride Function OnGetTempFile(ByVal bitsPerSample As Byte, _
        ByVal sampleRate As Long, ByVal channels As Integer) As AudioFileBase

    Protected MustOverride Sub OnWriteSample(ByVal audioStreamWriter As AudioStreamWriter, ByVal sample As Single)

    Protected MustOverride Sub OnWriteUSample(ByVal audioStreamWriter As AudioStreamWriter, ByVal sample As Single)

    Protected MustOverride Function OnReadSample(ByVal audioStreamReader As AudioStreamReader) As Single

    Protected MustOverride Function OnReadUSample(ByVal audioStreamReader As AudioStreamReader) As Single

    Protected MustOverride Function OnGetHeaderSize() As Integer

    Protected MustOverride Function OnGetFileSizeBytes(ByVal fileSize As Integer) As Byte()
#End Region

#Region " Properties "
    ''' <summary>Returns the number of channels in the audio file.</summary>
    ''' <value>The number of channels in the sound file.</value>
    Public ReadOnly Property Channels() As Byte
        Get
            Return m_Channels
        End Get
    End Property

    ''' <summary>Returns the sample rate of the audio file.</summary>
    ''' <value>The sample rate of the sound file.</value>
    Public ReadOnly Property SampleRate() As Long
        Get
            Return m_SampleRate
        End Get
    End Property

    ''' <summary>Returns the bit-depth of the audio file.</summary>
    ''' <value>The bit-depth of the sound file.</value>
    Public ReadOnly Property BitsPerSample() As Byte
        Get
            Return m_BitsPerSample
        End Get
    End Property

    ''' <summary>Returns the word length, in bytes. The word length will be one (8 bit samples) 
    ''' or two (16 bit samples) or three (24 bit samples).
    ''' </summary>
    ''' <value>The number of bytes required to store one sample, in bytes.</value>
    Public ReadOnly Property WordLength() As Byte
        Get
            Return m_WordLength
        End Get
    End Property

    ''' <summary>Returns the AudioFileType, as an enum value, of the current instance.
    ''' </summary>
    ''' <value>The fileType, as an enumeration value.</value>
    Public ReadOnly Property FileType() As AudioFileType
        Get
            Return OnGetFileType()
        End Get
    End Property

    ''' <summary>Returns the duration of the audio file as a string.</summary>
    ''' <value>Currently always an empty string.</value>
    Public ReadOnly Property Duration() As String
        Get
            If m_SampleFrames > 0 Then
                Return String.Empty
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>Returns the highest sample value in the current instance.
    ''' </summary>
    ''' <value>The highest sample value.</value>
    Public ReadOnly Property MaxSample() As Single
        Get
            Return m_MaxSample
        End Get
    End Property
    ''' <summary>Returns the entire path to the current instance, as a string.
    ''' </summary>
    ''' <value>A string representing the full file path.</value>
    Public ReadOnly Property FileName() As String
        Get
            Return m_FileName
        End Get
    End Property

    ''' <summary>Returns the filename (without path) of the current instance.
    ''' </summary>
    ''' <value>The short filename of the current instance.</value>
    Public ReadOnly Property ShortFileName() As String
        Get
            Return System.IO.Path.GetFileName(m_FileName)
        End Get
    End Property

    ''' <summary>Get/set the samples.</summary>
    ''' <value>
    ''' <para>When setting, If null, sets SampleFrames to zero.</para>
    ''' <para>When getting, if the file has not yet been loaded, it
    ''' will be loaded from disk and stored in an internal array.
    ''' ANY value may be used. To remove the samples from memory, set
    ''' to null.</para>
    ''' </value>
    Public Property Samples() As Single(,)
        Get
            If m_Samples Is Nothing Then
                m_Samples = GetSamples()
            End If
            Return m_Samples
        End Get
        Set(ByVal value As Single(,))
            m_Samples = value
            If m_Samples Is Nothing Then
                m_SampleFrames = 0
            Else
                m_SampleFrames = m_Samples.Length \ m_Channels
            End If
        End Set
    End Property

    ''' <summary>Returns the number of samples per channel in the current instance.
    ''' </summary>
    ''' <value>The number of samples per channel in the current instance.</value>
    Public ReadOnly Property SampleFrames() As Integer
        Get
            Return CInt(m_SampleFrames)
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal bitsPerSample As Byte, ByVal sampleRate As Long, ByVal channels As Integer)
        m_BitsPerSample = bitsPerSample
        m_SampleRate = sampleRate
        m_Channels = CByte(channels)
        m_WordLength = CByte(m_BitsPerSample / 8)
    End Sub
#End Region

#Region " Methods "
    ''' <summary>Opens a sound file from disk.</summary>
    ''' <param name="fileName">The absolute filepath, as a string.</param>
    Public Overridable Sub Open(ByVal fileName As String)
        m_FileName = fileName
        'Open File Stream 
        Dim fileStream As New System.IO.FileStream(m_FileName, IO.FileMode.Open, IO.FileAccess.Read)
        Try
            'open stream reader and read header sequentially :) 
            Dim audioStreamReader As New AudioStreamReader(fileStream, m_WordLength)

            Dim chunkID As String = audioStreamReader.ReadString(4)
            Dim fileSize As Long = audioStreamReader.ReadInt32()
            Dim fileFormat As String = audioStreamReader.ReadString(4)

            m_PostHeaderChunkBytes = MoveToNextChunk(OnGetFormatChunkID(), audioStreamReader)
            OnReadFormatChunk(audioStreamReader)
            'Recompute the wordLength
            m_WordLength = CByte(m_BitsPerSample \ 8)
            m_PostFormatChunkBytes = MoveToNextChunk(OnGetDataChunkID(), audioStreamReader)
            OnReadDataChunk(audioStreamReader)

            m_DataChunkStartIndex = fileStream.Position

            'work out padding
            Dim paddingCount As Long = fileStream.Length - (m_DataChunkStartIndex + (m_SampleFrames * m_Channels * m_WordLength))
            If paddingCount > 0 Then
                ReDim m_PostDataChunkBytes(CInt(paddingCount - 1))
                fileStream.Position += (m_SampleFrames * m_Channels * m_WordLength)
                fileStream.Read(m_PostDataChunkBytes, 0, CInt(paddingCount))
            End If
        Finally
            fileStream.Close()
        End Try

    End Sub

    ''' <summary>Saves a sound file to disk.</summary>
    ''' <param name="fileName">The absolute filepath, as a string.</param>
    Public Overridable Sub Save(ByVal fileName As String)
        If (m_Samples Is Nothing) AndAlso (m_FileName <> fileName) Then
            m_Samples = GetSamples()
        ElseIf (m_Samples Is Nothing) Then
            Exit Sub
        End If

        m_FileName = fileName
        'just in case a file with this name already exists
        If IO.File.Exists(fileName) = True Then
            IO.File.Delete(fileName)
        End If

        Dim fs As New System.IO.FileStream(m_FileName, IO.FileMode.CreateNew)
        'Write header
        WriteHeadersToStream(fs)
        'Write Data
        WriteDataToStream(fs)
        fs.Close()
    End Sub

    ''' <summary>Returns an array of resampled audio data, indexed by
    ''' channel and sample.
    ''' </summary>
    ''' <param name="sampleRate">The required sample rate.</param>
    ''' <returns>The resampled samples as a float array.</returns>
    ''' <remarks>This implementation uses the floor method of resampling. 
    ''' Audio resampling should really use accurate polyphase
    ''' interpolating filters, otherwise aliasing effects will contaminate
    ''' the original signal. For the purposes of this library, however, 
    ''' distortion is not generally an issue.
    ''' </remarks>
    Public Function GetResamples(ByVal sampleRate As Long) As Single(,)
        If (m_Samples Is Nothing) AndAlso m_FileName <> String.Empty Then
            m_Samples = GetSamples()
        ElseIf (m_Samples Is Nothing) Then
            Return Nothing
        End If

        If sampleRate = m_SampleRate Then
            Return m_Samples
        Else
            Dim srRatio As Single = CSng(sampleRate / m_SampleRate)
            Dim inIndex As Long = 0
            'Create output stream
            Dim resampledSamples(m_Channels - 1, CInt(m_SampleFrames * srRatio)) As Single
            Dim lastSampleIndex As Long = m_SampleFrames - 1

            For i As Long = 0 To CLng(resampledSamples.Length / m_Channels - 1)
                For j As Integer = 0 To (m_Channels - 1)
                    inIndex = CLng(Math.Min(i / srRatio, lastSampleIndex))
                    resampledSamples(j, CInt(i)) = m_Samples(j, CInt(inIndex))
                Next
            Next
            Return resampledSamples
        End If
    End Function

    Public Function ToStream() As IO.Stream
        Dim ms As New IO.MemoryStream
        WriteHeadersToStream(ms)
        WriteDataToStream(ms)
        ms.Position = 0

        Return ms
    End Function

    Public Function SamplesToStream() As IO.Stream
        If (m_Samples Is Nothing) Then
            m_Samples = GetSamples()
        End If
        Dim ms As New IO.MemoryStream
        WriteDataToStream(ms)
        ms.Position = 0
        Return ms
    End Function

    ''' <summary>Removes all data that is being stored in the current instance.
    ''' </summary>
    ''' <remarks>Note that unless Save() is first called, all details
    ''' used to reinitialise will be lost. Therefore only call this method
    ''' once pending changes to the current instance have been saved.
    ''' </remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Samples = Nothing
        m_PostHeaderChunkBytes = Nothing
        m_PostFormatChunkBytes = Nothing
        m_PostDataChunkBytes = Nothing
    End Sub

    ''' <summary>Extracts the highest sample value in a given range.</summary>
    ''' <param name="centreIndex">The index of the required sample in the 
    ''' Samples array.</param>
    ''' <param name="range">The range around the required sample to sample.
    ''' </param>
    ''' <returns>The value of the highest sample encountered.</returns>
    ''' <remarks>Use this method to extract the highest sample value at a given
    ''' point in the audio file. When used to sample the audio from all channels 
    ''' at the beginning of a block of FFT data, allows meaningful waveform 
    ''' scroll to be calculated.
    ''' </remarks>
    Public Function GetLargestSampleInRange(ByVal centreIndex As Integer, ByVal range As Integer) As Single
        Dim startIndex As Integer = Math.Max(centreIndex - range \ 2, 0)
        Dim endIndex As Integer = Math.Min(startIndex + range, Samples.GetLength(1) - 1)
        Dim largestSample As Single = Single.MinValue

        For i As Integer = startIndex To endIndex
            For j As Integer = 0 To (m_Channels - 1)
                If Samples(j, i) > largestSample Then
                    largestSample = Samples(j, i)
                End If
            Next
        Next

        Return largestSample
    End Function

    ''' <summary>Creates a new clip from the current instance.</summary>
    ''' <param name="fileName">The filepath of the new clip.</param>
    ''' <param name="startTime">The start time of the required clip as 
    ''' measured in seconds from the start of the current instance.</param>
    ''' <param name="endTime">The end time of the required clip as 
    ''' measured in seconds from the start of the current instance.</param>
    ''' <param name="fadeInDuration">The duration of the fade in in seconds.</param>
    ''' <param name="fadeOutDuration">The duration of the fade out in seconds.</param>
    ''' <returns>A boolean flag indicating the success or failure of the clip generation.
    ''' </returns>
    Public Function GenerateClip(ByVal fileName As String, ByVal startTime As Integer, _
        ByVal endTime As Integer, ByVal fadeInDuration As Integer, ByVal fadeOutDuration As Integer) As Boolean

        Dim audioFile As AudioFileBase = AudioFileFactory.CreateAudioFile(fileName, BitsPerSample, CInt(SampleRate), Channels)
        Dim clipStartSampleIndex As Integer = CInt(startTime * SampleRate)
        Dim clipEndSampleIndex As Integer = CInt(endTime * SampleRate)
        Dim clipLength As Integer = clipEndSampleIndex - clipStartSampleIndex
        Dim fadeInLengthInSamples As Integer = CInt(fadeInDuration * SampleRate)
        Dim fadeOutStartSampleIndex As Integer = CInt(clipLength - (fadeOutDuration * SampleRate))

        If clipStartSampleIndex > SampleFrames Then Return False 'start in range
        If clipEndSampleIndex > SampleFrames Then Return False 'end in range
        If fadeInLengthInSamples > clipLength Then Return False 'within clip
        If fadeOutStartSampleIndex < 0 Then Return False 'within clip

        Dim clipSamples(Channels - 1, clipLength - 1) As Single
        Dim clipSamplesIndex As Integer = 0
        Dim fadeMultiplier As Single = 1


        For i As Integer = clipStartSampleIndex To clipEndSampleIndex - 1
            For j As Integer = 0 To (Channels - 1)
                'Calculate the required gain multiplier of the current sample
                fadeMultiplier = 1
                'if we're at the start, fade in
                If clipSamplesIndex < fadeInLengthInSamples Then
                    fadeMultiplier = CSng(1 - ((fadeInLengthInSamples - clipSamplesIndex) / fadeInLengthInSamples))
                    'if we're at the end, fade out
                ElseIf clipSamplesIndex > fadeOutStartSampleIndex Then
                    fadeMultiplier = CSng(1 - ((clipSamplesIndex - fadeOutStartSampleIndex) / (clipLength - fadeOutStartSampleIndex)))
                End If

                'apply the gain
                clipSamples(j, clipSamplesIndex) = Samples(j, i) * fadeMultiplier
            Next
            clipSamplesIndex += 1
        Next

        'Save the new file
        audioFile.Samples = clipSamples
        audioFile.Save(fileName)
        Return True
    End Function
#End Region

#Region " Helper Functions "
    ''' <summary>Moves through the stream until we reach a chunk with the ID supplied.</summary>
    ''' <param name="chunkID">The chunk ID as a string.</param>
    ''' <param name="audioStreamReader">An initialized audio stream reader object.</param>
    ''' <returns>The binary contents of any unread elements as a byte array.</returns>
    Private Function MoveToNextChunk(ByVal chunkID As String, _
        ByVal audioStreamReader As AudioStreamReader) As Byte()

        Dim chunk As String = String.Empty
        Dim startIndex As Long = audioStreamReader.BaseStream.Position
        Do Until chunk.Contains(chunkID)
            If audioStreamReader.BaseStream.Position >= audioStreamReader.BaseStream.Length Then
                Throw New IO.EndOfStreamException() 'the rest of the stream does not hold the chunk
            End If
            chunk = (chunk & audioStreamReader.ReadString(100))
        Loop

        'convert index to byte count
        Dim paddingLength As Long = chunk.IndexOf(chunkID)
        audioStreamReader.BaseStream.Position = startIndex + paddingLength + chunkID.Length

        chunk = chunk.Substring(0, CInt(paddingLength))

        Return Utilities.Latin1.GetBytes(chunk)

    End Function

    ''' <summary>Writes all the header and post header chunks to the supplied stream.</summary>
    ''' <param name="stream">The stream to write the bytes to.</param>
    Private Sub WriteHeadersToStream(ByVal stream As IO.Stream)
        Dim audioStreamWriter As New AudioStreamWriter(stream, m_WordLength)
        'write generic header
        Dim headerChunk As Byte() = OnGetHeaderChunk()
        Dim fileSizeBytes As Byte() = OnGetFileSizeBytes(CInt(GetFileSize()))
        System.Array.Copy(fileSizeBytes, 0, headerChunk, 4, 4)
        stream.Write(headerChunk, 0, headerChunk.Length)

        'write post header elements
        If m_PostHeaderChunkBytes IsNot Nothing AndAlso m_PostHeaderChunkBytes.Length > 0 Then
            stream.Write(m_PostHeaderChunkBytes, 0, m_PostHeaderChunkBytes.Length)
        End If

        audioStreamWriter.WriteString(OnGetFormatChunkID())

        'write format chunk
        OnWriteFormatChunk(audioStreamWriter)

        'write post format chunk elements
        If m_PostFormatChunkBytes IsNot Nothing AndAlso m_PostFormatChunkBytes.Length > 0 Then
            stream.Write(m_PostFormatChunkBytes, 0, m_PostFormatChunkBytes.Length)
        End If

        audioStreamWriter.WriteString(OnGetDataChunkID())

        'write data chunk
        OnWriteDataChunkHeader(audioStreamWriter)
    End Sub

    Private Sub WriteDataToStream(ByVal stream As IO.Stream)
        Dim audioStreamWriter As New AudioStreamWriter(stream, m_WordLength)
        'write samples
        m_DataChunkStartIndex = stream.Position
        If Not m_Samples Is Nothing Then
            If m_WordLength = 1 Then
                For i As Long = 0 To (m_SampleFrames - 1)
                    For j As Integer = 0 To (m_Channels - 1)
                        OnWriteUSample(audioStreamWriter, m_Samples(j, CInt(i)))
                    Next
                Next
            Else
                For i As Long = 0 To (m_SampleFrames - 1)
                    For j As Integer = 0 To (m_Channels - 1)
                        OnWriteSample(audioStreamWriter, m_Samples(j, CInt(i)))
                    Next
                Next
            End If
        End If
        'write post data chunk elements
        If m_PostDataChunkBytes IsNot Nothing AndAlso m_PostDataChunkBytes.Length > 0 Then
            stream.Write(m_PostDataChunkBytes, 0, m_PostDataChunkBytes.Length)
        End If
    End Sub

    ''' <summary>Retrieves the audio samples from the physical file.</summary>
    ''' <returns>A float array of length m_Channels * m_SampleFrames, or null.</returns>
    Private Function GetSamples() As Single(,)
        If m_FileName = String.Empty Then
            Return m_Samples
        End If
        Dim fileStream As New System.IO.FileStream(m_FileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim sampleDataLength As Long = m_SampleFrames * m_Channels * m_WordLength
        If m_SampleFrames < 0 OrElse sampleDataLength > fileStream.Length - m_DataChunkStartIndex Then
            fileStream.Close()
            Throw New IO.EndOfStreamException()
        End If

        Dim sampleData(m_Channels - 1, CInt(m_SampleFrames - 1)) As Single

        Dim audioStreamReader As New AudioStreamReader(fileStream, m_WordLength)

        fileStream.Position = m_DataChunkStartIndex
        m_MaxSample = -1
        If m_WordLength = 1 Then
            For i As Long = 0 To (m_SampleFrames - 1)
                For j As Integer = 0 To (m_Channels - 1)
                    sampleData(j, CInt(i)) = OnReadUSample(audioStreamReader)
                    m_MaxSample = Math.Max(Math.Abs(sampleData(j, CInt(i))), m_MaxSample)
                Next
            Next
        Else
            For i As Long = 0 To (m_SampleFrames - 1)
                For j As Integer = 0 To (m_Channels - 1)
                    sampleData(j, CInt(i)) = OnReadSample(audioStreamReader)
                    m_MaxSample = Math.Max(Math.Abs(sampleData(j, CInt(i))), m_MaxSample)
                Next
            Next
        End If

        fileStream.Close()

        Return sampleData
    End Function

    ''' <summary>Gets the size of the file.</summary>
    ''' <returns>The file size, as a long integer.</returns>
    Private Function GetFileSize() As Long
        Dim postDataChunkLength As Long
        Dim postFormatChunkLength As Long
        Dim postHeaderChunkLength As Long

        If m_PostHeaderChunkBytes IsNot Nothing Then
            postHeaderChunkLength = m_PostHeaderChunkBytes.Length
        End If
        If m_PostFormatChunkBytes IsNot Nothing Then
            postFormatChunkLength = m_PostFormatChunkBytes.Length
        End If
        If m_PostDataChunkBytes IsNot Nothing Then
            postDataChunkLength = m_PostDataChunkBytes.Length
        End If

        Return OnGetHeaderSize() + postHeaderChunkLength + postFormatChunkLength + postDataChunkLength + (m_SampleFrames * m_Channels * m_WordLength)
    End Function
#End Region

End Class
