' Runs one parameterized SELECT and returns every result set it produces as a DataSet. The shared
' function applies impersonation if the helper requires it, opens a connection, and checks the
' schema version on it before running the query. It then binds the arguments and fills the
' DataSet. The Finally block closes the connection and ends the impersonation.
Imports System.Web
Imports System.Security.Permissions
Imports SF.Core.ServiceManager
Imports System.Security.Principal
Imports System.Data.SqlClient

Class DBProxy
    Public Shared Function SelectRecords(ByVal SelectString As String, ByVal ParamArray Parameters() As Object) As DataSet

        Dim impersonation As System.Security.Principal.WindowsImpersonationContext
        Dim myConn As SqlConnection = Nothing

        impersonation = DbConnectionHelper.ImpersonateIfRequired
        Try

            myConn = New SqlConnection(DbConnectionHelper.GetConnectionString)
            myConn.Open()
            DbConnectionHelper.CheckDBSchemaVersion(myConn.CreateCommand)
            Dim myAdapter As New SqlDataAdapter
            Dim selectCommand As New SqlCommand(SelectString, myConn)
            myAdapter.SelectCommand = selectCommand
            If Not Parameters Is Nothing AndAlso Parameters.Length > 0 Then
                Dim i As Integer
                ' Arguments bind by position. With two arguments, the first becomes @1 and the
                ' second @2, so SelectString must refer to those names.
                For i = 0 To Parameters.Length - 1
                    'Create the parameter and and add it to the Parameters
                    'collection
                    selectCommand.Parameters.Add(New SqlParameter("@" & (i + 1).ToString, Utils.NETToDBType(Parameters(i))))
                Next
            End If
            Dim myDS As New DataSet
            myAdapter.Fill(myDS)
            Return myDS
        Finally
            ' This runs on success and on every exception. myConn is still Nothing if the
            ' SqlConnection constructor threw, which is why it is checked first.
            If Not myConn Is Nothing Then
                myConn.Close()
            End If
            If Not impersonation Is Nothing Then
                impersonation.Undo()
            End If
        End Try
    End Function
End Class
