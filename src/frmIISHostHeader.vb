' A dialog that adds, edits, deletes or views one http binding (host name, IP address, port) of
' the web site named by MEAppName. The caller sets MEAppName and FormMode, and for Edit or Delete
' also hostname, IPAddress and Port, before showing the form. Load fills and locks the controls by
' mode. OK applies the change through a web server manager and commits it. The caller reads Result
' afterwards.
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Installation


Partial Friend Class frmIISHostHeader
	Inherits System.Windows.Forms.Form

	Public MEAppName As String
	
	''' <summary>
	''' hostname, IPAddress and Port hold the binding as it was when the form opened. OK overwrites
	''' IPAddress with the combo's value.
	''' </summary>
	Public hostname As String
	Public IPAddress As String
	''' <summary>
	''' OK parses Port as an integer in every mode, so it must hold integer text even for Add.
	''' </summary>
	Public Port As String
	
	''' <summary>
	''' FormMode takes one of the fmMode constants below. Result is read by the caller after the
	''' form closes.
	''' </summary>
	Public FormMode As Short
	Public Result As Short
	
	Const fmMode_Add As Short = 0
	Const fmMode_Edit As Short = 1
	Const fmMode_Delete As Short = 2
	Const fmMode_View As Short = 3
	Private SiteIndex As Integer
	Private sWebSiteRoot As String

	

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Failure lets the caller tell a cancelled dialog from an applied change.
		Result = MEresult.Failure
		Me.Close()
	End Sub

    Private Sub CmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOK.Click

        ' Result is Failure again when port validation exits early; the form then stays open.
        Result = MEresult.Success

        ' IPAddress is replaced from the combo, so Edit and Delete find the binding by the address
        ' it had when the form opened, and Edit gives it the address now shown.
        Dim sOldIPAddress As String = IPAddress
        IPAddress = GetIPAddressDataValue(cboIPAddress.Text)

        Dim iNewPort As Int32 = 0

        ' Delete and View skip parsing, so iNewPort stays 0, which neither branch uses.
        If (FormMode = fmMode_Add Or FormMode = fmMode_Edit) Then
            If Not Integer.TryParse(txtPort.Text, iNewPort) Then
                MsgBox("The port number must be an integer number", MsgBoxStyle.Exclamation, "Error")
                Result = MEresult.Failure
                Exit Sub
            End If
        End If

        ' For example, "8080" gives 8080, the port used to find the existing binding in Edit and
        ' Delete.
        Dim iOldPort As Integer = Integer.Parse(Me.Port)

        ' With no configurable web server the form closes with Result Success and nothing saved.
        If ConfigurableWebServerIsAvailable() Then
            Try
                Using iisManager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()

                    Dim site As IWebSite = iisManager.GetArbitrarySiteByName(MEAppName)

                    Select Case FormMode
                        Case fmMode_Add
                            site.AddBinding("http", iNewPort, IPAddress, TxtHostName.Text)

                        Case fmMode_Edit
                            ' The lookup uses the original hostname rather than the edited text
                            ' box, so a changed host name still finds the old binding.
                            Dim binding As IBinding = site.GetHttpBinding("http", iOldPort, sOldIPAddress, hostname)
                            binding.EndPoint.Port = iNewPort
                            ' An empty address means all addresses and maps to IPAddress.Any; any
                            ' other text must parse as an IP literal.
                            binding.EndPoint.Address = If(IPAddress = "", System.Net.IPAddress.Any, System.Net.IPAddress.Parse(IPAddress))
                            binding.Host = TxtHostName.Text

                        Case fmMode_Delete
                            Dim binding As IBinding = site.GetHttpBinding("http", iOldPort, sOldIPAddress, hostname)
                            site.RemoveBinding(binding)

                        Case fmMode_View

                    End Select

                    ' View makes no change, so nothing is committed.
                    If FormMode <> fmMode_View Then
                        iisManager.CommitChanges()
                    End If

                End Using

            Catch ex As System.Runtime.InteropServices.COMException

                ' Only this exact message text is logged, and nothing was saved; every other COM
                ' error is rethrown.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString()))
                    Result = MEresult.Failure
                Else
                    Throw
                End If

            End Try
        End If

        ' Reached both after a commit and after the logged "service not started" case.
        Me.Close()

    End Sub

	Private Sub frmIISHostHeader_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		Select Case FormMode
			Case fmMode_Add
				' Only Add moves focus to the host name box.
				TxtHostName.Focus()
			Case Else
				
		End Select
	End Sub
	
	Private Sub frmIISHostHeader_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

		cboIPAddress.Items.Clear()
		' The list holds just the empty-address entry; any other address is typed into the combo.
		cboIPAddress.Items.Add(GetIPAddressDisplayValue(""))
		
		Select Case FormMode
			Case fmMode_Add
				cboIPAddress.Text = GetIPAddressDisplayValue("")
				TxtHostName.Text = ""
				TxtHostName.Enabled = True
				txtPort.Enabled = True
				' A new binding defaults to port 80.
				txtPort.Text = 80
				cboIPAddress.Enabled = True

			Case fmMode_Edit
				TxtHostName.Enabled = True
				txtPort.Enabled = True
				cboIPAddress.Enabled = True
				TxtHostName.Text = Me.hostname
				cboIPAddress.Text = GetIPAddressDisplayValue(Me.IPAddress)
				txtPort.Text = CInt(Me.Port)
			Case fmMode_Delete
				' Delete shows the values read-only, so the binding removed is the one shown.
				TxtHostName.Enabled = False
				txtPort.Enabled = False
				cboIPAddress.Enabled = False
				TxtHostName.Text = Me.hostname
				cboIPAddress.Text = GetIPAddressDisplayValue(Me.IPAddress)
				txtPort.Text = CInt(Me.Port)
			Case fmMode_View
        End Select
        
	End Sub
End Class
