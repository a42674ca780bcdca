<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIISHostHeaders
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
	Public WithEvents CmdAdd As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdRemove As System.Windows.Forms.Button
	Public WithEvents _lvHosts_ColumnHeader_1 As System.Windows.Forms.ColumnHeader
	Public WithEvents _lvHosts_ColumnHeader_2 As System.Windows.Forms.ColumnHeader
	Public WithEvents _lvHosts_ColumnHeader_3 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvHosts As System.Windows.Forms.ListView
	Public WithEvents Label1 As System.Windows.Forms.Label
#End Region
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmIISHostHeaders))
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.CmdAdd = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdRemove = New System.Windows.Forms.Button
        Me.lvHosts = New System.Windows.Forms.ListView
        Me._lvHosts_ColumnHeader_1 = New System.Windows.Forms.ColumnHeader
        Me._lvHosts_ColumnHeader_2 = New System.Windows.Forms.ColumnHeader
        Me._lvHosts_ColumnHeader_3 = New System.Windows.Forms.ColumnHeader
        Me.Label1 = New System.Windows.Forms.Label
        Me.lvHosts.SuspendLayout()
        Me.SuspendLayout()
        Me.ToolTip1.Active = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Text = "CylaTia Host Headers"
        Me.ClientSize = New System.Drawing.Size(397, 287)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Icon = CType(resources.GetObject("frmIISHostHeaders.Icon"), System.Drawing.Icon)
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
        Me.Name = "frmIISHostHeaders"
        Me.CmdAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.AcceptButton = Me.CmdAdd
        Me.CancelButton = Me.cmdCancel
        Me.CmdAdd.Text = "&Add"
        Me.CmdAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdAdd.Size = New System.Drawing.Size(72, 23)
        Me.CmdAdd.Location = New System.Drawing.Point(150, 255)
        Me.CmdAdd.TabIndex = 3
        Me.CmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.CmdAdd.CausesValidation = True
        Me.CmdAdd.Enabled = True
        Me.CmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdAdd.TabStop = True
        Me.CmdAdd.Name = "CmdAdd"
        Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Size = New System.Drawing.Size(70, 23)
        Me.cmdCancel.Location = New System.Drawing.Point(321, 255)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.CausesValidation = True
        Me.cmdCancel.Enabled = True
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.TabStop = True
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdRemove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdRemove.Text = "&Remove"
        Me.cmdRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemove.Size = New System.Drawing.Size(72, 23)
        Me.cmdRemove.Location = New System.Drawing.Point(234, 255)
        Me.cmdRemove.TabIndex = 1
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.CausesValidation = True
        Me.cmdRemove.Enabled = True
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.TabStop = True
        Me.cmdRemove.Name = "cmdRemove"
        Me.lvHosts.Size = New System.Drawing.Size(385, 190)
        Me.lvHosts.Location = New System.Drawing.Point(6, 57)
        Me.lvHosts.TabIndex = 0
        Me.lvHosts.View = System.Windows.Forms.View.Details
        Me.lvHosts.LabelEdit = False
        Me.lvHosts.LabelWrap = False
        Me.lvHosts.HideSelection = True
        Me.lvHosts.FullRowSelect = True
        Me.lvHosts.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvHosts.BackColor = System.Drawing.SystemColors.Window
        Me.lvHosts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvHosts.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lvHosts.Name = "lvHosts"
        Me._lvHosts_ColumnHeader_1.Text = "Host Name"
        Me._lvHosts_ColumnHeader_1.Width = 334
        Me._lvHosts_ColumnHeader_2.Text = "IP Address"
        Me._lvHosts_ColumnHeader_2.Width = 170
        Me._lvHosts_ColumnHeader_3.Text = "Port"
        Me._lvHosts_ColumnHeader_3.Width = 170
        Me.Label1.Text = "The list below outlines any host names that can be used in URLs to access this M" & _
            "ailEnable web application."
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Size = New System.Drawing.Size(382, 40)
        Me.Label1.Location = New System.Drawing.Point(6, 9)
        Me.Label1.TabIndex = 4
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
        Me.Controls.Add(CmdAdd)
        Me.Controls.Add(cmdCancel)
        Me.Controls.Add(cmdRemove)
        Me.Controls.Add(lvHosts)
        Me.Controls.Add(Label1)
        Me.lvHosts.Columns.Add(_lvHosts_ColumnHeader_1)
        Me.lvHosts.Columns.Add(_lvHosts_ColumnHeader_2)
        Me.lvHosts.Columns.Add(_lvHosts_ColumnHeader_3)
        Me.lvHosts.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
