' Stand-in for Microsoft SQL Server, which can't be had on this machine. It listens on
' 127.0.0.1, speaks TDS 7.4 to System.Data.SqlClient (Mono) and hands each statement to
' PostgreSQL after rewriting the T-SQL this project sends (TSql.vb). Each database name maps to
' the PostgreSQL database of the same name in lower case.
'
'   SqlServerStandIn --port 1433 --login USER:PASSWORD --pg "Host=127.0.0.1;Username=...;Password=..."
'   SqlServerStandIn --pg "..." --database NAME --script FILE.sql     (like sqlcmd -i: batches split at GO)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

Module Program
    Public LoginName As String = "sa"
    Public LoginPassword As String = ""
    Public PgConnectionString As String = "Host=127.0.0.1;Username=postgres"

    Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 1433
        Dim script As String = Nothing, database As String = "master"
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--login"
                    Dim parts As String() = args(i + 1).Split(":"c, 2)
                    LoginName = parts(0)
                    LoginPassword = If(parts.Length > 1, parts(1), "")
                Case "--pg" : PgConnectionString = args(i + 1)
                Case "--script" : script = args(i + 1)
                Case "--database" : database = args(i + 1)
            End Select
        Next
        If script IsNot Nothing Then Return RunScript(script, database)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    Public Function OpenDatabase(ByVal database As String) As NpgsqlConnection
        Dim builder As New NpgsqlConnectionStringBuilder(PgConnectionString)
        builder.Database = database.ToLowerInvariant()
        Dim conn As New NpgsqlConnection(builder.ConnectionString)
        conn.Open()
        Return conn
    End Function

    ''' <summary>The types and functions the rewritten T-SQL relies on.</summary>
    Private Sub CreateHelpers(ByVal conn As NpgsqlConnection)
        Dim sql As String =
            "CREATE EXTENSION IF NOT EXISTS pgstattuple;" &
            "DO $$ BEGIN CREATE DOMAIN tsqlbit AS smallint CHECK (VALUE IN (0, 1)); EXCEPTION WHEN duplicate_object THEN NULL; END $$;" &
            "CREATE OR REPLACE FUNCTION tsql_ascii(bytea) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN length($1) = 0 THEN NULL ELSE get_byte($1, 0) END';" &
            "CREATE OR REPLACE FUNCTION tsql_ascii(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT ascii($1)';" &
            "CREATE OR REPLACE FUNCTION tsql_nvarchar(b bytea) RETURNS text LANGUAGE sql IMMUTABLE AS " &
            "'SELECT left(string_agg(chr(get_byte(b, i) + 256 * get_byte(b, i + 1)), '''' ORDER BY i), 30) FROM generate_series(0, length(b) - 2, 2) AS i';"
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function RunScript(ByVal path As String, ByVal database As String) As Integer
        Using conn As NpgsqlConnection = OpenDatabase(database)
            CreateHelpers(conn)
            ' Only a bare GO alone on its line splits batches here, unlike sqlcmd, which also
            ' takes a repeat count such as GO 5.
            Dim batches As String() = Regex.Split(File.ReadAllText(path), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each batch As String In batches
                If batch.Trim() = "" Then Continue For
                Dim values As New List(Of Object)
                Using cmd As New NpgsqlCommand(TSql.Rewrite(batch, Nothing, values), conn)
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As PostgresException
                        Console.Error.WriteLine("Error in batch:" & vbLf & batch & vbLf & ex.Message)
                        ' The script stops at the first failing batch with exit code 1, unlike
                        ' sqlcmd -i, which goes on with the next batch unless -b is given.
                        Return 1
                    End Try
                End Using
            Next
        End Using
        Return 0
    End Function
End Module
