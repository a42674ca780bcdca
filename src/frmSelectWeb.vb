' Lets the user pick a local IIS web site and choose whether to configure a virtual directory,
' then stores both choices in shared globals. On load, ListWebServers fills the combo with one
' "(id) name" entry per site and returns how many it added; the form closes itself if that count
' is zero. OK parses the identifier back out of the selected entry into gCurrentWebSiteIdentifier
' and saves the checkbox state in glngVDConfig, which the next load reads to restore the checkbox.
' Cancel blanks the identifier.
Imports CylaTia.Installation

Imports CylaTia.Administration.Web.Servers

Imports System.Runtime.InteropServices

Friend Class frmSelectWeb

    ''' <summary>
    ''' Returns the number of sites added. It returns 0 when no configurable server exists or when
    ''' enumeration throws.
    ''' </summary>
    Public Function ListWebServers(ByRef ListControl As ComboBox) As Integer

        Dim i As Integer = 0

        If Not modIISLibrary.ConfigurableWebServerIsAvailable() Then
            Return 0
        End If

        Dim currentServer As IWebSite

        Try

            ' The Using block disposes the manager even when enumeration throws partway through.
            Using iis As IWebServerManager = modIISLibrary.GetWebServerManagerFactory().InstantiateManager()

                ListControl.Items.Clear()
                If iis.Sites.Values.Count > 0 Then
                    For Each currentServer In iis.Sites.Values
                        i = i + 1
                        ' GetSiteIdentifierByIndex parses this exact "(id) name" layout, so change both
                        ' together.
                        ListControl.Items.Add("(" + currentServer.Identifier + ") " + (currentServer.Name))
                    Next
                End If

            End Using

        Catch comEx As COMException
            ' Resetting the count makes Load close the form, even if some entries were already
            ' added before the failure.
            i = 0

            ' Only the service-not-started error is logged; other COM errors and all other
            ' exceptions are swallowed.
            If comEx.Message.Contains("The service has not been started.") Then

                LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", comEx.ToString()))

            End If
        Catch ex As Exception
            i = 0

        End Try


        ListWebServers = i

    End Function

    Private Sub ToggleVDir(ByVal bEnabled As Boolean)
        FrameWebServer.Enabled = bEnabled
        lblVDTxt.Enabled = bEnabled
        lblWebApp.Enabled = bEnabled
        lblWebApplication.Enabled = bEnabled
        lblWS.Enabled = bEnabled
        lstWebServers.Enabled = bEnabled
        lblNote.Enabled = bEnabled

    End Sub

    Private Sub chkConfigureVD_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkConfigureVD.CheckStateChanged
        Dim bEnabled As Boolean

        ' Checked (1) and Indeterminate (2) are non-zero, so both enable the controls; only
        ' Unchecked (0) disables them.
        If chkConfigureVD.CheckState Then
            bEnabled = True
        Else
            bEnabled = False
        End If

        ToggleVDir(bEnabled)

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        gCurrentWebSiteIdentifier = "" 'If they cancel, blank global variables and close window
        Me.Close()

    End Sub

    Public Function GetSiteIdentifierByIndex(ByRef oList As ComboBox) As String

        ' With no selection, the failing calls are skipped, so the function returns Nothing
        ' instead of raising an error.
        On Error Resume Next
        Dim lpos1 As Integer
        Dim lpos2 As Integer

        Dim strName As String


        strName = oList.SelectedItem.ToString()

        lpos1 = InStr(1, strName, "(") + 1
        lpos2 = InStr(1, strName, ")")
        ' Items look like "(id) name", so this takes the text between the first "(" and first ")".
        ' For "(1) Default Web Site", lpos1 = 2 and lpos2 = 3, giving "1", the site identifier.
        GetSiteIdentifierByIndex = Mid(strName, lpos1, lpos2 - lpos1)


    End Function

    Private Sub CmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOK.Click

        gCurrentWebSiteIdentifier = GetSiteIdentifierByIndex(lstWebServers)

        ' Stores 1 for checked. Load treats any other value, including 2 for Indeterminate, as
        ' unchecked.
        glngVDConfig = chkConfigureVD.CheckState

        Me.Close()

    End Sub

    Private Sub frmSelectWeb_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim lngWebSvr As Integer

        lngWebSvr = ListWebServers(lstWebServers)

        If Not lngWebSvr > 0 Then
            Me.Close()
        ElseIf lstWebServers.Items.Count > 0 Then
            lstWebServers.SelectedIndex = 0
            SetTopMostWindow(Me.Handle.ToInt32(), True)
        Else
            Me.Close()
        End If

        If glngVDConfig = 1 Then
            chkConfigureVD.CheckState = CheckState.Checked
        Else
            chkConfigureVD.CheckState = CheckState.Unchecked
        End If

        ' This runs even if setting CheckState above raised no change event, so the controls
        ' always match the restored checkbox.
        ToggleVDir(chkConfigureVD.Checked)

    End Sub
End Class
