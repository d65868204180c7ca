Public NotInheritable Class AudioFileFactory
    '''<summary>This factory method returns an AudioFileBase implementation of the 
    ''' appropriate type given a filename. Use this to initialise from an existing file.</summary>
    '''<param name="fileName">A full file path</param>
    Public Shared Function GetAudioFile(ByVal fileName As String) As AudioFileBase
        Dim audioFile As AudioFileBase = Nothing
        'check extension of file
        Select Case System.IO.Path.GetExtension(fileName).ToUpper()
            Case ".WAV"
                audioFile = New WAVFile()
            Case ".AIF", ".AIFF"
                audioFile = New AIFFile()
            Case Else
                Throw New NotSupportedException("Unsupported audio file type: " & fileName)
        End Select
        'open file
        audioFile.Open(fileName)
        Return audioFile
    End Function
    '''<summary>This factory method returns an AudioFileBase implementation of the
    ''' appropriate type given a filename. Use this to create a new file.</summary>
    '''<param name="fileName">A full file path</param>
    '''<param name="bitsPerSample">The bit depth</param>
    '''<param name="sampleRate">The sampleRate</param>
    '''<param name="channels">The number of channels</param>
    Public Shared Function CreateAudioFile(ByVal fileName As String, _
        ByVal bitsPerSample As Byte, ByVal sampleRate As Integer, _
        ByVal channels As Integer) As AudioFileBase

        Dim audioFile As AudioFileBase = Nothing
        'check extension of file
        Select Case System.IO.Path.GetExtension(fileName).ToUpper()
            Case ".WAV"
                audioFile = New WAVFile(bitsPerSample, sampleRate, channels)
            Case ".AIF", ".AIFF"
                audioFile = New AIFFile(bitsPerSample, sampleRate, channels)
        End Select

        Return audioFile
    End Function

    Private Sub New()
    End Sub

End Class
