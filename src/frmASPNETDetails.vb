' Lets the user pick an installed .NET Framework version whose folder holds the ASP.NET ISAPI DLL,
' from both the 32-bit and the 64-bit framework folders. On load it fills the combo box and
' preselects the entry matching the version currently reported for "MEWebMail". Apply splits the
' chosen entry into version and platform and stores them in the public fields, which the caller
' reads after the form closes.
Imports CylaTia.Installation.modIISLibrary
Imports System
Imports System.Windows.Forms
Imports System.IO

Friend Class frmASPNETDetails
 Inherits System.Windows.Forms.Form
 Public gASPNETVersion As String
 ''' <summary>
 ''' Apply sets this only when an entry is selected, and Cancel clears it, so check it before using
 ''' the version and platform fields.
 ''' </summary>
 Public gASPNETVersionSet As Boolean

 Public gASPNETPlatform As String

 ' Returns true if a framework version with the ASP.NET ISAPI DLL
 ' was found for the specified platform.
 Public Function ListFrameworkPlaformVersions(ByRef oList As ComboBox, Optional ByVal FrameworkPlatform As String = "Framework") As Boolean

  Dim sTempList As String
  Dim oDir As DirectoryInfo
  Dim oDirInfo As DirectoryInfo
  ' For example, "Framework64" gives C:\Windows\Microsoft.NET\Framework64.
  Dim sDirectory As String = Environment.GetEnvironmentVariable("Windir") & "\Microsoft.NET\" & FrameworkPlatform

  ListFrameworkPlaformVersions = False

  If (Not Directory.Exists(sDirectory)) Then
   Return False
  End If

  oDirInfo = New DirectoryInfo(sDirectory)
  ' Each matching folder becomes an entry such as "v4.0.30319 64-Bit".
  For Each oDir In oDirInfo.GetDirectories("v*.*")

   If ((CylaTia.Installation.modIISLibrary.HasISAPIDLL(oDir.FullName))) Then
    oList.Items.Add(oDir.Name & " " & GetFrameworkPlaformFromDirectoryName(FrameworkPlatform))
    ListFrameworkPlaformVersions = True
   End If
  Next oDir

 End Function

 Public Function GetFrameworkPlaformFromDirectoryName(ByVal sFrameworkDir As String) As String
  ' Any folder name other than Framework64, in any letter case, counts as 32-Bit.
  If UCase(sFrameworkDir) = "FRAMEWORK64" Then
   GetFrameworkPlaformFromDirectoryName = "64-Bit"
   Exit Function
  End If

  GetFrameworkPlaformFromDirectoryName = "32-Bit"
 End Function

 Public Function ListFrameworkVersions(ByRef oList As ComboBox)

  oList.Items.Clear()

  ' The 32-bit entries are added first, so index 0 and prefix matches favour them.
  ListFrameworkPlaformVersions(oList)
  ListFrameworkPlaformVersions(oList, "Framework64")

  ' Setting index 0 on an empty list raises an error, which is ignored here.
  On Error Resume Next
  oList.SelectedIndex = 0

  On Error GoTo 0
 End Function

 Private Sub cmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click
  ' With nothing listed nothing is selected, and Apply then sets no version, as Cancel.
  gASPNETVersionSet = lstVersions.SelectedItem IsNot Nothing

  ' Get the version information.
  Dim arrVersion() As String = CStr(lstVersions.SelectedItem & "").Split(" ".ToCharArray())
  ' Splitting "v4.0.30319 64-Bit" on the space gives the version and the platform.
  If (arrVersion.Length = 2) Then
   gASPNETVersion = arrVersion(0)
   gASPNETPlatform = arrVersion(1)
  End If

  Me.Close()
 End Sub

 Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
  gASPNETVersionSet = False
  Me.Close()
 End Sub

 Private Sub frmASPNETDetails_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

  ' Get the current ASPNET Version and Platform.
  Dim sCurrentVersion As String
  sCurrentVersion = CylaTia.Installation.modIISLibrary.GetCurrentASPNETVersion("MEWebMail")

  ' Prompt for new versions.
  ListFrameworkVersions(lstVersions)

  ' Select the current version.
  Dim sItem As String
  For Each sItem In lstVersions.Items
   ' This is a prefix match, so the first listed entry for that version is selected.
   If (sItem.StartsWith(sCurrentVersion, StringComparison.InvariantCultureIgnoreCase)) Then
    lstVersions.SelectedItem = sItem
    Exit For
   End If
  Next
 End Sub
End Class
