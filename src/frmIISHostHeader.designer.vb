<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIISHostHeader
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
	Public WithEvents txtPort As System.Windows.Forms.TextBox
	Public WithEvents cboIPAddress As System.Windows.Forms.ComboBox
	Public WithEvents TxtHostName As System.Windows.Forms.TextBox
	Public WithEvents lblPort As System.Windows.Forms.Label
	Public WithEvents lblIPAddress As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents lblHostName As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents CmdOK As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmIISHostHeader))
		Me.components = New System.ComponentModel.Container
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me.txtPort = New System.Windows.Forms.TextBox
		Me.cboIPAddress = New System.Windows.Forms.ComboBox
		Me.TxtHostName = New System.Windows.Forms.TextBox
		Me.lblPort = New System.Windows.Forms.Label
		Me.lblIPAddress = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.lblHostName = New System.Windows.Forms.Label
		Me.CmdOK = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.Label1 = New System.Windows.Forms.Label
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		Me.ToolTip1.Active = True
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Text = "IIS Host Header"
		Me.ClientSize = New System.Drawing.Size(314, 218)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.Icon = CType(resources.GetObject("frmIISHostHeader.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ControlBox = True
		Me.Enabled = True
		Me.KeyPreview = False
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.HelpButton = False
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Name = "frmIISHostHeader"
		Me.Frame1.Text = "IIS Host Details"
		Me.Frame1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame1.Size = New System.Drawing.Size(301, 130)
		Me.Frame1.Location = New System.Drawing.Point(6, 45)
		Me.Frame1.TabIndex = 6
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Enabled = True
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Visible = True
		Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
		Me.Frame1.Name = "Frame1"
		Me.txtPort.AutoSize = False
		Me.txtPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtPort.Size = New System.Drawing.Size(49, 19)
		Me.txtPort.Location = New System.Drawing.Point(81, 93)
		Me.txtPort.TabIndex = 2
		Me.txtPort.AcceptsReturn = True
		Me.txtPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me.txtPort.BackColor = System.Drawing.SystemColors.Window
		Me.txtPort.CausesValidation = True
		Me.txtPort.Enabled = True
		Me.txtPort.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtPort.HideSelection = True
		Me.txtPort.ReadOnly = False
		Me.txtPort.MaxLength = 0
		Me.txtPort.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtPort.MultiLine = False
		Me.txtPort.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtPort.ScrollBars = System.Windows.Forms.ScrollBars.None
		Me.txtPort.TabStop = True
		Me.txtPort.Visible = True
		Me.txtPort.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.txtPort.Name = "txtPort"
		Me.cboIPAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboIPAddress.Size = New System.Drawing.Size(136, 21)
		Me.cboIPAddress.Location = New System.Drawing.Point(81, 63)
		Me.cboIPAddress.TabIndex = 1
		Me.cboIPAddress.BackColor = System.Drawing.SystemColors.Window
		Me.cboIPAddress.CausesValidation = True
		Me.cboIPAddress.Enabled = True
		Me.cboIPAddress.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboIPAddress.IntegralHeight = True
		Me.cboIPAddress.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboIPAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboIPAddress.Sorted = False
		Me.cboIPAddress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
		Me.cboIPAddress.TabStop = True
		Me.cboIPAddress.Visible = True
		Me.cboIPAddress.Name = "cboIPAddress"
		Me.TxtHostName.AutoSize = False
		Me.TxtHostName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.TxtHostName.Size = New System.Drawing.Size(211, 19)
		Me.TxtHostName.Location = New System.Drawing.Point(81, 24)
		Me.TxtHostName.TabIndex = 0
		Me.TxtHostName.AcceptsReturn = True
		Me.TxtHostName.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me.TxtHostName.BackColor = System.Drawing.SystemColors.Window
		Me.TxtHostName.CausesValidation = True
		Me.TxtHostName.Enabled = True
		Me.TxtHostName.ForeColor = System.Drawing.SystemColors.WindowText
		Me.TxtHostName.HideSelection = True
		Me.TxtHostName.ReadOnly = False
		Me.TxtHostName.MaxLength = 0
		Me.TxtHostName.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.TxtHostName.MultiLine = False
		Me.TxtHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TxtHostName.ScrollBars = System.Windows.Forms.ScrollBars.None
		Me.TxtHostName.TabStop = True
		Me.TxtHostName.Visible = True
		Me.TxtHostName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.TxtHostName.Name = "TxtHostName"
		Me.lblPort.Text = "Port:"
		Me.lblPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblPort.Size = New System.Drawing.Size(61, 16)
		Me.lblPort.Location = New System.Drawing.Point(9, 93)
		Me.lblPort.TabIndex = 10
		Me.lblPort.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.lblPort.BackColor = System.Drawing.SystemColors.Control
		Me.lblPort.Enabled = True
		Me.lblPort.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblPort.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblPort.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblPort.UseMnemonic = True
		Me.lblPort.Visible = True
		Me.lblPort.AutoSize = False
		Me.lblPort.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.lblPort.Name = "lblPort"
		Me.lblIPAddress.Text = "IP Address:"
		Me.lblIPAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblIPAddress.Size = New System.Drawing.Size(61, 16)
		Me.lblIPAddress.Location = New System.Drawing.Point(9, 66)
		Me.lblIPAddress.TabIndex = 9
		Me.lblIPAddress.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.lblIPAddress.BackColor = System.Drawing.SystemColors.Control
		Me.lblIPAddress.Enabled = True
		Me.lblIPAddress.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblIPAddress.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblIPAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblIPAddress.UseMnemonic = True
		Me.lblIPAddress.Visible = True
		Me.lblIPAddress.AutoSize = False
		Me.lblIPAddress.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.lblIPAddress.Name = "lblIPAddress"
		Me.Label2.Text = "eg: webmail.example.com"
		Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Size = New System.Drawing.Size(136, 16)
		Me.Label2.Location = New System.Drawing.Point(84, 45)
		Me.Label2.TabIndex = 8
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Enabled = True
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.UseMnemonic = True
		Me.Label2.Visible = True
		Me.Label2.AutoSize = False
		Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.Label2.Name = "Label2"
		Me.lblHostName.Text = "Host Name:"
		Me.lblHostName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblHostName.Size = New System.Drawing.Size(61, 16)
		Me.lblHostName.Location = New System.Drawing.Point(9, 24)
		Me.lblHostName.TabIndex = 7
		Me.lblHostName.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.lblHostName.BackColor = System.Drawing.SystemColors.Control
		Me.lblHostName.Enabled = True
		Me.lblHostName.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblHostName.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblHostName.UseMnemonic = True
		Me.lblHostName.Visible = True
		Me.lblHostName.AutoSize = False
		Me.lblHostName.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.lblHostName.Name = "lblHostName"
		Me.CmdOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.AcceptButton = Me.CmdOK
		Me.CancelButton = Me.cmdCancel
		Me.CmdOK.Text = "&OK"
		Me.CmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CmdOK.Size = New System.Drawing.Size(81, 25)
		Me.CmdOK.Location = New System.Drawing.Point(136, 184)
		Me.CmdOK.TabIndex = 3
		Me.CmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.CmdOK.CausesValidation = True
		Me.CmdOK.Enabled = True
		Me.CmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.CmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CmdOK.TabStop = True
		Me.CmdOK.Name = "CmdOK"
		Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.cmdCancel.Text = "Cancel"
		Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
		Me.cmdCancel.Location = New System.Drawing.Point(224, 184)
		Me.cmdCancel.TabIndex = 4
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.CausesValidation = True
		Me.cmdCancel.Enabled = True
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.TabStop = True
		Me.cmdCancel.Name = "cmdCancel"
		Me.Label1.Text = "Please review the details for the host name, IP address and port that is used to" & _
			" access the CylaTia Web Application."
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Size = New System.Drawing.Size(295, 28)
		Me.Label1.Location = New System.Drawing.Point(9, 9)
		Me.Label1.TabIndex = 5
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Enabled = True
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.UseMnemonic = True
		Me.Label1.Visible = True
		Me.Label1.AutoSize = False
		Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.Label1.Name = "Label1"
		Me.Controls.Add(Frame1)
		Me.Controls.Add(CmdOK)
		Me.Controls.Add(cmdCancel)
		Me.Controls.Add(Label1)
		Me.Frame1.Controls.Add(txtPort)
		Me.Frame1.Controls.Add(cboIPAddress)
		Me.Frame1.Controls.Add(TxtHostName)
		Me.Frame1.Controls.Add(lblPort)
		Me.Frame1.Controls.Add(lblIPAddress)
		Me.Frame1.Controls.Add(Label2)
		Me.Frame1.Controls.Add(lblHostName)
		Me.Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
End Class
