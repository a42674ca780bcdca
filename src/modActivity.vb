' Drives the shared frmWait status window through its life: BeginActivity shows it, ShowActivity
' and UpdateActivity set its caption and message, HideActivity and UnHideActivity toggle it, and
' EndActivity closes it. Every routine except TerminateActivity does nothing when
' CommandLineIsEmpty returns True.
Imports CylaTia.Installation

Module modActivity

    ''' <summary>
    ''' Title is not used; the caption is set later by sTitle in ShowActivity.
    ''' </summary>
    Public Sub BeginActivity(ByRef Title As String)
        'NOTES MORE Processing NOTE: Must make sure the form
        'is visible before trying to update
        'its controls
        If Not CommandLineIsEmpty() Then
            frmWait.Show()
        End If
    End Sub

    Public Sub HideActivity()
        If Not CommandLineIsEmpty() Then

            frmWait.Hide()
            frmWait.Refresh()
        End If
    End Sub
    Public Sub UnHideActivity()
        If Not CommandLineIsEmpty() Then
            frmWait.Show()
            frmWait.Refresh()
        End If
    End Sub

    Public Sub UpdateActivity(ByRef Message As String, Optional ByVal sTitle As String = "Please Wait ...")
        If Not CommandLineIsEmpty() Then
            ' Messages sent while the form is hidden are dropped here, whereas ShowActivity writes
            ' them regardless.
            If frmWait.Visible Then
                ShowActivity(Message, sTitle)
            End If
        End If
    End Sub

    Public Sub ShowActivity(ByRef Message As String, Optional ByVal sTitle As String = "Please Wait ...")
        If Not CommandLineIsEmpty() Then
            'update the status message
            frmWait.Text = sTitle
            frmWait.lblStatusMessage.Text = Message
            frmWait.Refresh()
        End If
    End Sub

    Public Sub EndActivity()
        If Not CommandLineIsEmpty() Then
            'destroy the status form
            frmWait.Hide()
            frmWait.Close()
        End If
    End Sub

    Public Sub TerminateActivity()
        ' Runs without the CommandLineIsEmpty check used elsewhere in this module.
        frmWait.Close()
    End Sub
End Module
