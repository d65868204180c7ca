Imports MilaTia.AudioLib

Public Class HitsTests

    ''' <summary>
    ''' Drum-like bursts: each starts at its full amplitude and decays by half in about 15 ms, with the
    ''' sign flipping every 10 samples. The second channel, if any, is the first at half level.
    ''' </summary>
    Friend Shared Function Bursts(rate As Integer, frames As Integer, starts As Integer(), amplitudes As Single(), Optional channels As Integer = 1) As Single(,)
        Dim samples(channels - 1, frames - 1) As Single
        For b = 0 To starts.Length - 1
            ' Each burst fills rate \ 10 + 1 frames from its start (4411 at 44100), so each start
            ' needs that much room before frames ends.
            For i = 0 To rate \ 10
                ' Dividing by rate × 0.02 gives a 20 ms time constant, so the burst halves in
                ' about 13.9 ms. (i \ 10) Mod 2 flips the sign every 10 frames: frames 0-9 are
                ' positive and 10-19 negative.
                Dim value = CSng(amplitudes(b) * Math.Exp(-i / (rate * 0.02)) * If((i \ 10) Mod 2 = 0, 1, -1))
                For c = 0 To channels - 1 : samples(c, starts(b) + i) = value / (c + 1) : Next
            Next
        Next
        Return samples
    End Function

    Private Shared Function NewHits(folder As String, ParamArray hits As Single()()) As HitsCollection
        ' The collection is tied to audio.wav in folder, and its hit file is kept beside that
        ' file.
        Dim collection As New HitsCollection(Path.Combine(folder, "audio.wav"))
        ' Each hit is {sample index, level}; CInt turns the index back into an integer.
        For Each hit In hits : collection.AddHitAt(CInt(hit(0)), hit(1)) : Next
        Return collection
    End Function

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub DetectFindsEachBurstOnceStartingBeforeItsAttack(channels As Integer)
        Dim fileName = Path.Combine(NewTempFolder(), "drums.wav")
        Dim starts = {5000, 20000, 35000}
        Dim amplitudes = {0.9F, 0.7F, 0.5F}
        Dim hits As New HitsCollection(fileName)

        ' The test expects each hit to start 500 frames (about 11 ms) before its burst and to take
        ' that burst's first-channel amplitude as MaxSample; the second channel is only half as
        ' loud.
        hits.Detect(44100, 0.9F, Bursts(44100, 50000, starts, amplitudes, channels), fileName)

        Assert.Equal(3, hits.Count)
        For i = 0 To 2
            Assert.Equal(starts(i) - 500, hits(i).FirstSampleIndex)
            Assert.Equal(amplitudes(i), hits(i).MaxSample, 5)
        Next
        ' A new collection on the same file reads back the same starts, so Detect also stored the
        ' hits.
        Assert.Equal(starts.Select(Function(s) s - 500), New HitsCollection(fileName).Select(Function(h) h.FirstSampleIndex))
    End Sub

    <Fact>
    Public Sub AddHitAtKeepsTheHitsInOrder()
        ' Hits are added out of order, with two at 3000. The later one, 0.7, is expected at index
        ' 2, ahead of the earlier 0.5.
        Dim hits = NewHits(NewTempFolder(), {3000, 0.5}, {1000, 0.5}, {5000, 0.5}, {0, 0.5}, {3000, 0.7})

        Assert.Equal({0, 1000, 3000, 3000, 5000}, hits.Select(Function(h) h.FirstSampleIndex))
        Assert.Equal(0.7F, hits(2).MaxSample)
    End Sub

    <Fact>
    Public Sub HitsSurviveTheHitFileUntilItIsDeleted()
        Dim folder = NewTempFolder()
        Dim hits = NewHits(folder, {100, 0.25}, {900, 0.75})

        hits.SerializeToFile(Path.Combine(folder, "audio.wav"))
        Dim reopened As New HitsCollection(Path.Combine(folder, "audio.wav"))

        ' The hit file takes the audio file's name with the .dfh extension.
        Assert.True(File.Exists(Path.Combine(folder, "audio.dfh")))
        Assert.Equal({100, 900}, reopened.Select(Function(h) h.FirstSampleIndex))
        Assert.Equal({0.25F, 0.75F}, reopened.Select(Function(h) h.MaxSample))
        reopened.DeleteHitFile()
        ' Once the hit file is deleted, a new collection on the same audio file starts empty.
        Assert.Empty(New HitsCollection(Path.Combine(folder, "audio.wav")))
    End Sub

    ' Four layers, 0-24, 25-49, 50-74 and 75-100; layer k's sample is 0.5, then 0.1 * (k + 1) for 9
    ' frames. Hits at velocities 20, 40, 60 and 90 each take their own layer's sample, at a gain
    ' between the hit's level (0) and the sample's own (100) by LevelMatchingAmount, and silence
    ' follows up to the next hit; the last hit ends with its sample. With one file for two layers, the
    ' last layer uses the third one's file.
    <Theory>
    <InlineData(0, 1, False)>
    <InlineData(50, 2, False)>
    <InlineData(100, 1, False)>
    <InlineData(50, 1, True)>
    Public Sub ReplaceHitsPutsEachLayersSampleWhereTheHitsVelocityFallsInItsRange(levelMatching As Single, channels As Integer, oneFileForTwoLayers As Boolean)
        Dim folder = NewTempFolder()
        Dim layers As New List(Of VelocityLayerControl)
        ' With one file for two layers, layer 3 reads layer 2's file and so gets its 0.3 level.
        Dim fileOf = Function(k As Integer) If(oneFileForTwoLayers AndAlso k = 3, 2, k)
        For k = 0 To 3
            Dim layerSamples(channels - 1, 9) As Single
            For c = 0 To channels - 1
                For i = 0 To 9 : layerSamples(c, i) = If(i = 0, 0.5F, 0.1F * (fileOf(k) + 1)) : Next
            Next
            Dim layerFile = Path.Combine(folder, "layer" & fileOf(k) & ".wav")
            WriteAudioFile(layerFile, layerSamples)
            layers.Add(New VelocityLayerControl With {.AudioFile = AudioFileFactory.GetAudioFile(layerFile), .MinVelocity = k * 25, .MaxVelocity = If(k = 3, 100, k * 25 + 24)})
        Next
        Dim levels = {0.2F, 0.4F, 0.6F, 0.9F}
        Dim hits = NewHits(folder, {100, levels(0)}, {200, levels(1)}, {300, levels(2)}, {400, levels(3)})
        hits.LevelMatchingAmount = levelMatching
        Dim samples(channels - 1, 499) As Single
        ' Only channel 0 is filled with 0.3. Frames that no hit overwrites keep it, as frame 99
        ' before the first hit does.
        For i = 0 To 499 : samples(0, i) = 0.3 : Next

        Assert.True(hits.ReplaceHits(samples, 44100, 1.0F, layers))

        For k = 0 To 3
            ' The sample's own peak is 0.5, so level 0.2 gives amplitude 0.4. With levelMatching
            ' 50 the gain is 0.4 + 0.6 × 0.5 = 0.7, so frame 100 is expected at 0.35.
            Dim amplitude = levels(k) / 0.5F
            Dim gain = amplitude + (1 - amplitude) * levelMatching / 100
            Assert.Equal(0.5 * gain, samples(0, 100 * (k + 1)), 3)
            Assert.Equal(0.1 * (fileOf(k) + 1) * gain, samples(0, 100 * (k + 1) + 5), 3)
            ' Frame +50 lies past the 10-frame sample. Between hits it is silent, but after the
            ' last hit the original 0.3 is left.
            Assert.Equal(If(k < 3, 0, 0.3F), samples(0, 100 * (k + 1) + 50))
        Next
        Assert.Equal(0.3F, samples(0, 99))
    End Sub

    <Fact>
    Public Sub SaveAsMIDIFileWritesOneNotePerHitWithVelocityFromItsLevel()
        Dim folder = NewTempFolder()
        Dim hits = NewHits(folder, {44100, 0.8}, {66150, 0.5}, {154350, 0.2})

        hits.SaveAsMIDIFile(Path.Combine(folder, "hits.mid"), 44100, 0.8F)

        Dim notes = AudioFileTests.ReadNotes(Path.Combine(folder, "hits.mid"))
        Assert.Equal(3, notes.Count)
        For i = 0 To 2
            ' Note times are checked at 960 ticks per second: 44100 frames gives 960, 66150 gives
            ' 1440 and 154350 gives 3360, each within 2 ticks.
            Assert.InRange(notes(i)(0), hits(i).FirstSampleIndex / 44100 * 960 - 2, hits(i).FirstSampleIndex / 44100 * 960 + 2)
            ' Velocity scales the level against 0.8 as full scale: 0.8 gives 127, 0.5 gives 79 and
            ' 0.2 gives 32.
            Assert.Equal(CInt(hits(i).MaxSample / 0.8 * 127), notes(i)(1))
        Next
    End Sub

End Class
