Imports MilaTia.AudioLib

Public Class VelocityMapTests

    <Fact>
    Public Sub FourLayersSavedAsAMapComeBackWithTheirRangesAndAudioFiles_AnEmptyOneEmpty()
        Dim folder = NewTempFolder()
        Dim mapFolder = Path.Combine(folder, "map")
        Directory.CreateDirectory(mapFolder)
        ' One channel of 100 sine samples; the first index is the channel and the second the
        ' frame.
        Dim samples(0, 99) As Single
        For i = 0 To 99 : samples(0, i) = CSng(Math.Sin(i / 5.0)) : Next

        Using form As New Form, layers As New VelocityLayersControl
            form.Controls.Add(layers)
            form.Show()
            Assert.Equal(4, layers.VelocityLayers.Count)
            For i = 0 To 3
                Dim layer = layers.VelocityLayers(i)
                Dim fileName = Path.Combine(folder, "layer" & i & If(i Mod 2 = 0, ".wav", ".aif"))
                ' Layer 1 gets no audio file, so the map has to save and restore an empty layer.
                ' The file type alternates between WAV and AIFF by index.
                If i <> 1 Then WriteAudioFile(fileName, samples) : layer.AudioFile = AudioFileFactory.GetAudioFile(fileName)
                ' The ranges are 0–24, 25–49, 50–74 and 75–99.
                layer.MinVelocity = i * 25
                layer.MaxVelocity = i * 25 + 24
            Next
            Dim mapFile = Path.Combine(mapFolder, "kit.dfm")
            ' The save dialog is modal and blocks this thread, so the answer is started first and
            ' typed after a delay.
            AnswerNextDialog(mapFile)
            layers.SaveVelocityMapAs()
            Assert.True(File.Exists(mapFile))

            layers.NewVelocityMap()
            Assert.Null(layers.VelocityLayers(0).AudioFile)

            AnswerNextDialog(mapFile)
            layers.OpenVelocityMap()
            For i = 0 To 3
                Dim layer = layers.VelocityLayers(i)
                Assert.Equal(i * 25, layer.MinVelocity)
                Assert.Equal(i * 25 + 24, layer.MaxVelocity)
                If i = 1 Then Assert.Null(layer.AudioFile) : Continue For
                ' The test expects each file to come back from the map's folder, not the folder it
                ' was written in.
                Assert.Equal(Path.Combine(mapFolder, "layer" & i & If(i Mod 2 = 0, ".wav", ".aif")), layer.AudioFile.FileName)
                Assert.Equal(100, layer.AudioFile.SampleFrames)
            Next
        End Using
    End Sub

End Class
