Imports Microsoft.Win32
Imports MilaTia.AudioLib
Imports MainForm = MilaTia.ClipGenerate.MainForm

Module ClipGenerateTestSetup

    ''' <summary>
    ''' The F1 test expects exactly ProductPage in the browser log. RegisterUrl is handed to the
    ''' registration script and written to the registry key, and the request dialog's link must
    ''' equal it.
    ''' </summary>
    Public Const ProductPage = "http://www.audiotools.example/software/clipgenerate"
    Public Const RegisterUrl = "http://www.audiotools.example/register"

    ''' <summary>
    ''' Once a window of the given title shows, clicks in it (at its top left unless told where) and presses a
    ''' key; after 30 s it presses the key anyway, so no test hangs on a dialog. Returns a file that exists if the title showed.
    ''' </summary>
    Function AnswerDialog(title As String, key As String, Optional clickAt As String = "5 5") As String
        ' The marker sits alone in a new folder, so it exists only if this call's watcher saw the
        ' title; callers test File.Exists on it after the action.
        Dim seen = Path.Combine(NewTempFolder(), "seen")
        ' clickAt is an "x y" offset inside the found window $w; the click picks or focuses a
        ' point there before the key, and the half-second sleep lets it land first.
        Dim click = "xdotool mousemove --window $w " & clickAt & " click 1; sleep 0.5; "
        ' The shell runs detached and polls 60 times at 0.5 s for a visible window whose name
        ' matches the anchored pattern, so titles are regular expressions (hence ".*Error" and
        ' escaped parentheses). It touches the marker and stops at the first match, and sends the
        ' click and key after the loop whether or not a window was found. The call returns at
        ' once, so it must be made before the step that opens the dialog.
        Process.Start("sh", "-c ""for i in $(seq 60); do w=$(xdotool search --onlyvisible --name '^" & title & "$' | head -1); [ -n \""$w\"" ] && touch '" & seen & "' && break; sleep 0.5; done; sleep 1; " & click & "xdotool key " & key & """")
        Return seen
    End Function

    Function WaitForFile(fileName As String) As String
        ' Polls every 50 ms for up to 30 s, pumping messages so forms in this process keep
        ' running. The text is trimmed, so a one-line browser log compares equal to a URL, and a
        ' file that never appears yields an empty string.
        Dim until = Now.AddSeconds(30)
        While Not File.Exists(fileName) AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return If(File.Exists(fileName), File.ReadAllText(fileName).Trim(), "")
    End Function

    ''' <summary>Whether the program ends by itself within the time; if not it is ended, so none is left open.</summary>
    Function Ends(program As Process, seconds As Integer) As Boolean
        If program.WaitForExit(seconds * 1000) Then Return True
        program.Kill()
        Return False
    End Function

    Function Find(Of T As Control)(form As Form, name As String) As T
        ' Searches the whole control tree and takes the first match. A missing name throws
        ' IndexOutOfRangeException and a wrong type throws InvalidCastException, so a renamed
        ' control fails the test at once.
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Starts the program as its user does, in a fresh home (so its own Mono registry), registered there
    ''' first by the installer stand-in unless told not to. Its web browser (the user's default for http) writes
    ''' each page it opens to browserLog.
    ''' </summary>
    Function RunProgram(home As String, register As Boolean, Optional browserLog As String = "") As Process
        Dim program = Path.Combine(AppContext.BaseDirectory, "MilaTia.ClipGenerate.exe")
        Dim browser = Path.Combine(home, "browser")
        ' The browser script appends its first argument, the opened URL, as one line to
        ' browserLog.
        File.WriteAllText(browser, "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & browserLog & "'" & vbLf)
        Directory.CreateDirectory(Path.Combine(home, ".config"))
        ' mimeapps.list and the .desktop entry in the fresh home make that script the default http
        ' handler, so a link the program opens through the desktop reaches the log.
        File.WriteAllText(Path.Combine(home, ".config", "mimeapps.list"), "[Default Applications]" & vbLf & "x-scheme-handler/http=test-browser.desktop" & vbLf)
        Directory.CreateDirectory(Path.Combine(home, ".local", "share", "applications"))
        File.WriteAllText(Path.Combine(home, ".local", "share", "applications", "test-browser.desktop"),
            "[Desktop Entry]" & vbLf & "Type=Application" & vbLf & "Name=Test browser" & vbLf & "Exec=" & browser & " %u" & vbLf)
        ' The script has to be executable before the program launches it; chmod runs in the same
        ' shell, ahead of mono.
        Dim script = "chmod +x '" & browser & "'; "
        ' The registration script gets the install folder, a data folder under the fresh home and
        ' the registration URL, and it finishes before the program starts.
        If register Then script &= "sh '" & Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/register-clipgenerate.sh") & "' '" &
            AppContext.BaseDirectory & "' '" & home & "/data' " & RegisterUrl & "; "
        ' exec replaces the shell with mono, so the returned Process is the program itself and
        ' Ends can wait for it or kill it.
        Dim info As New ProcessStartInfo("sh", "-c """ & script & "exec mono '" & program & "'""")
        info.UseShellExecute = False
        ' HOME is changed only for this child, so the program's settings, log and registry land in
        ' the fresh home and separate runs don't see each other's.
        info.EnvironmentVariables("HOME") = home
        Return Process.Start(info)
    End Function

End Module

''' <summary>The program itself, each run in a fresh home with its own Mono registry.</summary>
Public Class ClipGenerateProgramTests

    <Fact>
    Public Sub UnregisteredStartIsRefusedOffersTheErrorForTheLogAndEnds()
        Dim home = NewTempFolder()
        ' Armed before the program starts, so the watcher is already polling when the error dialog
        ' shows; Return accepts it.
        Dim seen = AnswerDialog(".*Error", "Return")
        Using program = RunProgram(home, False)
            ' False means the program was still running after 60 s and was killed.
            Assert.True(Ends(program, 60))
        End Using
        Assert.True(File.Exists(seen))
        ' Single fails on no log or on several; under the fresh home, only this run's logs can be
        ' found.
        Dim log = Assert.Single(Directory.GetFiles(Path.Combine(home, "MilaTia", "ClipGenerate"), "*.log"))
        Assert.Contains("LicenseException", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub RegisteredStartShowsTheRequestWhoseLinkOpensThenDemoModeUntilClose()
        Dim home = NewTempFolder()
        Dim opened = Path.Combine(home, "opened.txt")
        ' Both watchers run side by side. The request dialog is clicked at 262,121, where the test
        ' expects its registration link, and is then escaped; the demo window is escaped after it,
        ' which ends the program.
        Dim request = AnswerDialog("Authorise Product", "Escape", "262 121")
        Dim demo = AnswerDialog("MilaTia ClipGenerate \(Demo\)", "Escape")
        Using program = RunProgram(home, True, opened)
            Assert.True(Ends(program, 60))
        End Using
        Assert.True(File.Exists(request))
        Assert.True(File.Exists(demo))
        ' The browser script is its own process, so its log is waited for rather than read at
        ' once.
        Assert.Equal(RegisterUrl, WaitForFile(opened))
    End Sub

    <Fact>
    Public Sub F1OpensTheProductPage()
        Dim home = NewTempFolder()
        Dim opened = Path.Combine(home, "opened.txt")
        AnswerDialog("Authorise Product", "Escape")
        ' The demo window is clicked near its top edge to focus it, then given F1.
        AnswerDialog("MilaTia ClipGenerate \(Demo\)", "F1", "300 10")
        Using program = RunProgram(home, True, opened)
            ' The page is read while the program still runs. Only then is a fresh watcher armed to
            ' close it, since the earlier one already spent its key on F1.
            Dim page = WaitForFile(opened)
            AnswerDialog("MilaTia ClipGenerate \(Demo\)", "Escape")
            Assert.True(Ends(program, 30))
            Assert.Equal(ProductPage, page)
        End Using
    End Sub

End Class

''' <summary>
''' Registers ClipGenerate without a licence, as its installer does, so MainForm starts in demo mode; shows
''' the first MainForm, whose registration request is read and then closed as a user
''' would. Puts back the registry key as it was.
''' </summary>
Public Class ClipGenerateDemo
    Implements IDisposable

    Const KeyName = "SOFTWARE\MilaTia\Products\MilaTia.ClipGenerate"
    ''' <summary>
    ''' Holds every value under the key from before the fixture wrote it; it is empty if the key was
    ''' absent, so Dispose then just deletes the key.
    ''' </summary>
    Private ReadOnly m_SavedKey As New Dictionary(Of String, Object)
    Public ReadOnly FirstForm As MainForm
    ''' <summary>
    ''' Set by the timer in New from the request form's fields; both stay Nothing if that form never
    ''' opens.
    ''' </summary>
    Public RequestCode, RequestLink As String

    Public Sub New()
        Using key = Registry.CurrentUser.OpenSubKey(KeyName)
            If key IsNot Nothing Then
                ' Saved before WriteKey deletes the tree.
                For Each name In key.GetValueNames() : m_SavedKey(name) = key.GetValue(name) : Next
            End If
        End Using
        ' Folder values end in a backslash. The install folder's trailing slash is trimmed first
        ' so it ends in just one separator, e.g. "/x/bin/" becomes "/x/bin\".
        WriteKey(New Dictionary(Of String, Object) From {{"InstallFolder", AppContext.BaseDirectory.TrimEnd("/"c) & "\"},
            {"DataFolder", NewTempFolder() & "\"}, {"RegisterUrl", RegisterUrl}})

        ' A WinForms timer ticks on this thread only while messages are pumped, such as inside a
        ' modal dialog's loop, which is while the request form can be open.
        Dim reader As New Timer With {.Interval = 100}
        AddHandler reader.Tick, Sub()
                                    For Each open As Form In Application.OpenForms
                                        If open.Name = "RequestRegForm" Then
                                            ' Each tick overwrites both fields, so they keep the
                                            ' form's last state before it closes.
                                            RequestCode = Find(Of TextBox)(open, "txtAuthRequestCode").Text
                                            RequestLink = Find(Of LinkLabel)(open, "lblURL").Text
                                        End If
                                    Next
                                End Sub
        reader.Start()
        ' Armed before the form is made, so the request dialog is escaped only after the timer has
        ' had time to read it.
        AnswerDialog("Authorise Product", "Escape")
        FirstForm = New MainForm
        FirstForm.Show()
        ' Stopped once Show returns; the two fields keep whatever was last read.
        reader.Dispose()
    End Sub

    Private Shared Sub WriteKey(values As Dictionary(Of String, Object))
        ' Passing False makes deleting an absent key a no-op; deleting first leaves no earlier
        ' value behind.
        Registry.CurrentUser.DeleteSubKeyTree(KeyName, False)
        ' An empty dictionary leaves the key absent, restoring a machine where it never existed.
        If values.Count = 0 Then Exit Sub
        Using key = Registry.CurrentUser.CreateSubKey(KeyName)
            For Each pair In values : key.SetValue(pair.Key, pair.Value) : Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FirstForm.Dispose()
        Application.DoEvents() ' so its window and the last test's really close before the next tests look for windows
        ' Restores the saved values, or removes the key if none were saved.
        WriteKey(m_SavedKey)
    End Sub

End Class

''' <summary>
''' IClassFixture makes xUnit create one ClipGenerateDemo for all these tests, so the key is written
''' and the first form shown only once. Tests that change a form make their own MainForm under that
''' registration.
''' </summary>
Public Class ClipGenerateDemoTests
    Implements IClassFixture(Of ClipGenerateDemo)

    Private ReadOnly m_Demo As ClipGenerateDemo

    Public Sub New(demo As ClipGenerateDemo)
        m_Demo = demo
    End Sub

    Private Shared Function WriteTone(folder As String) As String
        Dim fileName = Path.Combine(folder, "tone.wav")
        ' 15 s at 44100 frames per second is 661500 frames of a 440 Hz sine at 0.5, mono. It is
        ' longer than the 10 s clip, so the clip is cut from inside it.
        Dim samples(0, 15 * 44100 - 1) As Single
        For i = 0 To samples.GetUpperBound(1) : samples(0, i) = CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / 44100)) : Next
        WriteAudioFile(fileName, samples)
        Return fileName
    End Function

    Private Shared Sub AddFile(form As MainForm, fileName As String)
        ' Tab 0 is selected so the Add button is on the shown page; the dialog's answer is set up
        ' before the click that opens it.
        Find(Of TabControl)(form, "TabControl1").SelectedIndex = 0
        AnswerNextDialog(fileName)
        Find(Of Button)(form, "AddFilesButton").PerformClick()
    End Sub

    Private Shared Sub Generate(form As MainForm, answeredDialog As String)
        ' The Generate button is on tab 1.
        Find(Of TabControl)(form, "TabControl1").SelectedIndex = 1
        ' Each Generate in these tests ends in a dialog titled answeredDialog, dismissed with
        ' Return; the assert message names any dialog that never showed.
        Dim seen = AnswerDialog(answeredDialog, "Return")
        Find(Of Button)(form, "GenerateFilesButton").PerformClick()
        Assert.True(File.Exists(seen), answeredDialog)
    End Sub

    <Fact>
    Public Sub DemoStartShowsTheRequestCodeAndLinkThenLocksTheFields()
        ' The request code must be one or more uppercase hex digits.
        Assert.Matches("^[0-9A-F]+$", m_Demo.RequestCode)
        Assert.Equal(RegisterUrl, m_Demo.RequestLink)
        Dim form = m_Demo.FirstForm
        Assert.True(form.Visible)
        Assert.EndsWith("(Demo)", form.Text)
        ' In demo mode the four times are disabled and keep their defaults: start 0, end 10, and
        ' fades of 2 s each.
        For Each field In {"StartTime", "EndTime", "FadeInTime", "FadeOutTime"}
            Assert.False(Find(Of NumericUpDown)(form, field).Enabled, field)
        Next
        Assert.Equal({0D, 10D, 2D, 2D}, {Find(Of NumericUpDown)(form, "StartTime").Value, Find(Of NumericUpDown)(form, "EndTime").Value,
            Find(Of NumericUpDown)(form, "FadeInTime").Value, Find(Of NumericUpDown)(form, "FadeOutTime").Value})
    End Sub

    <Fact>
    Public Sub DemoModeTakesOneSourceFileAndWarnsOnASecond()
        Dim tone = WriteTone(NewTempFolder())
        Using form As New MainForm
            form.Show()
            AddFile(form, tone)
            ' The second Add must raise the Demo Mode dialog; afterwards the list still holds only
            ' the first file.
            Dim seen = AnswerDialog("Demo Mode", "Return")
            Find(Of Button)(form, "AddFilesButton").PerformClick()
            Assert.True(File.Exists(seen))
            Dim items = Find(Of ListBox)(form, "SourceFilesList").Items
            Assert.Equal(1, items.Count)
            Assert.Equal(tone, items(0))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedSourceFile()
        Using form As New MainForm
            form.Show()
            AddFile(form, WriteTone(NewTempFolder()))
            Dim list = Find(Of ListBox)(form, "SourceFilesList")
            ' Delete acts on the selection, so item 0 is selected first.
            list.SelectedIndex = 0
            Find(Of Button)(form, "DeleteFilesButton").PerformClick()
            Assert.Empty(list.Items)
        End Using
    End Sub

    <Fact>
    Public Sub TheFolderChosenInTheDialogBecomesTheOutputPath()
        Using form As New MainForm
            form.Show()
            Find(Of TabControl)(form, "TabControl1").SelectedIndex = 1
            ' The dialog's tree opens at Desktop with Personal (the home folder) beneath it: click it, then OK.
            AnswerDialog("Browse For Folder", "Return", "100 86")
            Find(Of Button)(form, "OutputPathButton").PerformClick()
            ' Trailing slashes are trimmed on both sides so a folder path with and without one
            ' compares equal.
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal).TrimEnd("/"c),
                Find(Of TextBox)(form, "OutputFilesPathTextBox").Text.TrimEnd("/"c))
        End Using
    End Sub

    <Fact>
    Public Sub GenerateMakesATenSecondDemoClipThatFadesInAndOutOfSilence()
        Dim output = NewTempFolder()
        Using form As New MainForm
            form.Show()
            AddFile(form, WriteTone(NewTempFolder()))
            ' Rooted by a backslash, as a network share (\\server\share) is too.
            Find(Of TextBox)(form, "OutputFilesPathTextBox").Text = output.Replace("/"c, "\"c)
            Generate(form, "Files Created")
        End Using
        Dim clip = AudioFileFactory.GetAudioFile(Assert.Single(Directory.GetFiles(output)))
        ' End 10 minus start 0 is 10 s, which is 441000 frames at 44100.
        Assert.Equal(10 * 44100, clip.SampleFrames)
        Dim samples = clip.Samples
        ' peak(t) is the largest absolute sample over the 100 frames starting 110 frames before t;
        ' e.g. peak(1) scans frames 43990 to 44089. At 440 Hz one cycle is about 100.2 frames, so
        ' the window holds about one cycle and catches a crest.
        Dim peak = Function(second As Double) Enumerable.Range(CInt(second * 44100) - 110, 100).Max(Function(i) Math.Abs(samples(0, i)))
        ' peak(110 / 44100) starts at frame 0, so it scans frames 0 to 99, the very start of the 2
        ' s fade-in.
        Assert.True(Math.Abs(samples(0, 0)) < 0.001 AndAlso peak(110 / 44100) < 0.01, "fade-in starts from silence")
        ' At 1 s the fade-in is halfway, so the peak is expected between silence and the tone's
        ' 0.5. At 5 s it should reach the full 0.5 with a little slack, and at 9 s it is halfway
        ' through the fade-out.
        Assert.InRange(peak(1), 0.05, 0.45)
        Assert.InRange(peak(5), 0.45, 0.51)
        Assert.InRange(peak(9), 0.05, 0.45)
        ' peak(10) scans frames 440890 to 440989, the tail just before the last frame, 440999.
        Assert.True(peak(10) < 0.01 AndAlso Math.Abs(samples(0, clip.SampleFrames - 1)) < 0.001, "fade-out ends in silence")
    End Sub

    <Fact>
    Public Sub EachGenerateErrorLeavesTheOutputFolderEmpty()
        Dim output = NewTempFolder()
        ' This folder is never created, so it makes the output path check fail.
        Dim missing = Path.Combine(output, "missing")
        Using form As New MainForm
            form.Show()
            Dim path = Find(Of TextBox)(form, "OutputFilesPathTextBox")
            path.Text = output
            ' No source file is added yet, which gives the first error.
            Generate(form, "Source File Error")
            AddFile(form, WriteTone(NewTempFolder()))
            path.Text = missing
            Generate(form, "Output Path Error")
            path.Text = output
            ' Only a full licence unlocks the times; they are set as its user could.
            Find(Of NumericUpDown)(form, "EndTime").Value = 0
            ' End 0 equals start 0, so the clip has no duration.
            Generate(form, "Duration Error")
        End Using
        ' None of the three refused runs left anything in the output folder.
        Assert.Empty(Directory.GetFileSystemEntries(output))
    End Sub

End Class
