' Main window of an audio clip tool: the user builds a list of WAV or AIFF source files, picks an
' output folder and sets start, end and fade times, then each source is turned into a clip of the
' same file name in that folder. On load the form checks its license, and a non-full license puts
' it into a demo mode that limits the file list and locks the timing controls. Every handler logs
' any exception to a folder under My Documents rather than letting it escape.
Imports System.ComponentModel
Imports MilaTia.Utilities
Imports MilaTia.AudioLib

''' <summary>
''' LicenseManager.Validate in CheckDemoMode uses the provider named in this attribute to create the
''' license for this form.
''' </summary>
<LicenseProvider(GetType(RuntimeLicenseProvider))> _
Public NotInheritable Class MainForm

	''' <summary>
	''' Set by CheckDemoMode on load; until then it holds its default False. Read by
	''' AddFilesButton_Click to cap the list.
	''' </summary>
	Private m_DemoMode As Boolean

	Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
		Try
			Windows.Forms.Application.Exit()
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
		End Try
	End Sub

	Private Sub AddFilesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddFilesButton.Click
		Try
			' Together with the single-select dialog below, this keeps the demo list at one entry:
			' an empty list can take one file, and a list of one takes no more.
			If Me.m_DemoMode AndAlso Me.SourceFilesList.Items.Count = 1 Then
				MessageBox.Show("Only one source file allowed in demo mode.", "Demo Mode", _
				MessageBoxButtons.OK, MessageBoxIcon.Warning)
				Exit Sub
			End If

			Dim objDialog As New OpenFileDialog
			Dim strFilePath As String

			objDialog.Filter = "Audio Files (*.wav;*.aif;*.aiff)|*.wav;*.aif;*.aiff"

			objDialog.Multiselect = Not (Me.m_DemoMode)
			If objDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
				For Each strFilePath In objDialog.FileNames
					' The check compares the exact path strings, so the same file picked twice is
					' listed once.
					If Me.SourceFilesList.Items.Contains(strFilePath) = False Then
						Me.SourceFilesList.Items.Add(strFilePath)
					End If
				Next
			End If
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
		End Try
	End Sub

	Private Sub DeleteFilesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteFilesButton.Click
		Try
			' Selected items are copied out first because removing from Items while walking
			' SelectedItems would change the collection being enumerated.
			Dim arrList As New ArrayList
			Dim strItem, strFileName As String

			For Each strItem In Me.SourceFilesList.SelectedItems
				arrList.Add(strItem)
			Next

			For Each strFileName In arrList
				Me.SourceFilesList.Items.Remove(strFileName)
			Next
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
		End Try
	End Sub

	Private Sub OutputPathButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutputPathButton.Click
		Try
			Dim objDialog As New FolderBrowserDialog

			' Opens the browser at the folder already typed in, if any.
			objDialog.SelectedPath = Me.OutputFilesPathTextBox.Text
			objDialog.ShowNewFolderButton = True

			If objDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
				Me.OutputFilesPathTextBox.Text = objDialog.SelectedPath
			End If
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
		End Try
	End Sub

	Private Sub GenerateFilesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GenerateFilesButton.Click
		Try
			' Checks run in this order and stop at the first failure, so only one error message is
			' shown per click.
			If Me.StartTime.Value >= Me.EndTime.Value Then
				MessageBox.Show("End Time must be greater than Start Time", "Duration Error", _
				  MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			ElseIf Me.OutputFilesPathTextBox.Text.Trim() = String.Empty _
			  OrElse System.IO.Directory.Exists(Me.OutputFilesPathTextBox.Text) = False Then
				MessageBox.Show("You must select an output path!", "Output Path Error", _
				MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			ElseIf Me.SourceFilesList.Items.Count = 0 Then
				MessageBox.Show("You must select at least 1 source file!", "Source File Error", _
				MessageBoxButtons.OK, MessageBoxIcon.Error)
				Exit Sub
			End If

			Me.GenerateFilesButton.Enabled = False
			' The bar's maximum is the file count and it moves one step per file, whether or not
			' that file's clip was made.
			Me.ProgressBar1.Maximum = Me.SourceFilesList.Items.Count
			Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

			Dim strSourceFileName As String
			Dim blnResult As Boolean
			Dim objAudioFile As AudioFileBase
			Dim intReturnCount As Integer = 0

			For Each strSourceFileName In Me.SourceFilesList.Items
				objAudioFile = AudioFileFactory.GetAudioFile(strSourceFileName)
				' Trailing backslashes are trimmed and one is added back, so "C:\Clips\" and "song.wav"
				' give "C:\Clips\song.wav", and "\\server\share" keeps its leading ones.
				blnResult = objAudioFile.GenerateClip( _
				  Me.OutputFilesPathTextBox.Text.TrimEnd("\"c) & "\" & objAudioFile.ShortFileName, CInt(Me.StartTime.Value), _
				  CInt(Me.EndTime.Value), CInt(Me.FadeInTime.Value), CInt(Me.FadeOutTime.Value))

				' Only successful clips are counted. An exception from GetAudioFile or
				' GenerateClip ends the loop, so no count message appears.
				If blnResult Then intReturnCount += 1
				Me.ProgressBar1.Increment(1)
			Next

			MessageBox.Show(intReturnCount & " clip files created.", "Files Created", _
				MessageBoxButtons.OK, MessageBoxIcon.Information)
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
		Finally
			' Runs on success and on error alike, so the button, cursor and bar are always
			' restored.
			Me.ProgressBar1.Value = 0
			Me.Cursor = System.Windows.Forms.Cursors.Default
			Me.GenerateFilesButton.Enabled = True
		End Try
	End Sub

	Private Sub CheckDemoMode()
		Try
			Dim objLicense As MilaTia.Utilities.License
			objLicense = DirectCast(LicenseManager.Validate( _
			  GetType(MainForm), Me), MilaTia.Utilities.License)

			' A license of another type makes DirectCast throw, and a failed validation throws
			' too; both go to the Catch, which closes the application.
			If objLicense.IsFull Then
				Me.m_DemoMode = False
			Else
				Me.m_DemoMode = True
				' Demo clips are fixed at a 10 end time with 2 for each fade, and the controls are
				' disabled so these values stay fixed. StartTime keeps whatever value it already
				' had.
				Me.EndTime.Value = 10
				Me.FadeInTime.Value = 2
				Me.FadeOutTime.Value = 2
				Me.StartTime.Enabled = False
				Me.EndTime.Enabled = False
				Me.FadeInTime.Enabled = False
				Me.FadeOutTime.Enabled = False
				Me.Text = "MilaTia ClipGenerate (Demo)"
			End If
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
			Windows.Forms.Application.Exit()
		End Try
	End Sub

	Private Sub MainForm_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
		Try
			' Mono's shell execute never reaches xdg-open, so on Linux the page goes to xdg-open itself.
			If Environment.OSVersion.Platform = PlatformID.Unix Then
				System.Diagnostics.Process.Start("xdg-open", "http://www.audiotools.example/software/clipgenerate")
			Else
				System.Diagnostics.Process.Start( _
				  "http://www.audiotools.example/software/clipgenerate")
			End If
		Catch ex As Exception
			Logging.LogException(ex, My.Application.Info.Title, _
			  My.Computer.FileSystem.SpecialDirectories.MyDocuments & _
		  "\MilaTia\ClipGenerate")
		End Try
	End Sub

	Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
		' Mono raises no HelpRequested for F1 (Windows does), so there F1 raises it here.
		If e.KeyCode = Keys.F1 AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then Me.OnHelpRequested(New HelpEventArgs(MousePosition))
	End Sub

	Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		' Load runs before the form is shown, so any demo limits are in place before the user can
		' act.
		Me.CheckDemoMode()
	End Sub
End Class
