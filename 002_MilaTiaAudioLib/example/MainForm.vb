''' <summary>
''' Hosts AudioLib's controls as a program would: a WaveformViewer for the open audio file, a
''' VelocityLayersControl for the velocity map, each public call as a menu item, and the viewer's
''' status and progress in the status bar.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Nothing until the first file is opened. Until then, the commands in DoMenuCommand that need
    ''' a viewer do nothing.
    ''' </summary>
    Private WithEvents m_Viewer As WaveformViewer
    Private ReadOnly m_ViewerPanel As New Panel With {.Dock = DockStyle.Fill}
    Private ReadOnly m_VelocityMap As New VelocityLayersControl With {.Dock = DockStyle.Right}
    ''' <summary>
    ''' Spring lets the label take all the free width of the strip, which leaves the progress bar at
    ''' its own size on the right.
    ''' </summary>
    Private ReadOnly m_StatusLabel As New ToolStripStatusLabel("Ready") With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly m_Progress As New ToolStripProgressBar

    Public Sub New()
        Text = "MilaTia AudioLib Example"
        Size = New Size(900, 420)
        Dim menu As New MenuStrip
        AddMenu(menu, "File", "Open...", "Save Audio As...", "Save Hits as MIDI...", "Exit")
        AddMenu(menu, "View", "Redraw", "Zoom In", "Zoom Out")
        AddMenu(menu, "Hits", "Detect Hits", "Add Hit", "Delete Hit", "Undo", "Replace Hits")
        AddMenu(menu, "Velocity Map", "New", "Open...", "Save", "Save As...")
        Dim status As New StatusStrip
        status.Items.AddRange(New ToolStripItem() {m_StatusLabel, m_Progress})
        ' Docking is laid out from the last control in the collection to the first. The menu takes
        ' the top, the status strip the bottom and the velocity map the right edge, and then the
        ' viewer panel, first in the list, fills only what is left. The panel must stay first for
        ' that to hold.
        Controls.AddRange(New Control() {m_ViewerPanel, m_VelocityMap, status, menu})
        MainMenuStrip = menu
    End Sub

    Private Sub AddMenu(menu As MenuStrip, title As String, ParamArray items As String())
        Dim top As New ToolStripMenuItem(title)
        For Each item In items
            ' The tag joins the menu title and the item text: "File" and "Open..." give
            ' "FileOpen...", and "Velocity Map" and "Open..." give "Velocity MapOpen...".
            ' DoMenuCommand matches these exact strings, so renaming a menu item means changing
            ' its Case as well.
            top.DropDownItems.Add(New ToolStripMenuItem(item, Nothing, AddressOf Menu_Click) With {.Tag = title & item})
        Next
        menu.Items.Add(top)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' GetFullPath resolves a relative argument against the current directory before the file
        ' is opened.
        If My.Application.CommandLineArgs.Count > 0 Then OpenAudioFile(IO.Path.GetFullPath(My.Application.CommandLineArgs(0)))
    End Sub

    ''' <summary>
    ''' A viewer per file: disposing the old one saves its hits beside its audio file, and the new
    ''' one brings back the hits saved beside this one.
    ''' </summary>
    Private Sub OpenAudioFile(fileName As String)
        If m_Viewer IsNot Nothing Then m_Viewer.Dispose()
        ' Reassigning the WithEvents field detaches the status and progress handlers from the
        ' disposed viewer and attaches them to this one.
        m_Viewer = New WaveformViewer With {.Dock = DockStyle.Fill}
        ' The file is assigned before the viewer is added and redrawn, so the first Redraw has
        ' audio to draw.
        m_Viewer.AudioFile = AudioFileFactory.GetAudioFile(fileName)
        m_ViewerPanel.Controls.Add(m_Viewer)
        m_Viewer.Redraw()
        Text = "MilaTia AudioLib Example - " & m_Viewer.AudioFile.ShortFileName
    End Sub

    Private Function AskFileName(dialog As FileDialog, filter As String) As String
        dialog.Filter = filter
        ' Cancelling returns Nothing, and each caller checks for it before acting, so a cancelled
        ' dialog changes nothing.
        If dialog.ShowDialog(Me) = DialogResult.OK Then Return dialog.FileName
        Return Nothing
    End Function

    Private Sub Menu_Click(sender As Object, e As EventArgs)
        Try
            ' Every menu command runs through here. An exception from any of them is logged, with
            ' the application title and a DrumFix folder under My Documents, instead of escaping
            ' the click handler.
            DoMenuCommand(CStr(CType(sender, ToolStripMenuItem).Tag))
        Catch ex As Exception
            Logging.LogException(ex, My.Application.Info.Title, String.Format("{0}\MilaTia\DrumFix", My.Computer.FileSystem.SpecialDirectories.MyDocuments))
        End Try
    End Sub

    Private Sub DoMenuCommand(command As String)
        Const audioFilter As String = "Audio Files (*.wav;*.aif;*.aiff)|*.wav;*.aif;*.aiff"
        Dim fileName As String
        ' Commands that work without an audio file come first. All the others fall to Case Else,
        ' which needs a viewer.
        Select Case command
            Case "FileOpen..."
                fileName = AskFileName(New OpenFileDialog, audioFilter)
                If fileName IsNot Nothing Then OpenAudioFile(fileName)
            Case "FileExit" : Close()
            Case "Velocity MapNew" : m_VelocityMap.NewVelocityMap()
            Case "Velocity MapOpen..." : m_VelocityMap.OpenVelocityMap()
            Case "Velocity MapSave" : m_VelocityMap.SaveVelocityMap()
            Case "Velocity MapSave As..." : m_VelocityMap.SaveVelocityMapAs()
            Case Else
                If m_Viewer Is Nothing Then Exit Sub
                Select Case command
                    Case "FileSave Audio As..."
                        ' Save writes the open file's own format, so only its own type is offered.
                        fileName = AskFileName(New SaveFileDialog With {.FileName = m_Viewer.AudioFile.FileName},
                                               If(TypeOf m_Viewer.AudioFile Is WAVFile, "WAV Files (*.wav)|*.wav", "AIFF Files (*.aif;*.aiff)|*.aif;*.aiff"))
                        ' The dialog starts on the current file's name, and Save writes to
                        ' whatever path is chosen.
                        If fileName IsNot Nothing Then m_Viewer.AudioFile.Save(fileName)
                    Case "FileSave Hits as MIDI..."
                        fileName = AskFileName(New SaveFileDialog, "MIDI Files (*.mid)|*.mid")
                        ' The hits go out together with the audio file's sample rate and its peak
                        ' sample.
                        If fileName IsNot Nothing Then m_Viewer.Hits.SaveAsMIDIFile(fileName, m_Viewer.AudioFile.SampleRate, m_Viewer.AudioFile.MaxSample)
                    Case "ViewRedraw" : m_Viewer.Redraw()
                    Case "ViewZoom In" : m_Viewer.ZoomIn()
                    Case "ViewZoom Out" : m_Viewer.ZoomOut()
                    Case "HitsDetect Hits" : m_Viewer.DetectHits(True)
                    Case "HitsAdd Hit" : m_Viewer.AddHit()
                    Case "HitsDelete Hit" : m_Viewer.DeleteHit()
                    Case "HitsUndo" : m_Viewer.Undo()
                    ' The layers come from the velocity map docked at the right.
                    Case "HitsReplace Hits" : m_Viewer.ReplaceHits(m_VelocityMap.VelocityLayers)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Refreshing at once puts the message on screen before the viewer's work goes on.
    ''' </summary>
    Private Sub Viewer_BeginStatusMessage(message As String) Handles m_Viewer.BeginStatusMessage
        m_StatusLabel.Text = message
        RefreshStatus()
    End Sub

    Private Sub Viewer_EndStatusMessage() Handles m_Viewer.EndStatusMessage
        m_StatusLabel.Text = "Ready"
    End Sub

    Private Sub Viewer_BeginProgress(maxValue As Integer, message As String) Handles m_Viewer.BeginProgress
        ' Only the maximum is set here. The value stays at the 0 that EndProgress restores after
        ' each run, so every run starts empty.
        m_Progress.Maximum = maxValue
        m_StatusLabel.Text = message
        RefreshStatus()
    End Sub

    Private Sub Viewer_UpdateProgress(value As Integer) Handles m_Viewer.UpdateProgress
        ' A repeated value skips the forced repaint. A value above Maximum is dropped because the
        ' progress bar's Value setter rejects it with an ArgumentOutOfRangeException.
        If value = m_Progress.Value OrElse value > m_Progress.Maximum Then Exit Sub
        m_Progress.Value = value
        RefreshStatus()
    End Sub

    Private Sub Viewer_EndProgress() Handles m_Viewer.EndProgress
        m_Progress.Value = 0
        m_StatusLabel.Text = "Ready"
    End Sub

    ''' <summary>
    ''' Shows the status bar while the viewer is still busy. Under Mono the drawing reaches the
    ''' screen only when it is flushed.
    ''' </summary>
    Private Sub RefreshStatus()
        ' Owner is the StatusStrip that holds the label. Refresh repaints it right away instead of
        ' waiting for the message loop, and the Sync flush then waits for that drawing to finish.
        m_StatusLabel.Owner.Refresh()
        Using graphics = m_StatusLabel.Owner.CreateGraphics()
            graphics.Flush(Drawing2D.FlushIntention.Sync)
        End Using
    End Sub

End Class
