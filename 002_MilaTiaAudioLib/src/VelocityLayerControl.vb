Imports MilaTia.Utilities.Logging

''' <summary>
''' One layer of a velocity map: the replacement drum sample and the velocity range, from 0 to
''' 100, whose hits it replaces.
''' </summary>
<CLSCompliant(True)> Partial Public Class VelocityLayerControl

    ''' <summary>
    ''' Nothing means the layer has no sample. The AudioFile setter keeps the button text in step
    ''' with this field.
    ''' </summary>
    Private m_AudioFile As AudioFileBase

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Properties"
    Public Property AudioFile() As AudioFileBase
        Get
            Return m_AudioFile
        End Get
        Set(ByVal value As AudioFileBase)
            m_AudioFile = value
            If m_AudioFile Is Nothing Then
                btnAudioFile.Text = "(none)"
            Else
                btnAudioFile.Text = m_AudioFile.ShortFileName
            End If
        End Set
    End Property

    Public Property MinVelocity() As Integer
        Get
            Return CInt(nudMinVelocity.Value)
        End Get
        Set(ByVal value As Integer)
            ' The value goes through the NumericUpDown, so a value outside its Minimum and Maximum
            ' throws ArgumentOutOfRangeException, and the getter's CInt rounds its Decimal.
            nudMinVelocity.Value = value
        End Set
    End Property

    Public Property MaxVelocity() As Integer
        Get
            Return CInt(nudMaxVelocity.Value)
        End Get
        Set(ByVal value As Integer)
            nudMaxVelocity.Value = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Resets to a blank layer that covers the whole 0 to 100 range with no sample.
    ''' </summary>
    Public Sub Clear()
        AudioFile = Nothing
        MinVelocity = 0
        MaxVelocity = 100
    End Sub

    ''' <summary>
    ''' One element with the range and the audio file's short name.
    ''' </summary>
    Public Function ToXml() As String
        Dim document As New Xml.XmlDocument
        ' The element is only created, never appended, and OuterXml writes it alone. For 10 to 60
        ' with kick.wav the result is <VelocityLayer MinVelocity="10" MaxVelocity="60"
        ' AudioFile="kick.wav" />.
        Dim layer As Xml.XmlElement = document.CreateElement("VelocityLayer")
        layer.SetAttribute("MinVelocity", CStr(MinVelocity))
        layer.SetAttribute("MaxVelocity", CStr(MaxVelocity))
        ' Only the short name is stored, so FromXml can find the sample only in the folder it is
        ' given.
        If m_AudioFile IsNot Nothing Then layer.SetAttribute("AudioFile", m_AudioFile.ShortFileName)
        Return layer.OuterXml
    End Function

    ''' <summary>
    ''' Restores the range, and opens the audio file of the saved name from the map's folder.
    ''' </summary>
    Public Sub FromXml(ByVal xml As String, ByVal directory As String)
        Dim document As New Xml.XmlDocument
        ' With no resolver, loading fetches no external DTD or entity.
        document.XmlResolver = Nothing
        document.LoadXml(xml)
        Dim layer As Xml.XmlElement = document.DocumentElement
        ' A missing or non-numeric attribute makes CInt throw. The values also pass through the
        ' same NumericUpDown limits as the properties do.
        MinVelocity = CInt(layer.GetAttribute("MinVelocity"))
        MaxVelocity = CInt(layer.GetAttribute("MaxVelocity"))
        ' GetAttribute returns String.Empty when the attribute is absent, which is how a layer
        ' saved without a sample comes back as Nothing.
        If layer.GetAttribute("AudioFile") = String.Empty Then
            AudioFile = Nothing
        Else
            AudioFile = AudioFileFactory.GetAudioFile(IO.Path.Combine(directory, layer.GetAttribute("AudioFile")))
        End If
    End Sub
#End Region

#Region " Events "
    Private Sub btnAudioFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAudioFile.Click
        Try
            Dim openFileDlg As New OpenFileDialog
            openFileDlg.Filter = "Audio Files (*.wav;*.aif;*.aiff)|*.wav;*.aif;*.aiff"
            If openFileDlg.ShowDialog = DialogResult.OK Then
                AudioFile = AudioFileFactory.GetAudioFile(openFileDlg.FileName)
            End If
        Catch ex As Exception
            ' A file that cannot be opened is logged and leaves the previous AudioFile in place,
            ' because the assignment never runs.
            LogException(ex, My.Application.Info.Title, My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\MilaTia\DrumFix")
        End Try
    End Sub
#End Region
End Class
