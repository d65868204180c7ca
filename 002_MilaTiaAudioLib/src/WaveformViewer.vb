Option Explicit On

Imports System.Drawing.Drawing2D

Imports MilaTia.AudioLib.HitsCollection
Imports MilaTia.Utilities

''' <summary>
''' Shows one channel of an audio file at a reduced view rate, draws its hits as vertical lines, and
''' lets the user select, add, delete, detect or replace hits, with undo snapshots kept on a stack.
''' </summary>
Public Class WaveformViewer
  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call.

  End Sub

#Region "Public Properties"

  ''' <summary>
  ''' Setting a file loads a new HitsCollection for its file name and drops the previous hits, but
  ''' it draws nothing; Redraw must be called before the canvas paints.
  ''' </summary>
  Public Property AudioFile() As AudioFileBase
    Get
      Return Me.m_AudioFile
    End Get
    Set(ByVal value As AudioFileBase)
      Me.m_AudioFile = value
      If Not Me.m_AudioFile Is Nothing Then
        Me.m_Hits = New HitsCollection(m_AudioFile.FileName)
      Else
        Me.m_Hits = Nothing
      End If
    End Set
  End Property

  Public ReadOnly Property Hits() As HitsCollection
    Get
      Return Me.m_Hits
    End Get
  End Property

#End Region
#Region "Public Methods"

  ''' <summary>
  ''' Zooms in by a factor of two if it is not at the maximum.
  ''' </summary>
  Public Sub ZoomIn()
    ' The check comes before doubling, so the scale can pass 1; for example, 0.75 becomes 1.5.
    If Me.m_Scale < 1 Then
      Me.m_Scale *= 2
      Me.SetMaxScroll()
      Me.picCanvas.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Zooms out by a factor of two if it is not at the minimum
  ''' </summary>
  Public Sub ZoomOut()
    ' The check comes before halving, so the scale can fall below m_MinZoom; for example, 0.008
    ' becomes 0.004.
    If Me.m_Scale > m_MinZoom Then
      Me.m_Scale /= 2
      Me.SetMaxScroll()
      Me.picCanvas.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Reads the audio file and redraws the view. This will erase any hits
  ''' detected.
  ''' </summary>
  Public Sub Redraw()
    Cursor.Current = Cursors.WaitCursor

    Try
      RaiseEvent BeginStatusMessage("Reading sample data...")

      ' m_SampleRateScale turns a view point index into a source sample index; for example, 44100
      ' / 11025 gives 4.
      Dim samples As Single(,) = Me.m_AudioFile.GetResamples(m_ViewSampleRate)
      Me.m_SampleRateScale = Me.m_AudioFile.SampleRate / m_ViewSampleRate

      RaiseEvent BeginProgress(100, "Creating waveform view...")

      ' One point is made per sample frame, and only channel 0 is plotted; for example, 2 channels
      ' of 22050 frames give 44100 / 2 = 22050 points.
      ReDim Me.m_WaveformPoints((samples.Length / Me.m_AudioFile.Channels) - 1)
      Dim i As Integer

      For i = 0 To Me.m_WaveformPoints.Length - 1
        Me.m_WaveformPoints(i).X = i
        Me.m_WaveformPoints(i).Y = samples(0, i)

        RaiseEvent UpdateProgress((100 / Me.m_WaveformPoints.Length) * i)
      Next

      ' The selected hit is cleared because, after an undo, it may no longer be in the collection.
      Me.m_SelectedHit = Nothing

      ' Paint exits until m_Loaded is set, and the Invalidate inside SetMinZoom is only queued, so
      ' the flag is already true when that paint runs.
      Me.SetMinZoom()
      m_Loaded = True

      RaiseEvent EndProgress()
    Finally
      Cursor.Current = Cursors.Default
    End Try
  End Sub

  ''' <summary>
  ''' Enable 'add hit' state.
  ''' </summary>
  Public Sub AddHit()
    ' The next mouse-up on the canvas places the hit (see picCanvas_MouseUp); Escape cancels this
    ' state.
    Me.m_AddingHit = True
    Me.picCanvas.Cursor = Cursors.IBeam
  End Sub

  ''' <summary>
  ''' Deletes the selected hit.
  ''' </summary>
  Public Sub DeleteHit()
    If Not Me.m_SelectedHit Is Nothing Then
      ' The hits are saved as a snapshot before the removal, so Undo can bring the deleted hit
      ' back.
      Me.AddHitHistory()

      Me.m_Hits.Remove(Me.m_SelectedHit)
      Me.m_SelectedHit = Nothing

      Me.picCanvas.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Restores the last state saved to memory.
  ''' </summary>
  Public Sub Undo()
    Me.DoUndo()
    ' Redraw runs after every undo, so a restored sample snapshot is re-read into the waveform
    ' points.
    Me.Redraw()
  End Sub

  ''' <summary>
  ''' Dectects the hits in this file.
  ''' </summary>
  Public Sub DetectHits(ByVal doredraw As Boolean)
    RaiseEvent BeginStatusMessage("Detecting hits...")

    Try
      ' The snapshot is taken before detection, so one Undo restores the hits from before it.
      Me.AddHitHistory()

      Me.m_Hits.Detect(Me.m_AudioFile.SampleRate, Me.m_AudioFile.MaxSample, Me.m_AudioFile.Samples, Me.m_AudioFile.FileName)

      If doredraw Then
        Me.picCanvas.Invalidate()
      End If
    Finally
      RaiseEvent EndStatusMessage()
    End Try
  End Sub

  ''' <summary>
  ''' Clears the history.
  ''' </summary>
  Public Sub ClearHistory()
    ' Popping every entry empties the stack, so later undos do nothing until new snapshots are
    ' pushed.
    If Not Me.m_History Is Nothing Then
      While Me.m_History.Count > 0
        Dim content As Object = Me.m_History.Pop
        content = Nothing
      End While
    End If
  End Sub

  ''' <summary>
  ''' Adds hits history.
  ''' </summary>
  Public Sub AddHitHistory()
    If Not Me.m_Hits Is Nothing Then
      ' When the collection is empty, the length is -1 and hitArray becomes an empty array, so an
      ' empty snapshot is still pushed and undoing to it clears the hits.
      Dim length As Integer = Me.m_Hits.Count - 1
      Dim hitArray(length) As Hit
      Me.m_Hits.CopyTo(hitArray)

      Me.m_History.Push(hitArray)
    End If
  End Sub

  ''' <summary>
  ''' Adds sample history.
  ''' </summary>
  Public Sub AddSampleHistory()
    If Not Me.m_AudioFile Is Nothing Then
      ' The copy has the same channel-by-frame shape, and Array.Copy copies the multidimensional
      ' arrays element by element in row-major order.
      Dim samples(Me.m_AudioFile.Channels - 1, Me.m_AudioFile.Samples.GetLength(1) - 1) As Single
      Array.Copy(Me.m_AudioFile.Samples, samples, Me.m_AudioFile.Samples.Length)

      Me.m_History.Push(samples)
    End If
  End Sub

  ''' <summary>
  ''' Replace the hits with samples.
  ''' </summary>
  Public Function ReplaceHits(ByVal velocitylayers As List(Of VelocityLayerControl)) As Boolean
    RaiseEvent BeginStatusMessage("Replacing hits...")

    Try
      ' The snapshot stays on the stack even when ReplaceHits returns False.
      Me.AddSampleHistory()

      If Me.m_Hits.ReplaceHits(Me.m_AudioFile.Samples, Me.m_AudioFile.SampleRate, Me.m_AudioFile.MaxSample, velocitylayers) Then
        Me.Redraw()

        Return True
      Else
        Return False
      End If
    Finally
      RaiseEvent EndStatusMessage()
    End Try
  End Function

#End Region
#Region "Public Events"
  Public Event BeginStatusMessage(ByVal message As String)
  Public Event EndStatusMessage()
  Public Event BeginProgress(ByVal maxValue As Integer, ByVal message As String)
  Public Event UpdateProgress(ByVal value As Integer)
  Public Event EndProgress()
#End Region
#Region "Private Methods"

  ''' <summary>
  ''' The history holds two kinds of entries, Hit() arrays and Single(,) sample arrays, and the type
  ''' test picks which state to restore; an empty hit snapshot also deletes the hit file.
  ''' </summary>
  Private Sub DoUndo()
    If Me.m_History.Count > 0 Then
      Dim content As Object = Me.m_History.Pop

      If TypeOf content Is Hit() Then
        Me.m_Hits.Clear()
        Me.m_Hits.AddRange(content)

        If Me.m_Hits.Count = 0 Then
          Me.m_Hits.DeleteHitFile()
        End If
      Else
        Me.m_AudioFile.Samples = content
      End If
    End If
  End Sub

  Private Sub SetMinZoom()
    ' m_WidthScale is the pixels-per-point scale that fits the whole waveform in the canvas; for
    ' example, 800 pixels over 22050 points gives about 0.036, while 400000 points give 0.002,
    ' which is raised to 0.005, so the waveform then needs scrolling.
    Me.m_WidthScale = Me.picCanvas.Width / Me.m_WaveformPoints.Length
    Me.m_Scale = Math.Max(Me.m_WidthScale, m_MinZoom)

    ' The scrollbar always runs from 0 to 10000, whatever the length of the waveform, and each
    ' Redraw or resize resets it to the start.
    Me.HScrollBar1.Maximum = 10000
    Me.HScrollBar1.Value = 0
    Me.SetMaxScroll()

    Me.picCanvas.Invalidate()
  End Sub

  Private Sub SetMaxScroll()
    ' LargeChange is the visible fraction of the waveform on the 0–10000 range; for example,
    ' zooming in twice from m_WidthScale gives a ratio of 1/4 and a LargeChange of 2500, and
    ' SmallChange is a tenth of that.
    Me.HScrollBar1.LargeChange = CInt(Me.HScrollBar1.Maximum * (Me.m_WidthScale / Me.m_Scale))
    Me.HScrollBar1.SmallChange = CInt(Me.HScrollBar1.LargeChange * 0.1)
  End Sub

  Private Sub picCanvas_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCanvas.MouseDown
    Try
      If Not Me.m_Hits Is Nothing AndAlso Not Me.m_AddingHit Then
        ' The pixel is turned into a view point (e.X / m_Scale plus the scroll offset), then into
        ' a source sample index; for example, a scroll of 1000, X of 200 and scale of 0.5 give
        ' (1000 + 400) × 4 = 5600.
        Dim samplepos As Integer = ((Me.m_ScrollPos + (e.X / Me.m_Scale)) * Me.m_SampleRateScale)

        For Each currentHit As HitsCollection.Hit In Me.m_Hits
          ' Hits within 500 source samples of the click match, and the first match in the
          ' collection's order wins.
          If samplepos >= currentHit.FirstSampleIndex - 500 AndAlso samplepos <= currentHit.FirstSampleIndex + 500 Then
            Me.m_SelectedHit = currentHit
            Me.picCanvas.Invalidate()

            Exit Sub
          End If
        Next

        ' A click away from every hit clears the selection.
        If Not Me.m_SelectedHit Is Nothing Then
          Me.m_SelectedHit = Nothing
          Me.picCanvas.Invalidate()
        End If
      End If
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

  Private Sub picCanvas_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCanvas.MouseUp
    Try
      If Me.m_AddingHit Then
        Me.m_AddingHit = False
        Me.AddHitHistory()

        Dim samplepos As Integer = ((Me.m_ScrollPos + (e.X / Me.m_Scale)) * Me.m_SampleRateScale)
        ' The hit takes the largest sample within 1000 samples of the click, and falls back to the
        ' file's maximum sample when that result is 0.
        Dim maxsample As Single = Me.m_AudioFile.GetLargestSampleInRange(samplepos, 1000)

        If maxsample = 0 Then
          maxsample = Me.m_AudioFile.MaxSample
        End If

        Me.m_Hits.AddHitAt(samplepos, maxsample)

        Me.picCanvas.Cursor = Cursors.Default
        Me.picCanvas.Invalidate()
      End If
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

  Private Sub picCanvas_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picCanvas.Paint
    Dim drawPen As New Pen(Color.Black, 0)
    Dim pointcount As Integer

    Try
      ' Nothing is drawn until Redraw has read a file.
      If Not Me.m_Loaded Then Exit Sub
      ' The scrollbar value maps proportionally onto the point array; for example, 22050 points
      ' and a value of 5000 give 22050 / 10000 × 5000 = 11025.
      Me.m_ScrollPos = ((Me.m_WaveformPoints.Length / Me.HScrollBar1.Maximum) * Me.HScrollBar1.Value)
      pointcount = CInt(Math.Min(Me.picCanvas.Width / Me.m_Scale, Me.m_WaveformPoints.Length))

      ' The view is clamped to end on the last point when it would run past the end, or when the
      ' scrollbar is at its highest reachable value (Value + LargeChange reaching Maximum).
      If (Me.m_ScrollPos + pointcount) > Me.m_WaveformPoints.Length OrElse (Me.HScrollBar1.Value + Me.HScrollBar1.LargeChange) >= Me.HScrollBar1.Maximum Then
        Me.m_ScrollPos = Me.m_WaveformPoints.Length - pointcount
      End If

      Dim waveformpoints(pointcount - 1) As PointF
      Array.Copy(Me.m_WaveformPoints, Me.m_ScrollPos, waveformpoints, 0, pointcount)

      ' The translate is prepended, so each point becomes (m_Scale × (x − scroll), height/2 × (y +
      ' 1)): y = −1 maps to the top row and y = 1 to the bottom row.
      e.Graphics.ScaleTransform(Me.m_Scale, Me.picCanvas.Height / 2)
      e.Graphics.TranslateTransform(-Me.m_ScrollPos, 1)
      ' Mono's libgdiplus scales a width-0 pen with the graphics, so it is scaled back to one pixel.
      drawPen.ScaleTransform(1 / Me.m_Scale, 2 / Me.picCanvas.Height)

      e.Graphics.Clear(Color.White)
      e.Graphics.DrawLines(drawPen, waveformpoints)

      ' Hit positions are source sample indexes, so they are divided by m_SampleRateScale to fall
      ' into view-point coordinates, and each line spans the full height from −1 to 1.
      If Me.m_Hits.Count > 0 Then
        drawPen.Color = Color.Red

        For Each currentHit As HitsCollection.Hit In Me.m_Hits
          e.Graphics.DrawLine(drawPen, currentHit.FirstSampleIndex / m_SampleRateScale, -1, currentHit.FirstSampleIndex / Me.m_SampleRateScale, 1)
        Next
      End If

      If Not Me.m_SelectedHit Is Nothing Then
        drawPen.Color = Color.Blue

        e.Graphics.DrawLine(drawPen, Me.m_SelectedHit.FirstSampleIndex / Me.m_SampleRateScale, -1, Me.m_SelectedHit.FirstSampleIndex / Me.m_SampleRateScale, 1)
      End If

      ' The time scale is given the same offset, scale and view rate, so it lines up with the
      ' waveform.
      Me.TimeScale1.Redraw(Me.m_ScrollPos, Me.m_Scale, m_ViewSampleRate)
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    Finally
      drawPen.Dispose()
    End Try
  End Sub

  Private Sub picCanvas_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picCanvas.Resize
    Try
      If Me.m_Loaded Then
        Me.SetMinZoom()
      End If
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

  ''' <summary>
  ''' Hits are saved beside the audio file when any exist; otherwise the hit file is deleted. The
  ''' audio file is then disposed.
  ''' </summary>
  Private Sub WaveformViewer_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
    Try
      If Not Me.m_AudioFile Is Nothing Then
        ' Clean up Hit collection
        If Not Me.m_Hits Is Nothing Then
          If Me.m_Hits.Count > 0 Then
            Me.m_Hits.SerializeToFile(Me.m_AudioFile.FileName)
          Else
            Me.m_Hits.DeleteHitFile()
          End If

          Me.m_Hits.Clear()
          Me.m_Hits = Nothing
        End If

        Me.m_AudioFile.Dispose()
        Me.m_AudioFile = Nothing
      End If

      If Not Me.m_WaveformPoints Is Nothing Then
        Me.m_WaveformPoints = Nothing
      End If

      Me.picCanvas.Dispose()
      Me.ClearHistory()
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

  Private Sub WaveformViewer_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
    Try
      If e.KeyCode = Keys.Escape Then
        If Me.m_AddingHit Then
          Me.m_AddingHit = False
          Me.picCanvas.Cursor = Cursors.Default
        End If

        If Not Me.m_SelectedHit Is Nothing Then
          Me.m_SelectedHit = Nothing
          Me.picCanvas.Invalidate()
        End If
      End If
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

  Private Sub TimeScale1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TimeScale1.KeyUp
    Try
      ' Key-ups from the time scale are forwarded, so Escape also works while that control has
      ' focus.
      Me.WaveformViewer_KeyUp(sender, e)
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

  Private Sub HScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar1.Scroll
    Try
      ' Paint reads the new scrollbar value itself, so repainting is all that is needed here.
      Me.picCanvas.Invalidate()
    Catch ex As Exception
      Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
    End Try
  End Sub

#End Region
#Region "Private Variables"

  Private m_AudioFile As AudioFileBase
  Private m_Hits As HitsCollection

  Private m_WaveformPoints() As PointF
  ''' <summary>
  ''' Pixels per waveform point: ZoomIn stops doubling once it reaches 1, ZoomOut stops halving at
  ''' m_MinZoom, and SetMinZoom resets it to the fit-to-width value.
  ''' </summary>
  Private m_Scale As Single = 1
  Private m_WidthScale As Single = 1
  Private m_AddingHit As Boolean
  Private m_SelectedHit As Hit

  ''' <summary>
  ''' A LIFO stack of Hit() and Single(,) snapshots, popped by DoUndo.
  ''' </summary>
  Private m_History As New Stack
  Private m_Loaded As Boolean = False
  ''' <summary>
  ''' The source sample rate divided by the view rate, set by Redraw.
  ''' </summary>
  Private m_SampleRateScale As Single

  Private Const m_MinZoom As Single = 0.005
  Private Const m_ViewSampleRate As Integer = 11025

  ''' <summary>
  ''' The index of the first visible point; it is set only in Paint, so the mouse handlers use the
  ''' offset from the last paint.
  ''' </summary>
  Private m_ScrollPos As Integer

#End Region
End Class
