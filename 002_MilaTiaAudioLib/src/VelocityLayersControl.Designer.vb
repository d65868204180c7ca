Partial Public Class VelocityLayersControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents VelocityLayerControl4 As MilaTia.AudioLib.VelocityLayerControl
    Friend WithEvents Splitter3 As System.Windows.Forms.Splitter
    Friend WithEvents VelocityLayerControl3 As MilaTia.AudioLib.VelocityLayerControl
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents VelocityLayerControl2 As MilaTia.AudioLib.VelocityLayerControl
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents VelocityLayerControl1 As MilaTia.AudioLib.VelocityLayerControl
    Friend WithEvents lblTitle As System.Windows.Forms.Label


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.VelocityLayerControl4 = New MilaTia.AudioLib.VelocityLayerControl
        Me.Splitter3 = New System.Windows.Forms.Splitter
        Me.VelocityLayerControl3 = New MilaTia.AudioLib.VelocityLayerControl
        Me.Splitter2 = New System.Windows.Forms.Splitter
        Me.VelocityLayerControl2 = New MilaTia.AudioLib.VelocityLayerControl
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.VelocityLayerControl1 = New MilaTia.AudioLib.VelocityLayerControl
        Me.lblTitle = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.VelocityLayerControl4)
        Me.Panel1.Controls.Add(Me.Splitter3)
        Me.Panel1.Controls.Add(Me.VelocityLayerControl3)
        Me.Panel1.Controls.Add(Me.Splitter2)
        Me.Panel1.Controls.Add(Me.VelocityLayerControl2)
        Me.Panel1.Controls.Add(Me.Splitter1)
        Me.Panel1.Controls.Add(Me.VelocityLayerControl1)
        Me.Panel1.Location = New System.Drawing.Point(0, 18)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(164, 282)
        Me.Panel1.TabIndex = 0
        '
        'VelocityLayerControl4
        '
        Me.VelocityLayerControl4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VelocityLayerControl4.Location = New System.Drawing.Point(0, 87)
        Me.VelocityLayerControl4.Name = "VelocityLayerControl4"
        Me.VelocityLayerControl4.Size = New System.Drawing.Size(160, 191)
        Me.VelocityLayerControl4.TabIndex = 6
        '
        'Splitter3
        '
        Me.Splitter3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter3.Location = New System.Drawing.Point(0, 84)
        Me.Splitter3.MinSize = 8
        Me.Splitter3.Name = "Splitter3"
        Me.Splitter3.Size = New System.Drawing.Size(160, 3)
        Me.Splitter3.TabIndex = 5
        Me.Splitter3.TabStop = False
        '
        'VelocityLayerControl3
        '
        Me.VelocityLayerControl3.Dock = System.Windows.Forms.DockStyle.Top
        Me.VelocityLayerControl3.Location = New System.Drawing.Point(0, 58)
        Me.VelocityLayerControl3.Name = "VelocityLayerControl3"
        Me.VelocityLayerControl3.Size = New System.Drawing.Size(160, 26)
        Me.VelocityLayerControl3.TabIndex = 4
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter2.Location = New System.Drawing.Point(0, 55)
        Me.Splitter2.MinSize = 8
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(160, 3)
        Me.Splitter2.TabIndex = 3
        Me.Splitter2.TabStop = False
        '
        'VelocityLayerControl2
        '
        Me.VelocityLayerControl2.Dock = System.Windows.Forms.DockStyle.Top
        Me.VelocityLayerControl2.Location = New System.Drawing.Point(0, 29)
        Me.VelocityLayerControl2.Name = "VelocityLayerControl2"
        Me.VelocityLayerControl2.Size = New System.Drawing.Size(160, 26)
        Me.VelocityLayerControl2.TabIndex = 2
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 26)
        Me.Splitter1.MinSize = 8
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(160, 3)
        Me.Splitter1.TabIndex = 1
        Me.Splitter1.TabStop = False
        '
        'VelocityLayerControl1
        '
        Me.VelocityLayerControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.VelocityLayerControl1.Location = New System.Drawing.Point(0, 0)
        Me.VelocityLayerControl1.Name = "VelocityLayerControl1"
        Me.VelocityLayerControl1.Size = New System.Drawing.Size(160, 26)
        Me.VelocityLayerControl1.TabIndex = 0
        '
        'lblTitle
        '
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(164, 17)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Velocity Map"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReplaceHitsControl
        '
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "ReplaceHitsControl"
        Me.Size = New System.Drawing.Size(164, 312)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
