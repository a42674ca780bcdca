<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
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
    Public WithEvents lstActions As System.Windows.Forms.ListBox
    Public WithEvents lblDescription As System.Windows.Forms.Label
    Public WithEvents fmActions As System.Windows.Forms.GroupBox
    Public WithEvents CmdViewLog As System.Windows.Forms.Button
    Public WithEvents CmdCancel As System.Windows.Forms.Button
    Public WithEvents CmdExecute As System.Windows.Forms.Button
    Public WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fmActions = New System.Windows.Forms.GroupBox
        Me.lstActions = New System.Windows.Forms.ListBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.CmdViewLog = New System.Windows.Forms.Button
        Me.CmdCancel = New System.Windows.Forms.Button
        Me.CmdExecute = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.fmActions.SuspendLayout()
        Me.SuspendLayout()
        '
        'fmActions
        '
        Me.fmActions.BackColor = System.Drawing.SystemColors.Control
        Me.fmActions.Controls.Add(Me.lstActions)
        Me.fmActions.Controls.Add(Me.lblDescription)
        Me.fmActions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fmActions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fmActions.Location = New System.Drawing.Point(9, 48)
        Me.fmActions.Name = "fmActions"
        Me.fmActions.Padding = New System.Windows.Forms.Padding(0)
        Me.fmActions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fmActions.Size = New System.Drawing.Size(502, 250)
        Me.fmActions.TabIndex = 4
        Me.fmActions.TabStop = False
        Me.fmActions.Text = "Actions"
        '
        'lstActions
        '
        Me.lstActions.BackColor = System.Drawing.SystemColors.Window
        Me.lstActions.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstActions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstActions.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstActions.Location = New System.Drawing.Point(9, 21)
        Me.lstActions.Name = "lstActions"
        Me.lstActions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstActions.Size = New System.Drawing.Size(486, 160)
        Me.lstActions.TabIndex = 5
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.SystemColors.Control
        Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDescription.Location = New System.Drawing.Point(9, 189)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDescription.Size = New System.Drawing.Size(484, 49)
        Me.lblDescription.TabIndex = 6
        '
        'CmdViewLog
        '
        Me.CmdViewLog.BackColor = System.Drawing.SystemColors.Control
        Me.CmdViewLog.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdViewLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdViewLog.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdViewLog.Location = New System.Drawing.Point(226, 304)
        Me.CmdViewLog.Name = "CmdViewLog"
        Me.CmdViewLog.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdViewLog.Size = New System.Drawing.Size(91, 25)
        Me.CmdViewLog.TabIndex = 0
        Me.CmdViewLog.Text = "&View Log.."
        Me.CmdViewLog.UseVisualStyleBackColor = False
        '
        'CmdCancel
        '
        Me.CmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.CmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdCancel.Location = New System.Drawing.Point(416, 304)
        Me.CmdCancel.Name = "CmdCancel"
        Me.CmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdCancel.Size = New System.Drawing.Size(91, 25)
        Me.CmdCancel.TabIndex = 2
        Me.CmdCancel.Text = "Close"
        Me.CmdCancel.UseVisualStyleBackColor = False
        '
        'CmdExecute
        '
        Me.CmdExecute.BackColor = System.Drawing.SystemColors.Control
        Me.CmdExecute.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdExecute.Enabled = False
        Me.CmdExecute.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdExecute.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdExecute.Location = New System.Drawing.Point(320, 304)
        Me.CmdExecute.Name = "CmdExecute"
        Me.CmdExecute.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdExecute.Size = New System.Drawing.Size(91, 25)
        Me.CmdExecute.TabIndex = 1
        Me.CmdExecute.Text = "Execute"
        Me.CmdExecute.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(487, 29)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "This utility allows you to install/re-apply installation steps that are performed" & _
            " by MailEnable's installation procedure."
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(518, 338)
        Me.Controls.Add(Me.fmActions)
        Me.Controls.Add(Me.CmdViewLog)
        Me.Controls.Add(Me.CmdCancel)
        Me.Controls.Add(Me.CmdExecute)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MailEnable System Configuration Utility"
        Me.fmActions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
