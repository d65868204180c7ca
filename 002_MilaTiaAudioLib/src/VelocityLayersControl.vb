Imports MilaTia.Utilities.Logging
Imports System.Drawing.Drawing2D

<CLSCompliant(True)> Partial Public Class VelocityLayersControl

    ''' <summary>
    ''' Holds the current map path. While it is Nothing or empty, VB string comparison treats it as
    ''' empty, so saving goes through Save As first.
    ''' </summary>
    Private m_FileName As String
    ''' <summary>
    ''' Filled once in Load. A layer's position here matches the position of its element in a saved
    ''' or loaded file.
    ''' </summary>
    Private m_VelocityLayers As New List(Of VelocityLayerControl)

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Properties"
    Public ReadOnly Property VelocityLayers() As List(Of VelocityLayerControl)
        Get
            Return m_VelocityLayers
        End Get
    End Property
#End Region

#Region " Overriding Methods "

#End Region

#Region " Methods "
    ''' <summary>
    ''' Forgets the path so that the next save asks for a new one instead of overwriting the
    ''' previous map.
    ''' </summary>
    Public Sub NewVelocityMap()
        Me.Visible = True
        For Each VelocityLayer As VelocityLayerControl In m_VelocityLayers
            VelocityLayer.Clear()
        Next
        m_FileName = String.Empty
    End Sub
    Public Sub OpenVelocityMap()
        Me.Visible = True
        Dim OpenFileDlg As New OpenFileDialog
        OpenFileDlg.Filter = "Velocity Maps (*.dfm)|*.dfm"
        OpenFileDlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\MilaTia\DrumFix\Velocity Maps"
        If OpenFileDlg.ShowDialog = DialogResult.OK Then
            m_FileName = OpenFileDlg.FileName
            Dim document As New Xml.XmlDocument
            ' With no resolver, the document does not fetch external resources such as DTDs while
            ' loading.
            document.XmlResolver = Nothing
            document.Load(m_FileName)

            Dim count As Integer = 0
            ' Layers receive the map's folder, because saving puts their audio files there.
            Dim directory As String = IO.Path.GetDirectoryName(m_FileName)
            ' The nth child element of the root goes to the nth layer. A file with more elements
            ' than the four layers runs past the end of the list.
            For Each element As Xml.XmlElement In document.FirstChild.ChildNodes
                m_VelocityLayers(count).FromXml(element.OuterXml, directory)
                count += 1
            Next
        End If
    End Sub
    Public Sub SaveVelocityMap()
        ' Save As sets the path and calls back here, so this branch runs at most once per save.
        If m_FileName = String.Empty Then
            SaveVelocityMapAs()
            Exit Sub
        End If
        Dim directory As String = IO.Path.GetDirectoryName(m_FileName)

        Dim document As String = "<DrumFixVelocityMap>" & vbNewLine
        For Each VelocityLayer As VelocityLayerControl In m_VelocityLayers
            document &= vbTab & VelocityLayer.ToXml & vbNewLine
            ' An empty layer has no audio file to copy.
            If VelocityLayer.AudioFile Is Nothing Then Continue For
            Dim audioFile As String = directory & "\" & VelocityLayer.AudioFile.ShortFileName
            ' Keeps the samples beside the map file. A file that already exists with the same
            ' short name is left untouched rather than overwritten.
            If IO.File.Exists(audioFile) = False Then
                IO.File.Copy(VelocityLayer.AudioFile.FileName, directory & "\" & VelocityLayer.AudioFile.ShortFileName, True)
            End If
        Next
        document &= "</DrumFixVelocityMap>"
        ' Deleting first matters because AppendAllText would otherwise add the new XML after the
        ' old contents.
        If IO.File.Exists(m_FileName) Then IO.File.Delete(m_FileName)
        IO.File.AppendAllText(m_FileName, document)
    End Sub
    Public Sub SaveVelocityMapAs()
        Dim saveFileDlg As New SaveFileDialog
        saveFileDlg.Filter = "Velocity Maps (*.dfm)|*.dfm"
        saveFileDlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\MilaTia\DrumFix\Velocity Maps"
        If saveFileDlg.ShowDialog = DialogResult.OK Then
            ' The path is set before the call so Save does not come back here. If the dialog is
            ' cancelled, nothing changes.
            m_FileName = saveFileDlg.FileName
            SaveVelocityMap()
        End If
    End Sub
#End Region

#Region " Events "
    Private Sub ReplaceHitsControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The order of these four adds defines the layer-to-element mapping used by open and
            ' save.
            m_VelocityLayers.Add(VelocityLayerControl1)
            m_VelocityLayers.Add(VelocityLayerControl2)
            m_VelocityLayers.Add(VelocityLayerControl3)
            m_VelocityLayers.Add(VelocityLayerControl4)
        Catch ex As Exception
            LogException(ex, My.Application.Info.Title, My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\MilaTia\DrumFix")
        End Try
    End Sub

    Private Sub lblTitle_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblTitle.Paint
        Try
            'Paint along the top of the displayrectangle: a horizontal gradient (active captions) to the right
            Dim theGradientBrush As New LinearGradientBrush(lblTitle.DisplayRectangle, SystemColors.ActiveCaption, SystemColors.GradientActiveCaption, LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(theGradientBrush, lblTitle.DisplayRectangle)
            theGradientBrush.Dispose()
            ' NoClip lets the text extend past the rectangle. The alignments centre it vertically
            ' and start it at the left edge.
            Using theStringFormat As New StringFormat(StringFormatFlags.NoClip)
                theStringFormat.LineAlignment = StringAlignment.Center
                theStringFormat.Alignment = StringAlignment.Near
                e.Graphics.DrawString(lblTitle.Text, lblTitle.Font, SystemBrushes.ActiveCaptionText, lblTitle.DisplayRectangle, theStringFormat)
            End Using
        Catch ex As Exception
            LogException(ex, My.Application.Info.Title, My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\MilaTia\DrumFix")
        End Try
    End Sub
#End Region
End Class
