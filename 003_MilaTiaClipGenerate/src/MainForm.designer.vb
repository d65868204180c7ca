<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
		Me.CloseButton = New System.Windows.Forms.Button
		Me.TabControl1 = New System.Windows.Forms.TabControl
		Me.SourceFilesTab = New System.Windows.Forms.TabPage
		Me.SourceFilesList = New System.Windows.Forms.ListBox
		Me.DeleteFilesButton = New System.Windows.Forms.Button
		Me.AddFilesButton = New System.Windows.Forms.Button
		Me.OutputFilesTab = New System.Windows.Forms.TabPage
		Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
		Me.GenerateFilesButton = New System.Windows.Forms.Button
		Me.Label9 = New System.Windows.Forms.Label
		Me.Label8 = New System.Windows.Forms.Label
		Me.Label7 = New System.Windows.Forms.Label
		Me.Label6 = New System.Windows.Forms.Label
		Me.Label5 = New System.Windows.Forms.Label
		Me.Label4 = New System.Windows.Forms.Label
		Me.Label3 = New System.Windows.Forms.Label
		Me.FadeOutTime = New System.Windows.Forms.NumericUpDown
		Me.FadeInTime = New System.Windows.Forms.NumericUpDown
		Me.EndTime = New System.Windows.Forms.NumericUpDown
		Me.StartTime = New System.Windows.Forms.NumericUpDown
		Me.Label2 = New System.Windows.Forms.Label
		Me.OutputPathButton = New System.Windows.Forms.Button
		Me.OutputFilesPathTextBox = New System.Windows.Forms.TextBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.TabControl1.SuspendLayout()
		Me.SourceFilesTab.SuspendLayout()
		Me.OutputFilesTab.SuspendLayout()
		CType(Me.FadeOutTime, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.FadeInTime, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.EndTime, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.StartTime, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'CloseButton
		'
		Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.CloseButton.Location = New System.Drawing.Point(481, 229)
		Me.CloseButton.Name = "CloseButton"
		Me.CloseButton.Size = New System.Drawing.Size(75, 23)
		Me.CloseButton.TabIndex = 0
		Me.CloseButton.Text = "Close"
		Me.CloseButton.UseVisualStyleBackColor = True
		'
		'TabControl1
		'
		Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
						Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TabControl1.Controls.Add(Me.SourceFilesTab)
		Me.TabControl1.Controls.Add(Me.OutputFilesTab)
		Me.TabControl1.Location = New System.Drawing.Point(12, 12)
		Me.TabControl1.Name = "TabControl1"
		Me.TabControl1.SelectedIndex = 0
		Me.TabControl1.Size = New System.Drawing.Size(544, 208)
		Me.TabControl1.TabIndex = 1
		'
		'SourceFilesTab
		'
		Me.SourceFilesTab.Controls.Add(Me.SourceFilesList)
		Me.SourceFilesTab.Controls.Add(Me.DeleteFilesButton)
		Me.SourceFilesTab.Controls.Add(Me.AddFilesButton)
		Me.SourceFilesTab.Location = New System.Drawing.Point(4, 22)
		Me.SourceFilesTab.Name = "SourceFilesTab"
		Me.SourceFilesTab.Padding = New System.Windows.Forms.Padding(3)
		Me.SourceFilesTab.Size = New System.Drawing.Size(536, 182)
		Me.SourceFilesTab.TabIndex = 0
		Me.SourceFilesTab.Text = "Source Files"
		Me.SourceFilesTab.UseVisualStyleBackColor = True
		'
		'SourceFilesList
		'
		Me.SourceFilesList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
						Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SourceFilesList.FormattingEnabled = True
		Me.SourceFilesList.IntegralHeight = False
		Me.SourceFilesList.Location = New System.Drawing.Point(7, 37)
		Me.SourceFilesList.Name = "SourceFilesList"
		Me.SourceFilesList.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
		Me.SourceFilesList.Size = New System.Drawing.Size(523, 139)
		Me.SourceFilesList.TabIndex = 2
		'
		'DeleteFilesButton
		'
		Me.DeleteFilesButton.Location = New System.Drawing.Point(89, 7)
		Me.DeleteFilesButton.Name = "DeleteFilesButton"
		Me.DeleteFilesButton.Size = New System.Drawing.Size(75, 23)
		Me.DeleteFilesButton.TabIndex = 1
		Me.DeleteFilesButton.Text = "Delete"
		Me.DeleteFilesButton.UseVisualStyleBackColor = True
		'
		'AddFilesButton
		'
		Me.AddFilesButton.Location = New System.Drawing.Point(7, 7)
		Me.AddFilesButton.Name = "AddFilesButton"
		Me.AddFilesButton.Size = New System.Drawing.Size(75, 23)
		Me.AddFilesButton.TabIndex = 0
		Me.AddFilesButton.Text = "Add"
		Me.AddFilesButton.UseVisualStyleBackColor = True
		'
		'OutputFilesTab
		'
		Me.OutputFilesTab.Controls.Add(Me.ProgressBar1)
		Me.OutputFilesTab.Controls.Add(Me.GenerateFilesButton)
		Me.OutputFilesTab.Controls.Add(Me.Label9)
		Me.OutputFilesTab.Controls.Add(Me.Label8)
		Me.OutputFilesTab.Controls.Add(Me.Label7)
		Me.OutputFilesTab.Controls.Add(Me.Label6)
		Me.OutputFilesTab.Controls.Add(Me.Label5)
		Me.OutputFilesTab.Controls.Add(Me.Label4)
		Me.OutputFilesTab.Controls.Add(Me.Label3)
		Me.OutputFilesTab.Controls.Add(Me.FadeOutTime)
		Me.OutputFilesTab.Controls.Add(Me.FadeInTime)
		Me.OutputFilesTab.Controls.Add(Me.EndTime)
		Me.OutputFilesTab.Controls.Add(Me.StartTime)
		Me.OutputFilesTab.Controls.Add(Me.Label2)
		Me.OutputFilesTab.Controls.Add(Me.OutputPathButton)
		Me.OutputFilesTab.Controls.Add(Me.OutputFilesPathTextBox)
		Me.OutputFilesTab.Controls.Add(Me.Label1)
		Me.OutputFilesTab.Location = New System.Drawing.Point(4, 22)
		Me.OutputFilesTab.Name = "OutputFilesTab"
		Me.OutputFilesTab.Padding = New System.Windows.Forms.Padding(3)
		Me.OutputFilesTab.Size = New System.Drawing.Size(536, 182)
		Me.OutputFilesTab.TabIndex = 1
		Me.OutputFilesTab.Text = "Output Files"
		Me.OutputFilesTab.UseVisualStyleBackColor = True
		'
		'ProgressBar1
		'
		Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ProgressBar1.Location = New System.Drawing.Point(7, 152)
		Me.ProgressBar1.Name = "ProgressBar1"
		Me.ProgressBar1.Size = New System.Drawing.Size(442, 23)
		Me.ProgressBar1.TabIndex = 16
		'
		'GenerateFilesButton
		'
		Me.GenerateFilesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.GenerateFilesButton.Location = New System.Drawing.Point(455, 153)
		Me.GenerateFilesButton.Name = "GenerateFilesButton"
		Me.GenerateFilesButton.Size = New System.Drawing.Size(75, 23)
		Me.GenerateFilesButton.TabIndex = 15
		Me.GenerateFilesButton.Text = "Generate"
		Me.GenerateFilesButton.UseVisualStyleBackColor = True
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.Location = New System.Drawing.Point(197, 121)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(49, 13)
		Me.Label9.TabIndex = 14
		Me.Label9.Text = "Seconds"
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.Location = New System.Drawing.Point(197, 94)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(49, 13)
		Me.Label8.TabIndex = 13
		Me.Label8.Text = "Seconds"
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(197, 67)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(49, 13)
		Me.Label7.TabIndex = 12
		Me.Label7.Text = "Seconds"
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.Location = New System.Drawing.Point(197, 40)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(49, 13)
		Me.Label6.TabIndex = 11
		Me.Label6.Text = "Seconds"
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(6, 121)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(87, 13)
		Me.Label5.TabIndex = 10
		Me.Label5.Text = "Fade Out Length"
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(6, 94)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(79, 13)
		Me.Label4.TabIndex = 9
		Me.Label4.Text = "Fade In Length"
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(6, 67)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(52, 13)
		Me.Label3.TabIndex = 8
		Me.Label3.Text = "End Time"
		'
		'FadeOutTime
		'
		Me.FadeOutTime.Location = New System.Drawing.Point(98, 119)
		Me.FadeOutTime.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
		Me.FadeOutTime.Name = "FadeOutTime"
		Me.FadeOutTime.Size = New System.Drawing.Size(92, 20)
		Me.FadeOutTime.TabIndex = 7
		'
		'FadeInTime
		'
		Me.FadeInTime.Location = New System.Drawing.Point(98, 92)
		Me.FadeInTime.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
		Me.FadeInTime.Name = "FadeInTime"
		Me.FadeInTime.Size = New System.Drawing.Size(92, 20)
		Me.FadeInTime.TabIndex = 6
		'
		'EndTime
		'
		Me.EndTime.Location = New System.Drawing.Point(98, 65)
		Me.EndTime.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
		Me.EndTime.Name = "EndTime"
		Me.EndTime.Size = New System.Drawing.Size(92, 20)
		Me.EndTime.TabIndex = 5
		'
		'StartTime
		'
		Me.StartTime.Location = New System.Drawing.Point(98, 38)
		Me.StartTime.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
		Me.StartTime.Name = "StartTime"
		Me.StartTime.Size = New System.Drawing.Size(92, 20)
		Me.StartTime.TabIndex = 4
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(6, 40)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(55, 13)
		Me.Label2.TabIndex = 3
		Me.Label2.Text = "Start Time"
		'
		'OutputPathButton
		'
		Me.OutputPathButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OutputPathButton.Location = New System.Drawing.Point(504, 6)
		Me.OutputPathButton.Name = "OutputPathButton"
		Me.OutputPathButton.Size = New System.Drawing.Size(26, 23)
		Me.OutputPathButton.TabIndex = 2
		Me.OutputPathButton.Text = "..."
		Me.OutputPathButton.UseVisualStyleBackColor = True
		'
		'OutputFilesPathTextBox
		'
		Me.OutputFilesPathTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OutputFilesPathTextBox.Location = New System.Drawing.Point(98, 8)
		Me.OutputFilesPathTextBox.Name = "OutputFilesPathTextBox"
		Me.OutputFilesPathTextBox.Size = New System.Drawing.Size(400, 20)
		Me.OutputFilesPathTextBox.TabIndex = 1
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(6, 11)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(64, 13)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Output Path"
		'
		'MainForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.CloseButton
		Me.ClientSize = New System.Drawing.Size(568, 264)
		Me.Controls.Add(Me.TabControl1)
		Me.Controls.Add(Me.CloseButton)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.HelpButton = True
		Me.KeyPreview = True
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "MainForm"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "MilaTia ClipGenerate"
		Me.TabControl1.ResumeLayout(False)
		Me.SourceFilesTab.ResumeLayout(False)
		Me.OutputFilesTab.ResumeLayout(False)
		Me.OutputFilesTab.PerformLayout()
		CType(Me.FadeOutTime, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.FadeInTime, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.EndTime, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.StartTime, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents CloseButton As System.Windows.Forms.Button
	Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
	Friend WithEvents SourceFilesTab As System.Windows.Forms.TabPage
	Friend WithEvents OutputFilesTab As System.Windows.Forms.TabPage
	Friend WithEvents SourceFilesList As System.Windows.Forms.ListBox
	Friend WithEvents DeleteFilesButton As System.Windows.Forms.Button
	Friend WithEvents AddFilesButton As System.Windows.Forms.Button
	Friend WithEvents OutputPathButton As System.Windows.Forms.Button
	Friend WithEvents OutputFilesPathTextBox As System.Windows.Forms.TextBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents FadeOutTime As System.Windows.Forms.NumericUpDown
	Friend WithEvents FadeInTime As System.Windows.Forms.NumericUpDown
	Friend WithEvents EndTime As System.Windows.Forms.NumericUpDown
	Friend WithEvents StartTime As System.Windows.Forms.NumericUpDown
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents Label8 As System.Windows.Forms.Label
	Friend WithEvents Label7 As System.Windows.Forms.Label
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents GenerateFilesButton As System.Windows.Forms.Button
	Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar

End Class
