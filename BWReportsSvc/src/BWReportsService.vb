Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' The reporting service: serves RemotingShared.ReportingServiceAgent over tcp port 59123, resumes
''' reports left Running and starts scheduled report jobs when they are due.
''' </summary>
Public Class BWReportsService
    Inherits ServiceBase

    Public Shared Instance As BWReportsService

    ''' <summary>Set in OnStop; no new report generation is queued after it.</summary>
    Public IsStopping As Boolean = False

    Private m_Channel As TcpServerChannel
    Private m_ScheduledRunTimer As Timer

    Public Sub New()
        ServiceName = "BWReportsSvc"
        Instance = Me
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New BWReportsService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim ChannelProperties As New Specialized.ListDictionary
        ChannelProperties.Add("port", 59123)
        ChannelProperties.Add("secure", "true")
        m_Channel = New TcpServerChannel(ChannelProperties, New BinaryServerFormatterSinkProvider)
        ChannelServices.RegisterChannel(m_Channel, TypeOf m_Channel Is ISecurableChannel)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(RemotingShared.ReportingServiceAgent), "BWReportingService", WellKnownObjectMode.SingleCall)

        Try
            Functions.CheckPendingReports()
        Catch ex As Exception
            EventLog.WriteEntry("Failed to restart pending reports." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
        End Try
        UpdateScheduledJobRunTimer()
    End Sub

    Protected Overrides Sub OnStop()
        IsStopping = True
        If m_Channel IsNot Nothing Then
            ChannelServices.UnregisterChannel(m_Channel)
            m_Channel = Nothing
        End If
        SyncLock Me
            If m_ScheduledRunTimer IsNot Nothing Then
                m_ScheduledRunTimer.Dispose()
                m_ScheduledRunTimer = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Arms the timer for the nearest planned run of a scheduled job; no timer when none is planned.
    ''' A failure (for example, the database is not configured yet) is logged and leaves no timer.
    ''' </summary>
    Public Sub UpdateScheduledJobRunTimer()
        Dim nearest As Date = DateTime.MaxValue
        Try
            nearest = Functions.GetNearestScheduledReportJobRunDate()
        Catch ex As Exception
            EventLog.WriteEntry("Failed to read scheduled report job runs." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
        End Try
        SyncLock Me
            If m_ScheduledRunTimer IsNot Nothing Then
                m_ScheduledRunTimer.Dispose()
                m_ScheduledRunTimer = Nothing
            End If
            If IsStopping OrElse nearest = DateTime.MaxValue Then Return
            ' The planned time must have passed when the timer fires, so it fires just after it.
            ' A timer due beyond its limit (about 49 days) fires earlier and simply re-arms.
            Dim dueMs As Double = Math.Max(0, nearest.Subtract(Date.Now).TotalMilliseconds + 1000)
            m_ScheduledRunTimer = New Timer(AddressOf ScheduledRunTimer_Fired, Nothing, CLng(Math.Min(dueMs, Integer.MaxValue)), Timeout.Infinite)
        End SyncLock
    End Sub

    Private Sub ScheduledRunTimer_Fired(ByVal state As Object)
        Try
            Functions.CheckScheduledReportJobRuns()
        Catch ex As Exception
            EventLog.WriteEntry("Failed to start scheduled report jobs." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
        End Try
        UpdateScheduledJobRunTimer()
    End Sub

End Class
