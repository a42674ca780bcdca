''' <summary>
''' Records a choice between two platform options in the global gNetWebmail: OK sets it to 1 when
''' the first option is checked and 0 otherwise, Cancel closes without changing it, and loading
''' keeps the window topmost.
''' </summary>
Friend Class frmSelectWebPlatform
	Inherits System.Windows.Forms.Form

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOK.Click
        If optPlatform(0).Checked = True Then
            gNetWebmail = 1
        Else
            gNetWebmail = 0
        End If
        Me.Close()
    End Sub

    Private Sub frmSelectWebPlatform_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        SetTopMostWindow(Me.Handle.ToInt32, True)
    End Sub
End Class
