<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WaveformViewer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.TimeScale1 = New MilaTia.AudioLib.TimeScale
    Me.HScrollBar1 = New System.Windows.Forms.HScrollBar
    Me.picCanvas = New System.Windows.Forms.PictureBox
    CType(Me.picCanvas, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'TimeScale1
    '
    Me.TimeScale1.BackColor = System.Drawing.SystemColors.ButtonFace
    Me.TimeScale1.Dock = System.Windows.Forms.DockStyle.Top
    Me.TimeScale1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.TimeScale1.Location = New System.Drawing.Point(0, 0)
    Me.TimeScale1.Name = "TimeScale1"
    Me.TimeScale1.Size = New System.Drawing.Size(150, 25)
    Me.TimeScale1.TabIndex = 1
    '
    'HScrollBar1
    '
    Me.HScrollBar1.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.HScrollBar1.Location = New System.Drawing.Point(0, 134)
    Me.HScrollBar1.Name = "HScrollBar1"
    Me.HScrollBar1.Size = New System.Drawing.Size(150, 16)
    Me.HScrollBar1.TabIndex = 2
    '
    'picCanvas
    '
    Me.picCanvas.BackColor = System.Drawing.SystemColors.Window
    Me.picCanvas.Dock = System.Windows.Forms.DockStyle.Fill
    Me.picCanvas.Location = New System.Drawing.Point(0, 25)
    Me.picCanvas.Name = "picCanvas"
    Me.picCanvas.Size = New System.Drawing.Size(150, 109)
    Me.picCanvas.TabIndex = 3
    Me.picCanvas.TabStop = False
    '
    'WaveformViewer
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.AutoScroll = True
    Me.BackColor = System.Drawing.SystemColors.ButtonFace
    Me.Controls.Add(Me.picCanvas)
    Me.Controls.Add(Me.HScrollBar1)
    Me.Controls.Add(Me.TimeScale1)
    Me.Name = "WaveformViewer"
    CType(Me.picCanvas, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents TimeScale1 As MilaTia.AudioLib.TimeScale
  Friend WithEvents HScrollBar1 As System.Windows.Forms.HScrollBar
  Friend WithEvents picCanvas As System.Windows.Forms.PictureBox

End Class
