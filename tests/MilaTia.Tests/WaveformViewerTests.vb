Imports MilaTia.AudioLib

Public Class WaveformViewerTests

    Private Const Rate As Integer = 11025
    ''' <summary>
    ''' At 11025 Hz these are the bursts' start samples, near 0.25, 0.75 and 1.25 s, in a file 2 ×
    ''' Rate samples long.
    ''' </summary>
    Private Shared ReadOnly Starts As Integer() = {2756, 8268, 13781}

    Private Shared Sub Pump(milliseconds As Integer)
        Dim watch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds
            ' This processes window messages on the test thread so painting and xdotool's clicks
            ' are handled.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Clicks the waveform, as a user would, where the given sample is drawn.</summary>
    Private Shared Sub ClickAtSample(viewer As WaveformViewer, sampleIndex As Integer)
        Dim canvas = viewer.Controls.OfType(Of PictureBox)().Single()
        ' The sample index is scaled by the canvas width over the file length. With a 600-pixel
        ' canvas and 22050 frames, sample 8268 is x = 225.
        Dim point = canvas.PointToScreen(New Point(CInt(sampleIndex * canvas.Width / viewer.AudioFile.SampleFrames), canvas.Height \ 2))
        ' The wait lets xdotool finish; the pump then lets the click's events run.
        Process.Start("xdotool", String.Format("mousemove {0} {1} click 1", point.X, point.Y)).WaitForExit(5000)
        Pump(700)
    End Sub

    ''' <summary>The example's window: a WaveformViewer showing a file of three bursts, and a VelocityLayersControl.</summary>
    Private Shared Function ShowViewer(fileName As String, ByRef viewer As WaveformViewer, ByRef layers As VelocityLayersControl) As Form
        If Not File.Exists(fileName) Then WriteAudioFile(fileName, HitsTests.Bursts(Rate, 2 * Rate, Starts, {0.9F, 0.7F, 0.5F}), 16, Rate)
        ' The window is placed at the screen origin so PointToScreen coordinates land on it.
        Dim form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = Point.Empty, .ClientSize = New Size(800, 300)}
        layers = New VelocityLayersControl With {.Dock = DockStyle.Right}
        viewer = New WaveformViewer With {.Dock = DockStyle.Fill}
        viewer.AudioFile = AudioFileFactory.GetAudioFile(fileName)
        form.Controls.AddRange({viewer, layers})
        form.Show()
        viewer.Redraw()
        ' The pump lets the window paint before the test draws it to a bitmap or clicks it.
        Pump(500)
        Return form
    End Function

    <Fact>
    Public Sub TheUserDetectsDeletesAddsUndoesAndReplacesHits()
        Dim folder = NewTempFolder()
        Dim fileName = Path.Combine(folder, "drums.wav")
        Dim viewer As WaveformViewer = Nothing, layers As VelocityLayersControl = Nothing
        Dim form = ShowViewer(fileName, viewer, layers)
        Try
            ' The waveform as drawn: one pixel of line where it is silent, a burst's full swing where it is not.
            Dim canvas = viewer.Controls.OfType(Of PictureBox)().Single()
            Using bitmap As New Bitmap(canvas.Width, canvas.Height)
                canvas.DrawToBitmap(bitmap, New Rectangle(Point.Empty, canvas.Size))
                Dim darkRows = Function(sampleIndex As Integer) Enumerable.Range(0, canvas.Height).Count(Function(y) bitmap.GetPixel(CInt(sampleIndex * canvas.Width / viewer.AudioFile.SampleFrames), y).R < 128)
                ' 300 samples before the first burst is silence, drawn as 1 to 3 dark pixels. Five
                ' samples in, the burst covers at least 80% of the height.
                Assert.InRange(darkRows(Starts(0) - 300), 1, 3)
                Assert.InRange(darkRows(Starts(0) + 5), canvas.Height * 0.8, canvas.Height)
            End Using

            viewer.DetectHits(True)
            ' Each detected hit is expected to start 125 samples before its burst.
            Assert.Equal(Starts.Select(Function(s) s - 125), viewer.Hits.Select(Function(h) h.FirstSampleIndex))

            ClickAtSample(viewer, Starts(1))
            viewer.DeleteHit()
            Assert.Equal({Starts(0) - 125, Starts(2) - 125}, viewer.Hits.Select(Function(h) h.FirstSampleIndex))

            viewer.AddHit()
            ' With AddHit armed, the click places a new hit. Its start may differ from the target
            ' by one pixel's worth of samples.
            ClickAtSample(viewer, Starts(1) - 125)
            Assert.Equal(3, viewer.Hits.Count)
            Dim samplesPerPixel = viewer.AudioFile.SampleFrames / canvas.Width
            Assert.InRange(viewer.Hits(1).FirstSampleIndex, Starts(1) - 125 - samplesPerPixel, Starts(1) - 125 + samplesPerPixel)

            viewer.Undo()
            Assert.Equal(2, viewer.Hits.Count)

            Dim layerSamples(0, 99) As Single
            For i = 0 To 99 : layerSamples(0, i) = 0.25F : Next
            WriteAudioFile(Path.Combine(folder, "layer.wav"), layerSamples, 16, Rate)
            layers.VelocityLayers(0).AudioFile = AudioFileFactory.GetAudioFile(Path.Combine(folder, "layer.wav"))
            ' This copy is what the final Undo must restore.
            Dim before = CType(viewer.AudioFile.Samples.Clone(), Single(,))

            Assert.True(viewer.ReplaceHits(layers.VelocityLayers))
            Dim hit = viewer.Hits(0)
            ' Fifty samples into the hit, the layer's constant 0.25 is expected to come out at the
            ' hit's peak. At 200 samples, past the layer's 100, the audio is silent where the
            ' burst was.
            Assert.Equal(hit.MaxSample, viewer.AudioFile.Samples(0, hit.FirstSampleIndex + 50), 3)
            Assert.Equal(0.0F, viewer.AudioFile.Samples(0, hit.FirstSampleIndex + 200))
            Assert.NotEqual(before(0, hit.FirstSampleIndex + 200), viewer.AudioFile.Samples(0, hit.FirstSampleIndex + 200))

            viewer.Undo()
            Assert.Equal(before, viewer.AudioFile.Samples)
        Finally
            form.Dispose()
        End Try
        ' After disposal, the hits saved beside the audio file are read back: the 2 left after the
        ' undone add.
        Assert.Equal(2, New HitsCollection(fileName).Count)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DisposingSavesTheHitsOrDeletesTheirFileWhenNoneRemain(clearHits As Boolean)
        Dim fileName = Path.Combine(NewTempFolder(), "drums.aif")
        Dim viewer As WaveformViewer = Nothing, layers As VelocityLayersControl = Nothing
        Dim form = ShowViewer(fileName, viewer, layers)
        viewer.DetectHits(True)
        ' True clears every hit; False removes one and leaves 2.
        If clearHits Then viewer.Hits.Clear() Else viewer.Hits.RemoveAt(0)

        form.Dispose()

        ' Disposal writes the .dfh file beside the audio only when hits remain, and leaves none
        ' when all were cleared.
        Assert.Equal(Not clearHits, File.Exists(Path.ChangeExtension(fileName, ".dfh")))
        Assert.Equal(If(clearHits, 0, 2), New HitsCollection(fileName).Count)
    End Sub

    <Fact>
    Public Sub TimeScaleDrawsATickEveryTenthOfASecondAndALongOneEachSecond()
        ' 100 pixels a second.
        Using scale As New TimeScale With {.Size = New Size(250, 25), .ForeColor = Color.Black, .BackColor = Color.White}
            ' Ticks fall every 10 pixels (a tenth of a second). Only multiples of 100 pixels, the
            ' whole seconds, reach down to row 9, and the gap at x + 5 stays light.
            scale.Redraw(0, 100.0F / Rate, Rate)
            Using bitmap As New Bitmap(250, 25)
                scale.DrawToBitmap(bitmap, New Rectangle(0, 0, 250, 25))
                Dim dark = Function(x As Integer, y As Integer) bitmap.GetPixel(x, y).R < 128
                For x = 0 To 240 Step 10
                    Assert.True(dark(x, 2), "tick at " & x)
                    Assert.Equal(x Mod 100 = 0, dark(x, 9))
                    Assert.False(dark(x + 5, 2))
                Next
            End Using
        End Using
    End Sub

End Class
