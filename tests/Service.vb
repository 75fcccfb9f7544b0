Imports System.Data.SqlClient
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>Reaches the running service over remoting, as the web front does, and its database.</summary>
Public Module Service
    Public Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=BWReports;User ID=bwreports;Password=Reports-1"
    Private s_Agent As RemotingShared.ReportingServiceAgent

    Public Function Agent() As RemotingShared.ReportingServiceAgent
        If s_Agent Is Nothing Then
            Dim channel As New TcpClientChannel()
            ChannelServices.RegisterChannel(channel, False)
            Dim remote As Object = Activator.GetObject(GetType(RemotingShared.ReportingServiceAgent), "tcp://localhost:59123/BWReportingService")
            s_Agent = CType(New NoTestContextProxy(remote).GetTransparentProxy(), RemotingShared.ReportingServiceAgent)
        End If
        Return s_Agent
    End Function

    ''' <summary>
    ''' NUnit keeps its test context in the logical call context, which remoting would send along
    ''' (and the service refuses); calls are made from a thread that does not carry it.
    ''' </summary>
    Private Class NoTestContextProxy
        Inherits RealProxy
        Private ReadOnly m_Remote As Object

        Public Sub New(ByVal remote As Object)
            MyBase.New(GetType(RemotingShared.ReportingServiceAgent))
            m_Remote = remote
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim methodCall As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Dim args() As Object = methodCall.Args
            Dim result As Object = Nothing, failure As Exception = Nothing
            Dim worker As Threading.Thread
            Using Threading.ExecutionContext.SuppressFlow()
                worker = New Threading.Thread(Sub()
                                                  Try
                                                      result = methodCall.MethodBase.Invoke(m_Remote, args)
                                                  Catch ex As Reflection.TargetInvocationException
                                                      failure = ex.InnerException
                                                  End Try
                                              End Sub)
                worker.Start()
            End Using
            worker.Join()
            If failure IsNot Nothing Then Return New ReturnMessage(failure, methodCall)
            Return New ReturnMessage(result, args, args.Length, Nothing, methodCall)
        End Function
    End Class

    ''' <summary>Runs a statement on the service's database; parameters bind as @1, @2, ...</summary>
    Public Function Sql(ByVal statement As String, ParamArray values() As Object) As DataTable
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(statement, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@" & (i + 1), If(values(i), DBNull.Value))
            Next
            Dim table As New DataTable()
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>Polls until the report is no longer Running.</summary>
    Public Function WaitForReport(ByVal reportId As Integer, Optional ByVal seconds As Integer = 60) As Report
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            For Each r As Report In Agent().Reports_GetAll()
                If r.ReportId = reportId AndAlso r.Status <> ReportStatus.Running Then Return r
            Next
            If Date.Now > until Then Throw New TimeoutException("Report " & reportId & " still running.")
            Threading.Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>A saved job with the given changes applied to a plain one (static period, no grouping).</summary>
    Public Function SaveJob(ByVal name As String, Optional ByVal change As Action(Of ReportJob) = Nothing) As ReportJob
        Dim job As New ReportJob With {.Name = name, .PeriodType = PeriodTypeEnum.StaticPeriod,
            .StaticPeriodFrom = #1/1/2026#, .StaticPeriodTo = #1/3/2026#, .WantedData = 7, .MaximumStoredReportsCount = 10}
        If change IsNot Nothing Then change(job)
        Agent().ReportJobs_Save(job, True, False)
        Return Agent().ReportJobs_GetAll().Last(Function(j) j.Name = name)
    End Function

    ''' <summary>Runs the job now and waits for the new report.</summary>
    Public Function RunJob(ByVal job As ReportJob) As Report
        Agent().ReportJobs_RunNow(job.Id)
        Return WaitForReport(Agent().Reports_GetAll().Where(Function(r) r.ReportJobId = job.Id).Max(Function(r) r.ReportId))
    End Function
End Module

''' <summary>Test data in the Stats table and the service's own process.</summary>
Public Module Data
    ''' <summary>Empties Stats between from and till (GMT) so that each test owns its period.</summary>
    Public Sub ClearStats(ByVal from As Date, ByVal till As Date)
        Sql("DELETE FROM Stats WHERE PeriodStartTimeGMT >= @1 AND PeriodStartTimeGMT < @2", from, till)
    End Sub

    Public Sub AddStats(ByVal startGmt As Date, ByVal ip As String, ByVal recvd As Long, Optional ByVal userId As Byte() = Nothing, Optional ByVal sent As Long = 0)
        Dim bytes As Byte() = Net.IPAddress.Parse(ip).GetAddressBytes()
        Array.Reverse(bytes)
        Sql("INSERT INTO Stats (PeriodStartTimeGMT, PeriodDurationSeconds, ClientIP, ClientUserId, ShapingRule, QuotaRule, TotalBytesSent, TotalBytesRecvd, CacheBytesRecvd, QuotedBytesSent, QuotedBytesRecvd) " &
            "VALUES (@1, 600, @2, @3, 'Shape', 'Quota', @4, @5, 0, 0, 0)", startGmt, BitConverter.ToInt32(bytes, 0), If(userId, CType(DBNull.Value, Object)), sent, recvd)
    End Sub

    ''' <summary>The table row of the report HTML that holds text.</summary>
    Public Function RowWith(ByVal html As String, ByVal text As String) As String
        Return html.Split(New String() {"<tr"}, StringSplitOptions.None).First(Function(r) r.Contains(text))
    End Function

    ''' <summary>Stops the service (kill of the pid in its lock file) and starts it again.</summary>
    Public Sub RestartService(Optional ByVal whileStopped As Action = Nothing)
        Dim pid As Integer = CInt(IO.File.ReadAllText("run/service.lock").Trim())
        Process.GetProcessById(pid).Kill()
        Process.GetProcessById(pid).WaitForExit(10000)
        IO.File.Delete("run/service.lock")
        If whileStopped IsNot Nothing Then whileStopped()
        Process.Start("bash", "scripts/start.sh").WaitForExit()
    End Sub
End Module

''' <summary>A one-message SMTP server on a free loopback port, for the mail tests.</summary>
Public Class SmtpListener
    Private ReadOnly m_Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly m_Worker As Threading.Tasks.Task(Of String)

    Public Sub New()
        m_Listener.Start()
        m_Worker = Threading.Tasks.Task.Run(AddressOf Receive)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The whole conversation the client sent, DATA included.</summary>
    Public Function Conversation(ByVal seconds As Integer) As String
        If Not m_Worker.Wait(seconds * 1000) Then Throw New TimeoutException("no mail arrived")
        Return m_Worker.Result
    End Function

    Private Function Receive() As String
        Using client As Net.Sockets.TcpClient = m_Listener.AcceptTcpClient()
            Dim reader As New IO.StreamReader(client.GetStream())
            Dim writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim received As New Text.StringBuilder()
            writer.WriteLine("220 test")
            Dim inData As Boolean = False
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                received.AppendLine(line)
                If inData Then
                    If line = "." Then inData = False : writer.WriteLine("250 queued")
                ElseIf line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    inData = True : writer.WriteLine("354 go on")
                ElseIf line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("221 bye") : Exit Do
                Else
                    writer.WriteLine("250 ok")
                End If
            Loop
            m_Listener.Stop()
            Return received.ToString()
        End Using
    End Function
End Class
