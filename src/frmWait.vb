''' <summary>
''' The status window of a running step: ShowActivity sets its title and lblStatusMessage.
''' </summary>
Friend Class frmWait
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Centred text, 360 by 60, inside the 384 by 84 window.
    ''' </summary>
    Public WithEvents lblStatusMessage As System.Windows.Forms.Label

    ''' <summary>
    ''' Until InitializeComponent runs, lblStatusMessage is Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblStatusMessage = New System.Windows.Forms.Label
        Me.SuspendLayout()
        Me.lblStatusMessage.Location = New System.Drawing.Point(12, 12)
        Me.lblStatusMessage.Name = "lblStatusMessage"
        Me.lblStatusMessage.Size = New System.Drawing.Size(360, 60)
        Me.lblStatusMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ClientSize = New System.Drawing.Size(384, 84)
        Me.Controls.Add(Me.lblStatusMessage)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmWait"
        Me.Text = "Please Wait ..."
        Me.ResumeLayout(False)
    End Sub
End Class
