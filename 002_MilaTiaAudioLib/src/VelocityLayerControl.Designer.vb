<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VelocityLayerControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents btnAudioFile As System.Windows.Forms.Button
    Friend WithEvents nudMinVelocity As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMaxVelocity As System.Windows.Forms.NumericUpDown

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnAudioFile = New System.Windows.Forms.Button
        Me.nudMinVelocity = New System.Windows.Forms.NumericUpDown
        Me.nudMaxVelocity = New System.Windows.Forms.NumericUpDown
        CType(Me.nudMinVelocity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxVelocity, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnAudioFile
        '
        Me.btnAudioFile.AutoEllipsis = True
        Me.btnAudioFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnAudioFile.Location = New System.Drawing.Point(0, 0)
        Me.btnAudioFile.Name = "btnAudioFile"
        Me.btnAudioFile.Size = New System.Drawing.Size(76, 26)
        Me.btnAudioFile.TabIndex = 0
        Me.btnAudioFile.Text = "(none)"
        Me.btnAudioFile.UseVisualStyleBackColor = True
        '
        'nudMinVelocity
        '
        Me.nudMinVelocity.Dock = System.Windows.Forms.DockStyle.Right
        Me.nudMinVelocity.Location = New System.Drawing.Point(76, 0)
        Me.nudMinVelocity.Name = "nudMinVelocity"
        Me.nudMinVelocity.Size = New System.Drawing.Size(42, 20)
        Me.nudMinVelocity.TabIndex = 1
        '
        'nudMaxVelocity
        '
        Me.nudMaxVelocity.Dock = System.Windows.Forms.DockStyle.Right
        Me.nudMaxVelocity.Location = New System.Drawing.Point(118, 0)
        Me.nudMaxVelocity.Name = "nudMaxVelocity"
        Me.nudMaxVelocity.Size = New System.Drawing.Size(42, 20)
        Me.nudMaxVelocity.TabIndex = 2
        Me.nudMaxVelocity.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'VelocityLayerControl
        '
        Me.Controls.Add(Me.btnAudioFile)
        Me.Controls.Add(Me.nudMinVelocity)
        Me.Controls.Add(Me.nudMaxVelocity)
        Me.Name = "VelocityLayerControl"
        Me.Size = New System.Drawing.Size(160, 26)
        CType(Me.nudMinVelocity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxVelocity, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
