' Holds one open connection and one transaction that starts at construction. Impersonation covers
' only the opening of the connection. Every command from CreateCommand is enlisted in that
' transaction. Callers then end it with Commit or Rollback, and call Close to release the
' connection.
Imports System
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports SF.Core.ServiceManager
Imports SF.Core.CDOEmail

Class MySqlTransaction

    Private myConn As SqlConnection
    Private myTrans As SqlTransaction


    Sub New()


        Dim impersonation As System.Security.Principal.WindowsImpersonationContext
        impersonation = DbConnectionHelper.ImpersonateIfRequired
        Try
            myConn = New SqlConnection(DbConnectionHelper.GetConnectionString)
            myConn.Open()
        Finally
            If Not impersonation Is Nothing Then
                impersonation.Undo()
            End If
        End Try
        ' The schema check runs inside the transaction. When either throws, no caller gets this
        ' object, so the connection is closed here, which also rolls the transaction back.
        Try
            myTrans = myConn.BeginTransaction()
            DbConnectionHelper.CheckDBSchemaVersion(Me.CreateCommand)
        Catch
            myConn.Close()
            Throw
        End Try
    End Sub

    Public Function CreateCommand() As SqlCommand
        Dim cmd As SqlCommand

        cmd = myConn.CreateCommand
        ' SqlClient refuses to execute a command on a connection with a pending local transaction
        ' unless the command carries that transaction.
        cmd.Transaction = myTrans
        Return cmd
    End Function


    Public Sub Commit()
        myTrans.Commit()
    End Sub


    ''' <summary>
    ''' Any exception from Rollback is discarded here, so the caller cannot tell whether the
    ''' rollback took place.
    ''' </summary>
    Public Sub Rollback()
        Try
            myTrans.Rollback()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Close()
        myConn.Close()
    End Sub


End Class
