Imports System.Security.Principal
Imports System.Data.SqlClient
Imports SF.Core.ServiceManager
Imports SF.Core.CDOEmail

Class MySqlConnection

    Private myConn As SqlConnection

    Sub New()
        Dim impersonation As System.Security.Principal.WindowsImpersonationContext
        ' Impersonation only covers opening the connection.
        impersonation = DbConnectionHelper.ImpersonateIfRequired
        Try
            myConn = New SqlConnection(DbConnectionHelper.GetConnectionString)
            myConn.Open()
        Finally
            If Not impersonation Is Nothing Then
                impersonation.Undo()
            End If
        End Try
        ' Every new connection checks the schema version before callers use it. When the check
        ' throws, no caller gets this object, so the connection is closed here.
        Try
            DbConnectionHelper.CheckDBSchemaVersion(Me.CreateCommand)
        Catch
            myConn.Close()
            Throw
        End Try
    End Sub

    Public Function CreateCommand() As SqlCommand
        ' Commands carry no transaction; callers must still call Close.
        Return myConn.CreateCommand
    End Function

    Public Sub Close()
        myConn.Close()
    End Sub

End Class
