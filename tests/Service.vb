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
