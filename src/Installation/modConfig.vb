Imports System.Data.SqlClient

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' The product's folders and settings, from SOFTWARE\CylaTia\CylaTia.
    ''' </summary>
    Public Module modConfig

        Public Const ProductKey As String = "SOFTWARE\CylaTia\CylaTia"
        ''' <summary>
        ''' Each provider's settings sit in a subkey named after it under this key; the GetCurrent*
        ''' functions take that name, normally from GetCurrentProvider.
        ''' </summary>
        Private Const ProvidersKey As String = ProductKey & "\Providers"

        ''' <summary>
        ''' The Bin folder, without a trailing backslash; the web applications are its sub-folders.
        ''' </summary>
        Public Function GetApplicationDirectory(ByVal SubFolder As String) As String
            ' The return value is assigned by the function's name and then extended: a directory
            ' of C:\X\Bin with "NetMobile" gives C:\X\Bin\NetMobile, and an empty SubFolder gives
            ' the directory alone.
            GetApplicationDirectory = GetRegistryString(ProductKey, "Application Directory", 0)
            If Len(SubFolder) > 0 Then GetApplicationDirectory = GetApplicationDirectory & "\" & SubFolder
        End Function

        Public Function GetDataDirectory() As String
            Return GetRegistryString(ProductKey, "Data Directory", 0)
        End Function

        Public Function GetMailRootDirectory() As String
            Return GetRegistryString(ProductKey, "Mail Root", 0)
        End Function

        Public Function GetConnectorRootDirectory() As String
            Return GetRegistryString(ProductKey, "Connector Root", 0)
        End Function

        Public Function GetMailConfigDirectory() As String
            Return GetRegistryString(ProductKey, "Configuration Directory", 0)
        End Function

        Public Function GetBadMailDirectory() As String
            Return GetRegistryString(ProductKey, "BadMail Directory", 0)
        End Function

        Public Function GetWC3LogDirectory() As String
            Return GetRegistryString(ProductKey, "W3C Logging Directory", 0)
        End Function

        Public Function GetCurrentProvider() As String
            Return GetRegistryString(ProvidersKey, "Current Provider", 0)
        End Function

        Public Function GetCurrentTrustedConnection(ByVal Provider As String) As Boolean
            ' Any non-zero value counts as a trusted connection.
            Return GetRegistryLong(ProvidersKey & "\" & Provider, "Trusted Connection", 0) <> 0
        End Function

        Public Function GetCurrentHost(ByVal Provider As String) As String
            Return GetRegistryString(ProvidersKey & "\" & Provider, "Host", 0)
        End Function

        Public Function GetCurrentDatabase(ByVal Provider As String) As String
            Return GetRegistryString(ProvidersKey & "\" & Provider, "Database", 0)
        End Function

        Public Function GetCurrentUserName(ByVal Provider As String) As String
            Return GetRegistryString(ProvidersKey & "\" & Provider, "User Name", 0)
        End Function

        ''' <summary>
        ''' The password of the IIS proxy (anonymous) account IME_USER.
        ''' </summary>
        Public Function GetProxyPassword(ByVal ServerName As String) As String
            ' The password lives in the Security subkey of the product key, where SetProxyPassword
            ' writes it as a REG_SZ value.
            Return GetRegistryString(ProductKey & "\Security", "Proxy Password", 0)
        End Function

        Public Sub SetProxyPassword(ByVal Password As String, ByVal ServerName As String)
            SetRegistryString(ProductKey & "\Security", "Proxy Password", Password, REG_SZ)
        End Sub

        ''' <summary>
        ''' "ASPX" for the .NET web applications, "ASP" for the legacy ones.
        ''' </summary>
        Public Function GetWebApplicationType() As String
            Return GetRegistryString(ProductKey, "Web Application Type", 0)
        End Function

        Public Sub SetWebApplicationType(ByVal ApplicationType As String)
            SetRegistryString(ProductKey, "Web Application Type", ApplicationType, REG_SZ)
        End Sub

        Public Function MobileInstalled() As Boolean
            ' A feature counts as installed when its folder exists under the Bin folder; nothing
            ' inside it is checked.
            Return System.IO.Directory.Exists(GetApplicationDirectory("NetMobile"))
        End Function

        Public Function ProtocolRouterInstalled() As Boolean
            Return System.IO.Directory.Exists(GetApplicationDirectory("NetProtocol"))
        End Function

        ''' <summary>
        ''' Gives the Windows account a login on the SQL Server and a user in the product's
        ''' database. A trusted connection logs on as the current Windows user, otherwise as
        ''' UserName. Returns 1 on success, 0 when the server refused or could not be reached.
        ''' </summary>
        Public Function CreateIntegratedUser(ByVal Host As String, ByVal Database As String, ByVal UserName As String, ByVal bTrusted As Boolean, ByVal Account As String) As Integer
            Dim builder As New SqlConnectionStringBuilder()
            builder.DataSource = Host
            builder.InitialCatalog = Database
            ' IntegratedSecurity follows bTrusted, and UserName is only put into the connection
            ' string for a SQL Server login.
            builder.IntegratedSecurity = bTrusted
            If Not bTrusted Then builder.UserID = UserName

            ' The login is the account on this machine, e.g. account IME_USER on SERVER1 gives
            ' SERVER1\IME_USER.
            Dim strLogin As String = Environment.MachineName & "\" & Account
            Try
                Using connection As New SqlConnection(builder.ConnectionString)
                    connection.Open()
                    ' CREATE LOGIN and CREATE USER cannot take a variable as the name, so the name
                    ' goes in as a parameter and QUOTENAME brackets it inside dynamic SQL; each
                    ' CREATE runs only when the principal is missing, so a rerun skips existing
                    ' ones and repeats only the db_owner membership.
                    Using command As New SqlCommand("IF SUSER_ID(@login) IS NULL BEGIN DECLARE @sql nvarchar(max) = N'CREATE LOGIN ' + QUOTENAME(@login) + N' FROM WINDOWS'; EXEC (@sql) END; " &
                                                    "IF USER_ID(@login) IS NULL BEGIN DECLARE @usersql nvarchar(max) = N'CREATE USER ' + QUOTENAME(@login) + N' FOR LOGIN ' + QUOTENAME(@login); EXEC (@usersql) END; " &
                                                    "EXEC sp_addrolemember N'db_owner', @login", connection)
                        command.Parameters.AddWithValue("@login", strLogin)
                        ' All three statements run as one batch; an error in any of them surfaces
                        ' here as an exception.
                        command.ExecuteNonQuery()
                    End Using
                End Using
                LogActivity(0, "Granted " & strLogin & " access to database " & Database & " on " & Host)
                Return 1
            Catch ex As Exception
                LogActivity(0, "Unable to grant " & strLogin & " access to database " & Database & " on " & Host & ": " & ex.Message)
                Return 0
            End Try
        End Function

    End Module

End Namespace
