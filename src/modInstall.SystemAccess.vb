' Adjusts file system permissions for one named account under two base folders: the path returned
' by GetSystemDirectory and the folder named by the Windir environment variable.
' GrantSystemReadAccess walks a fixed list of DLLs, sending each full path to
' GrantFileOwnerReadAccess. It then hands the Registration and config folders under Windir to
' separate folder-level helpers. DenyAccessToResources walks a fixed list of executables under the
' system folder, sending each to DenyDirectoryOwnerAccess. Both routines show a ShowActivity
' message before their first permission call, keep only local variables and neither checks whether
' a listed file exists before passing its path on.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices
Imports CylaTia.Installation

Partial Public Module modInstall

	' April 08.
	Sub GrantSystemReadAccess(ByVal OwnerAccount As String, ByVal bForcePermissionReset As Boolean)
		'Here's an exercise to try and grant a user all the required file system permissions
		' The intent is that we give the user selected access to the read the system file 
		' system info resources, so that we can shell out and override ICMP tests,
		' PERFMON counters etc.  iphlpapi.dll ipconfi.exe ip.exe
		Dim sWindowsDIR As String
		' sSysdir is the base for every file path below, joined by plain string concatenation with
		' a leading backslash, so it must come back without a trailing separator; for example
		' "C:\Windows\System32" yields "C:\Windows\System32\ACTIVEDS.DLL".
		Dim sSysdir As String
		' The same system folder as in DenyAccessToResources.
		sSysdir = GetSystemDirectory()
		' Windir comes from the environment rather than from a helper; if the variable is unset,
		' GetEnvironmentVariable returns Nothing and VB concatenation treats it as an empty
		' string, so the folder paths built later become just "\Registration" and "\config".
		sWindowsDIR = System.Environment.GetEnvironmentVariable("Windir")
		' The message goes up before the first permission call, so it stays in view while the
		' whole list of calls runs.
		ShowActivity("CylaTia setup is now setting read permissions on System File Resources.", "Please Wait ...")
		' Every call in this list passes the same account and forwards the caller's
		' bForcePermissionReset unchanged, so one flag governs every file. Files are handled in
		' the order written here, which is not alphabetical.
		GrantFileOwnerReadAccess(sSysdir & "\ACTIVEDS.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\ADSLDPC.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\CLBCATQ.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\DHCPCSVC.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\DNSAPI.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\iphlpapi.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\ICMP.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\INDICDLL.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\IMM32.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\msafd.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\MPRAPI.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\msafd.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\mlang.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\MSVCP60.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\MSVCP71.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\MSVCR71.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\msxml3.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\msxml3r.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\netmsg.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\NETAPI32.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\NTDSAPI.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\NETRAP.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\ODBC32.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\odbcint.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\odbctrac.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\PSAPI.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\rpcss.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\RTUTILS.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\RASAPI32.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\rasman.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\rnr20.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\rasadhlp.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\Secur32.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\SAMLIB.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\SETUPAPI.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\TAPI32.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\USERENV.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\winrnr.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\WSOCK32.dll", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\WS2_32.DLL", OwnerAccount, bForcePermissionReset)
		GrantFileOwnerReadAccess(sSysdir & "\WS2HELP.DLL", OwnerAccount, bForcePermissionReset)
		' This is the last single-file entry. After it the routine stops working on files under
		' sSysdir and moves to folders under sWindowsDIR, which use different helpers and extra
		' arguments.
		GrantFileOwnerReadAccess(sSysdir & "\wshtcpip.dll", OwnerAccount, bForcePermissionReset)
		
		' REGISTRATION DIR ON WITH 2000
		' Give user read access to registration dir & full access to config dir
		GrantDirectoryOwnerReadAccess(sWindowsDIR & "\Registration", OwnerAccount, bForcePermissionReset)
		
		' do full access to config
		GrantOwnerAccess(sWindowsDIR & "\config", OwnerAccount, bForcePermissionReset, False, True, True)
	End Sub

	' April 08.
	Sub DenyAccessToResources(ByVal sAccount As String)
		'Here's an exercise to try and deny a user all the required file system permissions
		' The intent is that no non named account can access management tools to reduce attack
		' vulnerability
		Dim sSysdir As String
		Dim sWindowsDIR As String
		' The same system folder as in GrantSystemReadAccess.
		sSysdir = GetSystemDirectory()
		sWindowsDIR = System.Environment.GetEnvironmentVariable("Windir")
		' Unlike GrantSystemReadAccess, this routine takes no reset flag from its caller, so a
		' caller cannot choose how the deny calls behave; only the account varies between runs.
		ShowActivity("CylaTia setup is now explicitly denying access to system management resources.", "Please Wait ...")
		' Every deny passes the named account and the same True flag. Adding a tool means
		' repeating this line with only the file name changed.
		DenyDirectoryOwnerAccess(sSysdir & "\at.exe", sAccount, True)
		' The deny list runs through the folder-named helper DenyDirectoryOwnerAccess for every
		' entry, even though each path names a single executable, whereas the grant routine uses a
		' separate file helper for its files.
		DenyDirectoryOwnerAccess(sSysdir & "\explorer.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\cacls.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\command.com", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\cmd.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\cscript.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\debug.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\edlin.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\finger.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\ftp.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\ipconfig.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\krnl386.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\nbstat.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\net.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\net1.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\netsh.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\posix.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\rcp.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\regedt32.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\regini.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\regsvr32.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\rexec.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\rsh.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\runas.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\runonce.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\srvmgr.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\sysedit.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\syskey.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\telnet.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\tftp.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\tracert.exe", sAccount, True)
		DenyDirectoryOwnerAccess(sSysdir & "\usrmgr.exe", sAccount, True)
		' This is the last entry. Every path in this list ends in .exe or .com, while every file
		' path in GrantSystemReadAccess ends in .dll, so no file path is handled by both routines.
		DenyDirectoryOwnerAccess(sSysdir & "\wscript.exe", sAccount, True)
	End Sub

End Module
