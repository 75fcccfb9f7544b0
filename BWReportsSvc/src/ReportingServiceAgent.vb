Imports SF.Core.ServiceManager

Namespace Global.RemotingShared
    ''' <summary>
    ''' The service's methods as the web front calls them; each hands on to the service's own code.
    ''' </summary>
    Public Partial Class ReportingServiceAgent

        ''' <summary>
        ''' The type is registered as SingleCall, so each remote call gets a new agent. No state is
        ''' kept here; it lives in Functions, Configuration and the service instance.
        ''' </summary>
        Public Function ReportJobs_GetAll() As ReportJob()
            Return Functions.ReportJobs_GetAll()
        End Function

        Public Function ReportJobs_GetOne(ByVal Id As Integer) As ReportJob
            Return Functions.ReportJobs_GetOne(Id)
        End Function

        Public Sub ReportJobs_Save(ByVal job As ReportJob, ByVal CreateNew As Boolean, ByVal SkipChangingNextPlannedGenerationDateTime As Boolean)
            Functions.ReportJobs_Save(job, CreateNew, SkipChangingNextPlannedGenerationDateTime)
        End Sub

        Public Sub ReportJobs_Remove(ByVal Id As Integer)
            Functions.ReportJobs_Remove(Id)
        End Sub

        Public Sub ReportJobs_RunNow(ByVal Id As Integer)
            ' This calls the same Functions.StartReportGeneration entry point with Id, the current
            ' time, False and Nothing, and returns without waiting for the report to finish.
            Functions.StartReportGeneration(Id, Date.Now, False, Nothing)
        End Sub

        Public Function Reports_GetAll() As Report()
            Return Functions.Reports_GetAll()
        End Function

        Public Sub Reports_ReRun(ByVal ReportId As Integer)
            Functions.Reports_ReRun(ReportId)
        End Sub

        Public Sub Reports_Stop(ByVal ReportId As Integer)
            Functions.Reports_Stop(ReportId)
        End Sub

        Public Sub Reports_Remove(ByVal ReportId As Integer)
            Functions.Reports_Remove(ReportId)
        End Sub

        ''' <summary>
        ''' Images is filled by ReportPresentation and travels back to the caller as a ByRef
        ''' argument, which is why ReportImage is serializable.
        ''' </summary>
        Public Function GetReportHtml(ByVal ReportId As Integer, ByRef Images() As ReportImage) As String
            Return ReportPresentation.GetReportHtml(ReportId, Images)
        End Function

        Public Sub SendReport(ByVal ReportId As Integer, ByVal Recipients As String)
            MyMail.SendReport(ReportId, Recipients)
        End Sub

        ''' <summary>Nothing while the database is not configured, so every page can open before set-up.</summary>
        Public Function GetPropValue(ByVal PropName As String) As String
            ' IsConfigured only checks that the server and database name are set, so a configured
            ' but unreachable database still reaches Functions and can throw.
            If Not DbConnectionHelper.IsConfigured() Then Return Nothing
            Return Functions.GetPropValue(PropName)
        End Function

        ''' <summary>The channel has already authenticated the caller; nothing more is checked.</summary>
        Public Sub CheckAccess()
        End Sub

        Public Sub GetDatabaseSettings(ByRef Server As String, ByRef Port As Integer, ByRef DatabaseName As String, ByRef WindowsAuth As Boolean, ByRef Username As String)
            ' No password is handed out. Only SaveDatabaseSettings and TestDatabaseConnection take
            ' one.
            DbConnectionHelper.GetSettings(Server, Port, DatabaseName, WindowsAuth, Username)
        End Sub

        Public Sub SaveDatabaseSettings(ByVal Server As String, ByVal Port As Integer, ByVal DatabaseName As String, ByVal WindowsAuth As Boolean, ByVal Username As String, ByVal Password As String)
            DbConnectionHelper.SaveSettings(Server, Port, DatabaseName, WindowsAuth, Username, Password)
            ' The timer is re-armed against the new database. UpdateScheduledJobRunTimer logs a
            ' failure to read job runs instead of throwing it back to the caller.
            BWReportsService.Instance.UpdateScheduledJobRunTimer()
        End Sub

        Public Sub TestDatabaseConnection(ByVal Server As String, ByVal Port As Integer, ByVal DatabaseName As String, ByVal WindowsAuth As Boolean, ByVal Username As String, ByVal Password As String)
            ' Nothing is saved. The given values are only tried, and any failure reaches the
            ' caller as an exception.
            DbConnectionHelper.TestConnection(Server, Port, DatabaseName, WindowsAuth, Username, Password)
        End Sub

        Public Sub GetSmtpSettings(ByRef Server As String, ByRef Port As Integer, ByRef Username As String, ByRef From As String)
            ' SmtpPassword is not returned. It is only written through SaveSmtpSettings.
            Server = Configuration.SmtpServer
            Port = Configuration.SmtpPort
            Username = Configuration.SmtpUsername
            From = Configuration.SmtpFrom
        End Sub

        Public Sub SaveSmtpSettings(ByVal Server As String, ByVal Port As Integer, ByVal Username As String, ByVal Password As String, ByVal From As String)
            ' A Nothing value, usually Password, keeps the stored one. CStr(Port) always stores
            ' digits, so SmtpPort afterwards returns that number, even 0, instead of the default
            ' 25.
            Configuration.SaveSettings(New String() {"SmtpServer", Server, "SmtpPort", CStr(Port), "SmtpUsername", Username, "SmtpPassword", Password, "SmtpFrom", From})
        End Sub

    End Class
End Namespace
