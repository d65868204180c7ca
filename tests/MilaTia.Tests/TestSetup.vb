' WinForms under Mono runs on one thread, and the tests share Mono's registry, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSetup

    ''' <summary>
    ''' Writes a mono or stereo WAV or AIFF file (by extension) through AudioLib's own writer.
    ''' </summary>
    Function WriteAudioFile(fileName As String, samples As Single(,), Optional bitsPerSample As Byte = 16, Optional sampleRate As Integer = 44100) As MilaTia.AudioLib.AudioFileBase
        Dim audioFile = MilaTia.AudioLib.AudioFileFactory.CreateAudioFile(fileName, bitsPerSample, sampleRate, samples.GetLength(0))
        audioFile.Samples = samples
        audioFile.Save(fileName)
        Return audioFile
    End Function

    ''' <summary>
    ''' Answers the next modal dialog as a user would: once it has shown, xdotool types the text
    ''' into its focused field and presses Return.
    ''' </summary>
    Sub AnswerNextDialog(text As String)
        Process.Start("sh", "-c ""sleep 2; xdotool type --delay 5 '" & text & "'; xdotool key Return""")
    End Sub

    Function NewTempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "milatia-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module
