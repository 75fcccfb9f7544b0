<TestFixture()> Public Class ServiceTests

    <Test()> Public Sub S1_AnswersAndResumesReportLeftRunning()
        Dim job As ReportJob = SaveJob("S1 resume")
        Assert.That(job.Id, Iz.GreaterThan(0))
        Sql("INSERT INTO Reports (Status, GenerationStarted, ReportJobId, ReportJobName, PeriodFrom, PeriodTo, WantedData, IncludeGraphs, FirstDayOfWeek, ScheduledRun) " &
            "VALUES (0, @1, @2, 'S1 resume', @3, @4, 7, 0, 1, 0)", Date.Now, job.Id, #1/1/2026#, #1/3/2026#)
        Dim id As Integer = CInt(Sql("SELECT MAX(ReportId) AS Id FROM Reports").Rows(0)("Id"))
        ' Re-running a failed report is how the agent asks the service to look for Running ones.
        Sql("UPDATE Reports SET Status = 2 WHERE ReportId = @1", id)
        Agent().Reports_ReRun(id)
        Assert.That(WaitForReport(id).Status, Iz.EqualTo(ReportStatus.Succeeded))
    End Sub

End Class
