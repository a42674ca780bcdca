''' <summary>
''' Shows the text of MEInstall.Log from the application folder; any read error is ignored and
''' leaves the box unchanged.
''' </summary>
Friend Class frmLogView
	
	Private Sub CmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdClose.Click
		Close()
	End Sub
	Private Sub frmLogView_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error Resume Next
		txtLog.Text = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\MEInstall.Log")
	
	End Sub
End Class
