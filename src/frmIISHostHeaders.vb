' Lists the host-name bindings of one IIS site, found by MEAppName, and lets the user add, edit or
' delete them through the frmIISHostHeader dialog. Each handler sets the dialog's properties,
' shows it modally, and reloads the list only when it reports Success. ListHostHeaders looks up
' the site and passes it to WebSite_ListBindings, which fills columns 0 to 2 with host, IP address
' and port.
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Installation.ModIISLibrary
Imports CylaTia.Installation

Friend Class frmIISHostHeaders

	''' <summary>
	''' Site name used both to find the IIS site and as the dialog's app name; the Load handler sets
	''' it to "WebMail" when empty.
	''' </summary>
	Public MEAppName As String

	Private Sub CmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdAdd.Click
        ' New bindings start on port 80. All inputs are set on the dialog's shared default
        ' instance before it is shown.
        frmIISHostHeader.MEAppName = MEAppName
        frmIISHostHeader.Port = "80"
        frmIISHostHeader.FormMode = MEFormMode.Add
		frmIISHostHeader.ShowDialog()
        If frmIISHostHeader.Result = MEresult.Success Then
            ListHostHeaders()
        End If
		
		lvHosts.Focus()
    End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.Close()
	End Sub
	
	' A double-click on a row opens the same dialog to edit that binding.
	Private Sub cmdRemove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click, lvHosts.DoubleClick

		frmIISHostHeader.hostname = lvHosts.FocusedItem.Text
        ' Column 1 holds the display form of the address, so it is turned back into its data
        ' value, the reverse of GetIPAddressDisplayValue in WebSite_ListBindings.
        frmIISHostHeader.IPAddress = GetIPAddressDataValue(lvHosts.FocusedItem.SubItems(1).Text)
        ' Round-trips the port through an integer, so "0080" becomes "80"; non-numeric text makes
        ' CInt throw.
        frmIISHostHeader.Port = CStr(CInt(lvHosts.FocusedItem.SubItems(2).Text))
        frmIISHostHeader.MEAppName = MEAppName
        ' The Remove button opens the dialog in Delete mode.
        frmIISHostHeader.FormMode = If(eventSender Is lvHosts, MEFormMode.Edit, MEFormMode.Delete)

		'User wants to edit or delete the selected item
		frmIISHostHeader.ShowDialog()
        If frmIISHostHeader.Result = MEresult.Success Then
            ListHostHeaders()
        End If
		
		lvHosts.Focus()
		
	End Sub

	Private Sub ListHostHeaders()
        ' With no configurable web server the list is left unchanged.
        If ConfigurableWebServerIsAvailable() Then

            Try

                Using webServerManager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager

                    Dim arbitraryWebSite As IWebSite = webServerManager.GetArbitrarySiteByName(MEAppName)

                    ' For an unknown site both buttons are disabled and the old rows stay, since
                    ' the list is cleared only after this check.
                    If arbitraryWebSite Is Nothing Then
                        cmdRemove.Enabled = False
                        CmdAdd.Enabled = False
                        Exit Sub
                    End If
                    lvHosts.Items.Clear()
                    If WebSite_ListBindings(arbitraryWebSite, lvHosts) >= 1 Then
                        ' Selecting the first row gives Remove a row to act on.
                        lvHosts.Items(0).Selected = True
                        cmdRemove.Enabled = True
                    Else
                        cmdRemove.Enabled = False
                    End If
                End Using

            Catch comEx As System.Runtime.InteropServices.COMException

                ' Only this COM error is logged and swallowed; any other is rethrown to the
                ' caller.
                If comEx.Message.Contains("The service has not been started.") Then
                    ' we cannot configure IIS, it is not running
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", comEx.ToString))
                Else
                    Throw
                End If

            End Try

        End If

	End Sub
	
    ''' <summary>
    ''' Appends one row per binding without clearing oList, and returns 1 when the site has any
    ''' binding, else 0.
    ''' </summary>
    Public Function WebSite_ListBindings(ByVal Site As IWebSite, ByRef oList As ListView) As Short
        Dim li As ListViewItem

        For Each bindingSource As IBinding In Site.Bindings

            li = oList.Items.Add(bindingSource.Host)

            ' A newly added item has just one subitem, so the Insert branches normally run; an
            ' item that already has the column is overwritten instead.
            If li.SubItems.Count > 1 Then
                li.SubItems(1).Text = GetIPAddressDisplayValue(bindingSource.EndPoint.Address.ToString)
            Else
                li.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, GetIPAddressDisplayValue(bindingSource.EndPoint.Address.ToString)))
            End If

            If li.SubItems.Count > 2 Then
                li.SubItems(2).Text = bindingSource.EndPoint.Port
            Else
                li.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, bindingSource.EndPoint.Port))
            End If


        Next

        If Site.Bindings.Count > 0 Then
            WebSite_ListBindings = 1
        Else
            WebSite_ListBindings = 0
        End If

    End Function
	
	
	Private Sub frmIISHostHeaders_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		
		' A Nothing name also equals "" here, so it gets the default too.
		If MEAppName = "" Then
			MEAppName = "WebMail"
		End If
		
		Me.Text = MEAppName & "-IIS Host Headers"
        ListHostHeaders()

    End Sub
End Class
