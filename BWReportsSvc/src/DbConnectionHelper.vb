Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace SF.Core.ServiceManager
    ''' <summary>
    ''' Builds the database connection from the stored settings, impersonates the stored Windows
    ''' user where Windows authentication asks for one, and checks the schema version.
    ''' </summary>
    Public Class DbConnectionHelper

        ''' <summary>The Props row DBSchemaVersion must hold this value (see Database.sql).</summary>
        Public Const DBSchemaVersion As String = "1"

        ''' <summary>
        ''' NEW_CREDENTIALS (9) keeps the local identity and uses the given credentials only for
        ''' outgoing network access, so a remote SQL Server sees the stored user. Windows requires
        ''' the WINNT50 provider (3) for this logon type.
        ''' </summary>
        Private Const LOGON32_LOGON_NEW_CREDENTIALS As Integer = 9
        Private Const LOGON32_PROVIDER_WINNT50 As Integer = 3

        ''' <summary>
        ''' SetLastError lets Impersonate read LogonUser's failure code through
        ''' Marshal.GetLastWin32Error.
        ''' </summary>
        <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
        Private Shared Function LogonUser(ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String,
                                          ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Impersonate uses this to close its own token handle after WindowsIdentity has taken a
        ''' duplicate.
        ''' </summary>
        <DllImport("kernel32.dll", SetLastError:=True)>
        Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' The password is never returned here. Val gives 0 for an empty or non-numeric DbPort,
        ''' which BuildConnectionString treats as "no port". WindowsAuth is True only for the exact
        ''' text "True", which is what CStr(True) writes in SaveSettings.
        ''' </summary>
        Public Shared Sub GetSettings(ByRef Server As String, ByRef Port As Integer, ByRef DatabaseName As String, ByRef WindowsAuth As Boolean, ByRef Username As String)
            Server = Configuration.GetSetting("DbServer")
            Port = CInt(Val(Configuration.GetSetting("DbPort")))
            DatabaseName = Configuration.GetSetting("DbName")
            WindowsAuth = (Configuration.GetSetting("DbWindowsAuth") = "True")
            Username = Configuration.GetSetting("DbUsername")
        End Sub

        ''' <summary>A Password of Nothing keeps the stored one.</summary>
        Public Shared Sub SaveSettings(ByVal Server As String, ByVal Port As Integer, ByVal DatabaseName As String, ByVal WindowsAuth As Boolean, ByVal Username As String, ByVal Password As String)
            ' CStr writes the port as digits and WindowsAuth as "True" or "False", the forms
            ' GetSettings reads back. Any value of Nothing, typically Password, is skipped by
            ' Configuration.SaveSettings.
            Configuration.SaveSettings(New String() {"DbServer", Server, "DbPort", CStr(Port), "DbName", DatabaseName,
                                                     "DbWindowsAuth", CStr(WindowsAuth), "DbUsername", Username, "DbPassword", Password})
        End Sub

        Public Shared Function IsConfigured() As Boolean
            ' This tests the same two settings whose absence makes BuildConnectionString throw. It
            ' does not check that the server can be reached.
            Return Configuration.GetSetting("DbServer") <> "" AndAlso Configuration.GetSetting("DbName") <> ""
        End Function

        Public Shared Function GetConnectionString() As String
            Dim server As String = Nothing, port As Integer, name As String = Nothing, windowsAuth As Boolean, username As String = Nothing
            GetSettings(server, port, name, windowsAuth, username)
            Return BuildConnectionString(server, port, name, windowsAuth, username, Configuration.GetSetting("DbPassword"))
        End Function

        Private Shared Function BuildConnectionString(ByVal Server As String, ByVal Port As Integer, ByVal DatabaseName As String, ByVal WindowsAuth As Boolean, ByVal Username As String, ByVal Password As String) As String
            If Server = "" OrElse DatabaseName = "" Then
                Throw New MyException("Database connection is not configured: the server and the database name must be set.")
            End If
            Dim builder As New SqlConnectionStringBuilder()
            ' Server "dbhost" with port 1433 gives "dbhost,1433". A port of 0 leaves the server
            ' text as stored, so no port is forced.
            builder.DataSource = If(Port > 0, Server & "," & Port, Server)
            builder.InitialCatalog = DatabaseName
            If WindowsAuth Then
                ' Integrated security connects as the thread's Windows identity at Open time, so
                ' any impersonation must already be in effect when the connection opens.
                builder.IntegratedSecurity = True
            Else
                builder.UserID = Username
                builder.Password = Password
            End If
            Return builder.ConnectionString
        End Function

        ''' <summary>
        ''' Nothing for a SQL login or for Windows authentication as the service's own account;
        ''' otherwise the stored Windows user is logged on and impersonated (Windows only).
        ''' </summary>
        Public Shared Function ImpersonateIfRequired() As WindowsImpersonationContext
            ' This uses the same exact "True" test as GetSettings.
            If Configuration.GetSetting("DbWindowsAuth") <> "True" Then Return Nothing
            Return Impersonate(Configuration.GetSetting("DbUsername"), Configuration.GetSetting("DbPassword"))
        End Function

        Private Shared Function Impersonate(ByVal Username As String, ByVal Password As String) As WindowsImpersonationContext
            ' With no stored user name the connection runs under the service's own account.
            If Username = "" Then Return Nothing
            Dim domain As String = "."
            ' "CORP\rep" logs on user "rep" in domain "CORP". A name without a backslash uses ".",
            ' the local machine.
            Dim slash As Integer = Username.IndexOf("\"c)
            If slash <> -1 Then
                domain = Username.Substring(0, slash)
                Username = Username.Substring(slash + 1)
            End If
            Dim token As IntPtr = IntPtr.Zero
            If Not LogonUser(Username, domain, Password, LOGON32_LOGON_NEW_CREDENTIALS, LOGON32_PROVIDER_WINNT50, token) Then
                ' The Win32Exception carries the logon error code, for example one for a wrong
                ' password, back to the caller.
                Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
            End If
            Try
                ' The thread stays impersonated until the caller calls Undo on the returned
                ' context, as TestConnection does in its Finally block.
                Return New WindowsIdentity(token).Impersonate()
            Finally
                ' The Finally block closes the token both after success and when WindowsIdentity
                ' throws.
                CloseHandle(token)
            End Try
        End Function

        ''' <summary>Throws MyException when the Props row DBSchemaVersion is missing or not DBSchemaVersion.</summary>
        Public Shared Sub CheckDBSchemaVersion(ByVal cmd As SqlCommand)
            ' This overwrites the caller's CommandText. Parameters are cleared before and after
            ' the query so the command can be reused.
            cmd.CommandText = "SELECT PropValue FROM Props WHERE PropName=@1"
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@1", "DBSchemaVersion"))
            Dim version As Object = cmd.ExecuteScalar()
            cmd.Parameters.Clear()
            ' ExecuteScalar returns Nothing when no row matches and DBNull when PropValue is NULL,
            ' and both count as "no version".
            If version Is Nothing OrElse version Is DBNull.Value Then
                Throw New MyException("The database has no schema version; apply Database.sql to it.")
            End If
            ' The comparison is exact text, so "01" or "1 " fail.
            If CStr(version) <> DBSchemaVersion Then
                Throw New MyException(String.Format("The database schema version is {0}, but this service needs version {1}.", version, DBSchemaVersion))
            End If
        End Sub

        ''' <summary>Opens a connection with the given settings and checks its schema version.</summary>
        Public Shared Sub TestConnection(ByVal Server As String, ByVal Port As Integer, ByVal DatabaseName As String, ByVal WindowsAuth As Boolean, ByVal Username As String, ByVal Password As String)
            ' The connection string is built first, so a missing server or database name throws
            ' before any logon is attempted.
            Dim connectionString As String = BuildConnectionString(Server, Port, DatabaseName, WindowsAuth, Username, Password)
            Dim impersonation As WindowsImpersonationContext = Nothing
            ' The credentials passed in are used, not the stored ones, so settings can be tested
            ' before they are saved.
            If WindowsAuth Then impersonation = Impersonate(Username, Password)
            Try
                Using conn As New SqlConnection(connectionString)
                    conn.Open()
                    ' A wrong or missing schema version throws MyException here, after the
                    ' connection has opened.
                    CheckDBSchemaVersion(conn.CreateCommand())
                End Using
            Finally
                ' Undo runs after the Using block has closed the connection, so the connection is
                ' closed under the impersonated identity.
                If impersonation IsNot Nothing Then impersonation.Undo()
            End Try
        End Sub

    End Class
End Namespace
