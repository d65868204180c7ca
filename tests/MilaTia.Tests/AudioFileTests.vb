Imports MilaTia.AudioLib

Public Class AudioFileTests

    ''' <summary>
    ''' Builds a sine for each channel. Channel c advances 1/(7 + c) radians a frame and peaks at
    ''' 0.9, so the channels differ and no value reaches full scale. For example, channel 0, frame 7
    ''' is 0.9 × sin 1 ≈ 0.757.
    ''' </summary>
    Private Shared Function Wave(channels As Integer, frames As Integer) As Single(,)
        Dim samples(channels - 1, frames - 1) As Single
        For i = 0 To frames - 1
            For c = 0 To channels - 1 : samples(c, i) = CSng(0.9 * Math.Sin(i / (7.0 + c))) : Next
        Next
        Return samples
    End Function

    Private Shared Sub BigEndian(writer As BinaryWriter, value As Integer, size As Integer)
        ' Writes the most significant byte first, so value 18 with size 4 writes 00 00 00 12.
        For b = size - 1 To 0 Step -1 : writer.Write(CByte((value >> (8 * b)) And &HFF)) : Next
    End Sub

    ' A file laid out byte by byte as the formats define them: a 16-bit stereo WAV at 8000 Hz and an
    ' 8-bit mono AIFF (signed samples, big-endian, 80-bit rate) at 44100 Hz, each with a chunk of
    ' another program's before the samples, holding the bytes from 0x80 up.
    <Theory>
    <InlineData(".wav")>
    <InlineData(".aif")>
    Public Sub OpensAFileWrittenByAnotherProgram(ext As String)
        Dim fileName = Path.Combine(NewTempFolder(), "made" & ext)
        Dim expected As Single(), chunk As Byte()
        Dim content = Enumerable.Range(&H80, 128).Select(Function(b) CByte(b)).ToArray()
        Using writer As New BinaryWriter(File.Create(fileName))
            If ext = ".wav" Then
                Dim values As Short() = {16384, -16384, 32767, -32767, 1, -1}
                ' The chunk is its id, its 128-byte length as BitConverter gives it (little-endian
                ' on a little-endian machine, as RIFF expects), then the 128 bytes: 136 bytes in
                ' all.
                chunk = Text.Encoding.ASCII.GetBytes("JUNK").Concat(BitConverter.GetBytes(content.Length)).Concat(content).ToArray()
                ' The RIFF size counts everything after itself. WAVE (4), the fmt chunk (24) and
                ' the data header (8) make 36, and adding 12 sample bytes and the 136-byte chunk
                ' gives 184.
                writer.Write("RIFF".ToCharArray) : writer.Write(36 + 12 + chunk.Length) : writer.Write("WAVEfmt ".ToCharArray)
                ' PCM, 2 channels, 8000 Hz, 32000 bytes a second (8000 × 2 channels × 2 bytes),
                ' 4-byte frames, 16 bits.
                writer.Write(16) : writer.Write(1S) : writer.Write(2S) : writer.Write(8000) : writer.Write(32000) : writer.Write(4S) : writer.Write(16S)
                ' The foreign chunk sits between fmt and data, so the reader must skip it by its
                ' length. The 12 data bytes are six samples, which make three stereo frames.
                writer.Write(chunk) : writer.Write("data".ToCharArray) : writer.Write(12)
                For Each v In values : writer.Write(v) : Next
                ' Dividing by 32768 turns 16384 into 0.5 and 32767 into about 0.99997.
                expected = values.Select(Function(v) v / 32768.0F).ToArray()
            Else
                Dim values As SByte() = {64, -64, 127, -127}
                ' The length is reversed so it is big-endian, as AIFF chunks are.
                chunk = Text.Encoding.ASCII.GetBytes("APPL").Concat(BitConverter.GetBytes(content.Length).Reverse()).Concat(content).ToArray()
                ' The FORM size counts AIFF (4), COMM header and body (26), the SSND header (8)
                ' and its offset and block size (8), which make 46. Adding 4 sample bytes and the
                ' 136-byte chunk gives 186.
                writer.Write("FORM".ToCharArray) : BigEndian(writer, 46 + 4 + chunk.Length, 4) : writer.Write("AIFFCOMM".ToCharArray)
                ' The COMM body is 18 bytes: 1 channel, 4 frames, 8 bits, then the 10-byte rate.
                BigEndian(writer, 18, 4) : BigEndian(writer, 1, 2) : BigEndian(writer, 4, 4) : BigEndian(writer, 8, 2)
                writer.Write(New Byte() {&H40, &HE, &HAC, &H44, 0, 0, 0, 0, 0, 0})
                ' The SSND length is 12: 8 bytes of zero offset and block size, then 4 sample
                ' bytes.
                writer.Write(chunk) : writer.Write("SSND".ToCharArray) : BigEndian(writer, 8 + 4, 4) : BigEndian(writer, 0, 8)
                For Each v In values : writer.Write(v) : Next
                ' Signed 8-bit samples are divided by 128, so 64 gives 0.5 and -127 about -0.992.
                expected = values.Select(Function(v) v / 128.0F).ToArray()
            End If
        End Using

        Dim audioFile As AudioFileBase, channels = If(ext = ".wav", 2, 1)
        ' GetAudioFile must open the file for reading while sharing it with this other reader.
        ' Samples is also read inside the block, while the other reader still holds the file.
        Using New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read) ' another reader, sharing it for reading only
            audioFile = AudioFileFactory.GetAudioFile(fileName)
            Assert.Equal(expected.Length \ channels, audioFile.Samples.GetLength(1))
        End Using
        Assert.Equal(CByte(channels), audioFile.Channels)
        Assert.Equal(If(ext = ".wav", 8000L, 44100L), audioFile.SampleRate)
        Assert.Equal(CByte(If(ext = ".wav", 16, 8)), audioFile.BitsPerSample)
        Assert.Equal(expected.Length \ channels, audioFile.SampleFrames)
        ' Saved again, the other program's chunk is kept byte for byte, and the samples read back.
        Dim savedName = Path.Combine(Path.GetDirectoryName(fileName), "saved" & ext)
        audioFile.Save(savedName)
        ' BitConverter.ToString produces hyphenated hex, so Contains finds the chunk as a run of
        ' bytes anywhere in the saved file.
        Assert.Contains(BitConverter.ToString(chunk), BitConverter.ToString(File.ReadAllBytes(savedName)))
        For Each opened In {audioFile, AudioFileFactory.GetAudioFile(savedName)}
            For i = 0 To expected.Length - 1
                ' Samples is indexed by channel and frame, while expected is interleaved. For the
                ' WAV, i = 3 is channel 1, frame 1, which is -32767/32768.
                Assert.Equal(expected(i), opened.Samples(i Mod channels, i \ channels), 4)
            Next
            ' MaxSample is the largest absolute sample: 32767/32768 for the WAV and 127/128 for
            ' the AIFF.
            Assert.Equal(expected.Max(Function(v) Math.Abs(v)), opened.MaxSample, 4)
        Next
        ' Cut after its first four bytes, the file is refused, not searched for ever.
        File.WriteAllBytes(fileName, File.ReadAllBytes(fileName).Take(4).ToArray())
        ' Running on a task lets Wait(10000) time out. If reading never ends, Wait returns False,
        ' Assert.Throws fails, and the test ends instead of hanging. An exception thrown inside
        ' the task arrives wrapped in an AggregateException.
        Dim opening = Task.Run(Sub() AudioFileFactory.GetAudioFile(fileName))
        Assert.IsType(Of EndOfStreamException)(Assert.Throws(Of AggregateException)(Function() opening.Wait(10000)).InnerException)
    End Sub

    <Theory>
    <InlineData(".wav", 8, 1)>
    <InlineData(".wav", 8, 2)>
    <InlineData(".wav", 16, 1)>
    <InlineData(".wav", 16, 2)>
    <InlineData(".aif", 8, 1)>
    <InlineData(".aif", 8, 2)>
    <InlineData(".aiff", 16, 1)>
    <InlineData(".aiff", 16, 2)>
    <InlineData(".wav", 32, 1)>
    <InlineData(".aif", 32, 1)>
    Public Sub WhatSaveWritesOpenReadsBack(ext As String, bits As Byte, channels As Integer)
        Dim fileName = Path.Combine(NewTempFolder(), "saved" & ext)
        Dim samples = Wave(channels, 300)
        ' Setting both ends of full scale tests the conversion at the limits of each integer
        ' width.
        samples(0, 0) = -1.0F ' full scale negative
        samples(0, 1) = 1.0F ' and positive
        WriteAudioFile(fileName, samples, bits, 22050)

        Dim audioFile = AudioFileFactory.GetAudioFile(fileName)
        Assert.Equal(If(ext = ".wav", AudioFileBase.AudioFileType.WAV, AudioFileBase.AudioFileType.AIF), audioFile.FileType)
        Assert.Equal(bits, audioFile.BitsPerSample)
        Assert.Equal(CByte(channels), audioFile.Channels)
        Assert.Equal(22050L, audioFile.SampleRate)
        Assert.Equal(300, audioFile.SampleFrames)
        ' This is one quantization step of a sample running from -1 to 1: 2/256 ≈ 0.0078 for 8
        ' bits and 2/65536 ≈ 0.00003 for 16 bits. For 32 bits it is 2/256^3 ≈ 0.00000012 rather
        ' than 2/256^4.
        Dim oneStep = 2 / 256 ^ Math.Min(bits \ 8, 3) ' a Single holds 24 bits
        For c = 0 To channels - 1
            For i = 0 To 299
                Assert.InRange(audioFile.Samples(c, i) - samples(c, i), -oneStep, oneStep)
            Next
        Next
        Dim stream As New MemoryStream ' the rate as an 80-bit number, here little-endian
        Call New AudioStreamWriter(stream, 1).WriteLongDouble(audioFile.SampleRate, False)
        stream.Position = 0
        ' An integral rate such as 22050 must come back exactly from its 80-bit form.
        Assert.Equal(22050.0, New AudioStreamReader(stream, 1).ReadLongDouble())
    End Sub

    <Theory>
    <InlineData(".wav")>
    <InlineData(".aif")>
    Public Sub ATruncatedDataChunkThrowsEndOfStream(ext As String)
        Dim fileName = Path.Combine(NewTempFolder(), "cut" & ext)
        WriteAudioFile(fileName, Wave(2, 300))
        ' Dropping the last 10 bytes leaves the header intact but makes the data chunk shorter
        ' than it declares.
        Using stream = File.OpenWrite(fileName) : stream.SetLength(stream.Length - 10) : End Using

        Dim audioFile = AudioFileFactory.GetAudioFile(fileName)
        ' Opening succeeds, and the shortfall shows only when Samples is read, which the lambda
        ' defers into Assert.Throws.
        Assert.Throws(Of EndOfStreamException)(Function() audioFile.Samples)
    End Sub

    <Theory>
    <InlineData(11025)>
    <InlineData(44100)>
    Public Sub GetResamplesPicksTheNearestSampleAtTheNewRate(rate As Integer)
        Dim fileName = Path.Combine(NewTempFolder(), "rate.wav")
        WriteAudioFile(fileName, Wave(2, 200), 16, 22050)
        Dim audioFile = AudioFileFactory.GetAudioFile(fileName)

        ' The ratio is 0.5 for 11025 Hz and 2 for 44100 Hz.
        Dim ratio = rate / 22050
        Dim resampled = audioFile.GetResamples(rate)
        ' 200 frames give 100 or 101 frames at 11025 Hz, and 400 or 401 at 44100 Hz.
        Assert.InRange(resampled.GetLength(1), 200 * ratio, 200 * ratio + 1)
        ' Where a frame of the file falls exactly on a frame at the new rate, it is copied there.
        For i = 0 To 199 Step CInt(Math.Max(1, 1 / ratio))
            For c = 0 To 1 : Assert.Equal(audioFile.Samples(c, i), resampled(c, CInt(i * ratio))) : Next
        Next
    End Sub

    <Fact>
    Public Sub GenerateClipCutsTheRangeWithAFadeInFromAndAFadeOutToSilence()
        Dim folder = NewTempFolder()
        Dim source(0, 9999) As Single ' 10 s at 1000 Hz of a steady 0.5
        For i = 0 To 9999 : source(0, i) = 0.5 : Next
        WriteAudioFile(Path.Combine(folder, "source.wav"), source, 16, 1000)
        Dim audioFile = AudioFileFactory.GetAudioFile(Path.Combine(folder, "source.wav"))

        ' The assertions below show the arguments are in seconds: 2 to 8 gives 6000 frames at 1000
        ' Hz, with a 1 s linear fade in and a 2 s linear fade out.
        Assert.True(audioFile.GenerateClip(Path.Combine(folder, "clip.wav"), 2, 8, 1, 2))

        Dim clip = AudioFileFactory.GetAudioFile(Path.Combine(folder, "clip.wav"))
        Assert.Equal(6000, clip.SampleFrames)
        Assert.Equal(0.0, clip.Samples(0, 0), 3)
        ' Halfway through the 1 s fade in, the sample is half of 0.5.
        Assert.Equal(0.25, clip.Samples(0, 500), 3)
        Assert.Equal(0.5, clip.Samples(0, 1000), 3)
        Assert.Equal(0.5, clip.Samples(0, 4000), 3)
        ' The 2 s fade out starts at frame 4000, so frame 5000 is halfway down and the last frame
        ' reaches silence.
        Assert.Equal(0.25, clip.Samples(0, 5000), 3)
        Assert.Equal(0.0, clip.Samples(0, 5999), 3)
    End Sub

    ''' <summary>
    ''' The first case starts past the 10 s file and the second ends past it. In the last two, a 3 s
    ''' fade does not fit the 2 s clip from 2 to 4.
    ''' </summary>
    <Theory>
    <InlineData(11, 12, 0, 0)>
    <InlineData(8, 11, 0, 0)>
    <InlineData(2, 4, 3, 0)>
    <InlineData(2, 4, 0, 3)>
    Public Sub GenerateClipRefusesRangesOutsideTheFileAndFadesLongerThanTheClip(startTime As Integer, endTime As Integer, fadeIn As Integer, fadeOut As Integer)
        Dim folder = NewTempFolder()
        Dim source(0, 9999) As Single
        WriteAudioFile(Path.Combine(folder, "source.aif"), source, 16, 1000)
        Dim audioFile = AudioFileFactory.GetAudioFile(Path.Combine(folder, "source.aif"))

        Assert.False(audioFile.GenerateClip(Path.Combine(folder, "clip.aif"), startTime, endTime, fadeIn, fadeOut))
        ' A refused range writes no file at all.
        Assert.False(File.Exists(Path.Combine(folder, "clip.aif")))
    End Sub

    ''' <summary>The note-ons of a single-track MIDI file, as {tick from the start, velocity}.</summary>
    Friend Shared Function ReadNotes(fileName As String) As List(Of Integer())
        Dim bytes = File.ReadAllBytes(fileName)
        Assert.Equal("MThd", Text.Encoding.ASCII.GetString(bytes, 0, 4))
        ' The header chunk is 14 bytes (id, length, six data bytes), so the track chunk starts at
        ' byte 14 and its events start at byte 22.
        Assert.Equal("MTrk", Text.Encoding.ASCII.GetString(bytes, 14, 4))
        ' Only the low two bytes of the track length are compared, and that length must cover the
        ' rest of the file. So the file holds exactly one track of under 65536 bytes.
        Assert.Equal(bytes.Length - 22, bytes(20) * 256 + bytes(21))
        Dim notes As New List(Of Integer())
        Using stream As New MemoryStream(bytes, 22, bytes.Length - 22)
            Dim reader As New AudioStreamReader(stream, 1)
            Dim tick = 0
            While stream.Position < stream.Length
                ' The deltas add up to the tick counted from the start.
                tick += reader.ReadVarLen()
                Dim status = stream.ReadByte()
                ' Meta events are skipped by their one-byte length, which reads correctly only for
                ' lengths below 128.
                If status = &HFF Then
                    stream.ReadByte()
                    Dim length = stream.ReadByte()
                    stream.Position += length
                Else
                    ' Any other event is taken as a status byte plus two data bytes, the note and
                    ' the velocity, so each event must carry its own status byte. Only 0x90, a
                    ' note-on on channel 1, is kept.
                    stream.ReadByte()
                    Dim velocity = stream.ReadByte()
                    If status = &H90 Then notes.Add({tick, velocity})
                End If
            End While
        End Using
        Return notes
    End Function

    <Fact>
    Public Sub MIDIFileSavesHitsThatOpenReadsBack()
        Dim folder = NewTempFolder()
        Dim midiFile As New MIDIFile
        midiFile.SetTrackText("Test")
        midiFile.AddHit(1000, 100)
        ' This hit is read back at 1440, 480 ticks after the first one, so each AddHit time counts
        ' from the hit before it.
        midiFile.AddHit(500, 50)
        midiFile.Save(Path.Combine(folder, "first.mid"))
        midiFile.Save(Path.Combine(folder, "again.mid"))
        ' Saving twice gives the same bytes, so Save leaves the object's state unchanged.
        Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "first.mid")), File.ReadAllBytes(Path.Combine(folder, "again.mid")))

        Dim opened As New MIDIFile
        opened.Open(Path.Combine(folder, "first.mid"))
        opened.Save(Path.Combine(folder, "second.mid"))

        ' Opening and saving again must reproduce the first file byte for byte, track text
        ' included.
        Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "first.mid")), File.ReadAllBytes(Path.Combine(folder, "second.mid")))
        Dim notes = ReadNotes(Path.Combine(folder, "second.mid"))
        Assert.Equal({960, 100}, notes(0)) ' 1000 ms at 120 beats a minute and 480 ticks a beat
        Assert.Equal({960 + 480, 50}, notes(1))
    End Sub

End Class
