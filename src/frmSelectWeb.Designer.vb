<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectWeb
	Inherits System.Windows.Forms.Form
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
	Public WithEvents chkConfigureVD As System.Windows.Forms.CheckBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents lstWebServers As System.Windows.Forms.ComboBox
	Public WithEvents lblNote As System.Windows.Forms.Label
	Public WithEvents lblVDTxt As System.Windows.Forms.Label
	Public WithEvents lblWebApp As System.Windows.Forms.Label
	Public WithEvents lblWebApplication As System.Windows.Forms.Label
	Public WithEvents lblWS As System.Windows.Forms.Label
	Public WithEvents FrameWebServer As System.Windows.Forms.GroupBox
	Public WithEvents CmdOK As System.Windows.Forms.Button
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectWeb))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.chkConfigureVD = New System.Windows.Forms.CheckBox
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.FrameWebServer = New System.Windows.Forms.GroupBox
		Me.lstWebServers = New System.Windows.Forms.ComboBox
		Me.lblNote = New System.Windows.Forms.Label
		Me.lblVDTxt = New System.Windows.Forms.Label
		Me.lblWebApp = New System.Windows.Forms.Label
		Me.lblWebApplication = New System.Windows.Forms.Label
		Me.lblWS = New System.Windows.Forms.Label
		Me.CmdOK = New System.Windows.Forms.Button
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label4 = New System.Windows.Forms.Label
		Me.Image1 = New System.Windows.Forms.PictureBox
		Me.FrameWebServer.SuspendLayout()
		CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'chkConfigureVD
		'
		Me.chkConfigureVD.AutoSize = True
		Me.chkConfigureVD.BackColor = System.Drawing.SystemColors.Control
		Me.chkConfigureVD.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkConfigureVD.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkConfigureVD.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkConfigureVD.Location = New System.Drawing.Point(176, 127)
		Me.chkConfigureVD.Name = "chkConfigureVD"
		Me.chkConfigureVD.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkConfigureVD.Size = New System.Drawing.Size(248, 17)
		Me.chkConfigureVD.TabIndex = 10
		Me.chkConfigureVD.Text = "Configure CylaTia as an IIS Virtual Directory"
		Me.chkConfigureVD.UseVisualStyleBackColor = False
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(408, 303)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(70, 23)
		Me.cmdCancel.TabIndex = 6
		Me.cmdCancel.Text = "Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = False
		'
		'FrameWebServer
		'
		Me.FrameWebServer.BackColor = System.Drawing.SystemColors.Control
		Me.FrameWebServer.Controls.Add(Me.lstWebServers)
		Me.FrameWebServer.Controls.Add(Me.lblNote)
		Me.FrameWebServer.Controls.Add(Me.lblVDTxt)
		Me.FrameWebServer.Controls.Add(Me.lblWebApp)
		Me.FrameWebServer.Controls.Add(Me.lblWebApplication)
		Me.FrameWebServer.Controls.Add(Me.lblWS)
		Me.FrameWebServer.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FrameWebServer.ForeColor = System.Drawing.SystemColors.ControlText
		Me.FrameWebServer.Location = New System.Drawing.Point(168, 128)
		Me.FrameWebServer.Name = "FrameWebServer"
		Me.FrameWebServer.Padding = New System.Windows.Forms.Padding(0)
		Me.FrameWebServer.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.FrameWebServer.Size = New System.Drawing.Size(310, 148)
		Me.FrameWebServer.TabIndex = 1
		Me.FrameWebServer.TabStop = False
		'
		'lstWebServers
		'
		Me.lstWebServers.BackColor = System.Drawing.SystemColors.Window
		Me.lstWebServers.Cursor = System.Windows.Forms.Cursors.Default
		Me.lstWebServers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstWebServers.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lstWebServers.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lstWebServers.Location = New System.Drawing.Point(95, 68)
		Me.lstWebServers.Name = "lstWebServers"
		Me.lstWebServers.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lstWebServers.Size = New System.Drawing.Size(188, 21)
		Me.lstWebServers.TabIndex = 2
		'
		'lblNote
		'
		Me.lblNote.BackColor = System.Drawing.SystemColors.Control
		Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblNote.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblNote.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblNote.Location = New System.Drawing.Point(8, 96)
		Me.lblNote.Name = "lblNote"
		Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblNote.Size = New System.Drawing.Size(289, 41)
		Me.lblNote.TabIndex = 9
		Me.lblNote.Text = "Note: It is recommended that you choose the Default Web Site from the list shown " & _
			"above (unless you have configured multiple sites under IIS)."
		'
		'lblVDTxt
		'
		Me.lblVDTxt.BackColor = System.Drawing.SystemColors.Control
		Me.lblVDTxt.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblVDTxt.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblVDTxt.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblVDTxt.Location = New System.Drawing.Point(8, 24)
		Me.lblVDTxt.Name = "lblVDTxt"
		Me.lblVDTxt.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblVDTxt.Size = New System.Drawing.Size(299, 17)
		Me.lblVDTxt.TabIndex = 8
		Me.lblVDTxt.Text = "Please select a web server for the CylaTia application:"
		'
		'lblWebApp
		'
		Me.lblWebApp.BackColor = System.Drawing.SystemColors.Control
		Me.lblWebApp.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblWebApp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblWebApp.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblWebApp.Location = New System.Drawing.Point(8, 48)
		Me.lblWebApp.Name = "lblWebApp"
		Me.lblWebApp.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblWebApp.Size = New System.Drawing.Size(89, 17)
		Me.lblWebApp.TabIndex = 5
		Me.lblWebApp.Text = "Web Applicaton:"
		'
		'lblWebApplication
		'
		Me.lblWebApplication.BackColor = System.Drawing.SystemColors.Control
		Me.lblWebApplication.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblWebApplication.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblWebApplication.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblWebApplication.Location = New System.Drawing.Point(98, 48)
		Me.lblWebApplication.Name = "lblWebApplication"
		Me.lblWebApplication.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblWebApplication.Size = New System.Drawing.Size(185, 17)
		Me.lblWebApplication.TabIndex = 4
		Me.lblWebApplication.Text = "Web Application Name"
		'
		'lblWS
		'
		Me.lblWS.BackColor = System.Drawing.SystemColors.Control
		Me.lblWS.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblWS.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblWS.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblWS.Location = New System.Drawing.Point(8, 72)
		Me.lblWS.Name = "lblWS"
		Me.lblWS.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblWS.Size = New System.Drawing.Size(89, 17)
		Me.lblWS.TabIndex = 3
		Me.lblWS.Text = "Web Server:"
		'
		'CmdOK
		'
		Me.CmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.CmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.CmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdOK.Location = New System.Drawing.Point(330, 303)
		Me.CmdOK.Name = "CmdOK"
		Me.CmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdOK.Size = New System.Drawing.Size(72, 23)
		Me.CmdOK.TabIndex = 0
		Me.CmdOK.Text = "&Next >"
		Me.CmdOK.UseVisualStyleBackColor = False
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(168, 72)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(307, 44)
		Me.Label1.TabIndex = 11
		Me.Label1.Text = "You can optionally create virtual directories under existing web sites (which may" & _
			" involve integrating with any other ASP.NET applications running on the web site" & _
			")."
		'
		'Label4
		'
		Me.Label4.BackColor = System.Drawing.SystemColors.Control
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label4.Location = New System.Drawing.Point(168, 16)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(307, 28)
		Me.Label4.TabIndex = 7
		Me.Label4.Text = "CylaTia will create an IIS Web Site and will allow you to configure host heade" & _
			"r entries to publish webmail."
		'
		'Image1
		'
		Me.Image1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
		Me.Image1.Location = New System.Drawing.Point(15, 16)
		Me.Image1.Name = "Image1"
		Me.Image1.Size = New System.Drawing.Size(126, 266)
		Me.Image1.TabIndex = 12
		Me.Image1.TabStop = False
		'
		'frmSelectWeb
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(486, 334)
		Me.Controls.Add(Me.chkConfigureVD)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.FrameWebServer)
		Me.Controls.Add(Me.CmdOK)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.Image1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmSelectWeb"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Select Web Server Instance"
		Me.FrameWebServer.ResumeLayout(False)
		CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
End Class
