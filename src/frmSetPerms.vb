''' <summary>
''' Asks whether the permissions of the post office store are reset: Yes sets gBoolResetPerms,
''' No clears it.
''' </summary>
Friend Class frmSetPerms
    Inherits System.Windows.Forms.Form

    Public WithEvents lblQuestion As System.Windows.Forms.Label
    Public WithEvents cmdYes As System.Windows.Forms.Button
    Public WithEvents cmdNo As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblQuestion = New System.Windows.Forms.Label
        Me.cmdYes = New System.Windows.Forms.Button
        Me.cmdNo = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lblQuestion.Location = New System.Drawing.Point(12, 12)
        Me.lblQuestion.Name = "lblQuestion"
        Me.lblQuestion.Size = New System.Drawing.Size(360, 60)
        Me.lblQuestion.Text = "Do you wish to reset the permissions on the post office store? This gives the CylaTia service accounts access to every post office and may take some time on a large store."
        Me.cmdYes.Location = New System.Drawing.Point(216, 80)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(75, 25)
        Me.cmdYes.Text = "&Yes"
        Me.cmdNo.Location = New System.Drawing.Point(297, 80)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(75, 25)
        Me.cmdNo.Text = "&No"
        Me.AcceptButton = Me.cmdYes
        Me.CancelButton = Me.cmdNo
        Me.ClientSize = New System.Drawing.Size(384, 117)
        Me.Controls.Add(Me.lblQuestion)
        Me.Controls.Add(Me.cmdYes)
        Me.Controls.Add(Me.cmdNo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmSetPerms"
        Me.Text = "Reset Post Office Permissions"
        Me.ResumeLayout(False)
    End Sub

    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click
        ' Pressing Enter also comes here through AcceptButton; closing with the title-bar button
        ' runs neither handler, so the flag keeps its earlier value.
        gBoolResetPerms = True
        Me.Close()
    End Sub

    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        ' Pressing Esc comes here through CancelButton.
        gBoolResetPerms = False
        Me.Close()
    End Sub
End Class
