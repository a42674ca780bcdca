<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectWebPlatform
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents _optPlatform_1 As System.Windows.Forms.RadioButton
    Public WithEvents _optPlatform_0 As System.Windows.Forms.RadioButton
	Public WithEvents FrameWebServer As System.Windows.Forms.GroupBox
	Public WithEvents CmdOK As System.Windows.Forms.Button
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
	Public WithEvents lblNote As System.Windows.Forms.Label
	Public WithEvents optPlatform As Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectWebPlatform))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.FrameWebServer = New System.Windows.Forms.GroupBox
        Me._optPlatform_1 = New System.Windows.Forms.RadioButton
        Me._optPlatform_0 = New System.Windows.Forms.RadioButton
        Me.CmdOK = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.lblNote = New System.Windows.Forms.Label
        Me.optPlatform = New Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray(Me.components)
        Me.FrameWebServer.SuspendLayout()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.optPlatform, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(387, 303)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(70, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'FrameWebServer
        '
        Me.FrameWebServer.BackColor = System.Drawing.SystemColors.Control
        Me.FrameWebServer.Controls.Add(Me._optPlatform_1)
        Me.FrameWebServer.Controls.Add(Me._optPlatform_0)
        Me.FrameWebServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrameWebServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrameWebServer.Location = New System.Drawing.Point(168, 96)
        Me.FrameWebServer.Name = "FrameWebServer"
        Me.FrameWebServer.Padding = New System.Windows.Forms.Padding(0)
        Me.FrameWebServer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrameWebServer.Size = New System.Drawing.Size(293, 123)
        Me.FrameWebServer.TabIndex = 2
        Me.FrameWebServer.TabStop = False
        Me.FrameWebServer.Text = "Web Server Platform Details"
        '
        '_optPlatform_1
        '
        Me._optPlatform_1.BackColor = System.Drawing.SystemColors.Control
        Me._optPlatform_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optPlatform_1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._optPlatform_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optPlatform.SetIndex(Me._optPlatform_1, CType(1, Short))
        Me._optPlatform_1.Location = New System.Drawing.Point(8, 77)
        Me._optPlatform_1.Name = "_optPlatform_1"
        Me._optPlatform_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optPlatform_1.Size = New System.Drawing.Size(264, 25)
        Me._optPlatform_1.TabIndex = 6
        Me._optPlatform_1.TabStop = True
        Me._optPlatform_1.Text = "ASP WebMail and WebAdmin services (Legacy)"
        Me._optPlatform_1.UseVisualStyleBackColor = False
        '
        '_optPlatform_0
        '
        Me._optPlatform_0.BackColor = System.Drawing.SystemColors.Control
        Me._optPlatform_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optPlatform_0.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._optPlatform_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optPlatform.SetIndex(Me._optPlatform_0, CType(0, Short))
        Me._optPlatform_0.Location = New System.Drawing.Point(8, 24)
        Me._optPlatform_0.Name = "_optPlatform_0"
        Me._optPlatform_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optPlatform_0.Size = New System.Drawing.Size(264, 47)
        Me._optPlatform_0.TabIndex = 5
        Me._optPlatform_0.TabStop = True
        Me._optPlatform_0.Text = "ASP.NET WebMail and WebAdmin services (Recommended)"
        Me._optPlatform_0.UseVisualStyleBackColor = False
        '
        'CmdOK
        '
        Me.CmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.CmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdOK.Location = New System.Drawing.Point(300, 303)
        Me.CmdOK.Name = "CmdOK"
        Me.CmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdOK.Size = New System.Drawing.Size(72, 23)
        Me.CmdOK.TabIndex = 1
        Me.CmdOK.Text = "&Next >"
        Me.CmdOK.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(167, 238)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(297, 44)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Note: It is recommended that you use the .NET versions of the Contoso products" & _
            " since they provide more functionality than the legacy versions."
        '
        'Image1
        '
        Me.Image1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
        Me.Image1.Location = New System.Drawing.Point(15, 16)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(126, 266)
        Me.Image1.TabIndex = 5
        Me.Image1.TabStop = False
        '
        'lblNote
        '
        Me.lblNote.BackColor = System.Drawing.SystemColors.Control
        Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNote.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNote.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNote.Location = New System.Drawing.Point(167, 20)
        Me.lblNote.Name = "lblNote"
        Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNote.Size = New System.Drawing.Size(297, 68)
        Me.lblNote.TabIndex = 0
        Me.lblNote.Text = resources.GetString("lblNote.Text")
        '
        'frmSelectWebPlatform
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(474, 334)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.FrameWebServer)
        Me.Controls.Add(Me.CmdOK)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Image1)
        Me.Controls.Add(Me.lblNote)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectWebPlatform"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Web Application Platform"
        Me.FrameWebServer.ResumeLayout(False)
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.optPlatform, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
