Imports System.Security.Principal

''' <summary>
''' Tests restart recovery, startup without database settings, scheduled runs, and the grouping,
''' totals and images in generated report HTML; each test builds its own Stats period and job.
''' </summary>
<TestFixture()> Public Class ServiceTests

    ''' <summary>
    ''' Saves and runs a job in one call; the module's RunJob has to be qualified because this
    ''' member hides it inside the class.
    ''' </summary>
    Private Shared Function RunJob(ByVal name As String, ByVal change As Action(Of ReportJob)) As Report
        Return Service.RunJob(SaveJob(name, change))
    End Function

    ''' <summary>
    ''' GetReportHtml fills the images array by reference; only the HTML text is used here.
    ''' </summary>
    Private Shared Function Html(ByVal report As Report) As String
        Dim images() As ReportImage = Nothing
        Return Agent().GetReportHtml(report.ReportId, images)
    End Function

    <Test()> Public Sub RestartResumesReportLeftRunning()
        Dim job As ReportJob = SaveJob("Resume")
        Dim id As Integer
        ' While the service is down, a report row is inserted with Status 0, the state the service
        ' treats as running, as if the generation had been cut off.
        RestartService(Sub()
                           Sql("INSERT INTO Reports (Status, GenerationStarted, ReportJobId, ReportJobName, PeriodFrom, PeriodTo, WantedData, IncludeGraphs, FirstDayOfWeek, ScheduledRun) " &
                               "VALUES (0, @1, @2, 'Resume', @3, @4, 7, 0, 1, 0)", Date.Now, job.Id, #1/1/2026#, #1/3/2026#)
                           ' The new row has the highest ReportId, which is read back as its id.
                           id = CInt(Sql("SELECT MAX(ReportId) AS Id FROM Reports").Rows(0)("Id"))
                       End Sub)
        ' The restarted service has to pick up the pending report and complete it.
        Assert.That(WaitForReport(id).Status, Iz.EqualTo(ReportStatus.Succeeded))
    End Sub

    <Test()> Public Sub StartsWithoutDatabaseSettingsAndLogsWhy()
        Dim started As Date = Date.Now
        Agent().SaveDatabaseSettings("", 1433, "BWReports", False, "bwreports", Nothing)
        Try
            RestartService()
            ' With no server configured, the schema version cannot be read and comes back Nothing.
            Assert.That(Agent().GetPropValue("DBSchemaVersion"), [Is].Null)
            ' OnStart logs the failure only after it has opened the channel: wait a few seconds for the entry.
            Dim logged As Func(Of Boolean) = Function() IO.Directory.GetFiles("run/eventlog/Application").Where(Function(f) IO.File.GetLastWriteTime(f) >= started.AddSeconds(-1)).Select(AddressOf IO.File.ReadAllText).Any(Function(e) e.Contains("Failed to restart pending reports.") AndAlso e.Contains("Database connection is not configured"))
            ' Polls every 200 ms for at most 10 seconds; only files written from one second before
            ' the test started are searched.
            Dim until As Date = Date.Now.AddSeconds(10)
            Do Until logged() OrElse Date.Now > until
                Threading.Thread.Sleep(200)
            Loop
            Assert.That(logged(), [Is].True)
        Finally
            ' Restores the database settings even if an assertion fails.
            Agent().SaveDatabaseSettings("127.0.0.1", 1433, "BWReports", False, "bwreports", Nothing)
        End Try
        ' No restart follows the restore, so the saved settings take effect in the running
        ' service.
        Assert.That(Agent().GetPropValue("DBSchemaVersion"), Iz.EqualTo("1"))
    End Sub

    <Test()> Public Sub DueScheduledJobMakesScheduledReportAndMovesNextRun()
        Dim planned As Date = Date.Now.AddSeconds(2)
        ' Drops the sub-second part (for example, 10:15:07.730 becomes 10:15:07), so
        ' planned.AddDays(7) can be compared exactly with the stored next run.
        planned = New Date(planned.Ticks - planned.Ticks Mod TimeSpan.TicksPerSecond)
        Dim job As ReportJob = SaveJob("Scheduled", Sub(j)
                                                       j.PeriodType = PeriodTypeEnum.DynamicPeriod
                                                       j.DynamicPeriodDuration = 1
                                                       j.DynamicPeriodTimeUnit = TimeUnitEnum.Day
                                                       j.AutoGenerate = True
                                                       j.NextPlannedGenerationDateTime = planned
                                                       j.AutoGeneratePeriodDuration = 1
                                                       j.AutoGeneratePeriodTimeUnit = TimeUnitEnum.Week
                                                   End Sub)
        Dim until As Date = Date.Now.AddSeconds(30)
        Dim report As Report = Nothing
        ' The scheduler creates the report on its own; the test polls every 300 ms for up to 30
        ' seconds for any report of this job.
        Do While report Is Nothing AndAlso Date.Now < until
            Threading.Thread.Sleep(300)
            report = Agent().Reports_GetAll().FirstOrDefault(Function(r) r.ReportJobId = job.Id)
        Loop
        Assert.That(report, [Is].Not.Null, "no scheduled report")
        Assert.That(report.ScheduledRun, [Is].True)
        ' A one-day dynamic period ends at midnight of the planned day and starts one day earlier.
        Assert.That(report.PeriodTo, Iz.EqualTo(planned.Date))
        Assert.That(report.PeriodFrom, Iz.EqualTo(planned.Date.AddDays(-1)))
        ' A weekly schedule moves the next run ahead by exactly seven days.
        Assert.That(Agent().ReportJobs_GetOne(job.Id).NextPlannedGenerationDateTime, Iz.EqualTo(planned.AddDays(7)))
    End Sub

    <Test()> Public Sub IpGroupingWithTopNAndOthers()
        ClearStats(#3/1/2025#, #3/2/2025#)
        AddStats(#3/1/2025 10:00:00 AM#, "10.0.0.1", 400)
        AddStats(#3/1/2025 11:00:00 AM#, "10.0.0.2", 300)
        AddStats(#3/1/2025 12:00:00 PM#, "10.0.0.3", 200)
        AddStats(#3/1/2025 1:00:00 PM#, "192.168.1.4", 100)
        ' The third client's two rows sum to 250, so the ranking by traffic in is 400, 300, 250,
        ' 100.
        AddStats(#3/1/2025 2:00:00 PM#, "10.0.0.3", 50)
        Dim report As Report = RunJob("Ip grouping", Sub(j)
                                                          j.StaticPeriodFrom = #3/1/2025#
                                                          j.StaticPeriodTo = #3/2/2025#
                                                          j.WantedData = 1
                                                          j.GroupingField = GroupingFieldEnum.ClientIP
                                                          j.SortingField = SortingFieldEnum.GeneralTrafficIn
                                                          j.ResultEntriesLimit = 2
                                                      End Sub)
        Assert.That(report.Status, Iz.EqualTo(ReportStatus.Succeeded), report.GenerationErrorMsg)
        Dim text As String = Html(report)
        StringAssert.Contains(">400<", RowWith(text, ">10.0.0.1<"))
        StringAssert.Contains(">300<", RowWith(text, ">10.0.0.2<"))
        ' With a limit of 2, the third and fourth clients fold into Others: 250 + 100 = 350; the
        ' total is 400 + 300 + 350 = 1,050.
        StringAssert.Contains(">350<", RowWith(text, "Others"))
        StringAssert.Contains(">1,050<", RowWith(text, "Total"))
        StringAssert.DoesNotContain("192.168.1.4", text)
        ' Sorting by traffic in puts the larger client first.
        Assert.That(text.IndexOf(">10.0.0.1<"), Iz.LessThan(text.IndexOf(">10.0.0.2<")))
    End Sub

    <Test()> Public Sub DayGroupingFillsEmptyDays()
        ClearStats(#4/1/2025#, #4/4/2025#)
        AddStats(#4/1/2025 10:00:00 AM#, "10.0.0.1", 100)
        AddStats(#4/3/2025 10:00:00 AM#, "10.0.0.1", 300)
        Dim report As Report = RunJob("Day grouping", Sub(j)
                                                           j.StaticPeriodFrom = #4/1/2025#
                                                           j.StaticPeriodTo = #4/4/2025#
                                                           j.WantedData = 1
                                                           j.GroupingField = GroupingFieldEnum.Day
                                                       End Sub)
        Assert.That(report.Status, Iz.EqualTo(ReportStatus.Succeeded), report.GenerationErrorMsg)
        Dim text As String = Html(report)
        ' Dates are formatted in the current culture's short form, as the report prints them.
        StringAssert.Contains(">100<", RowWith(text, ">" & #4/1/2025#.ToString("d") & "<"))
        ' The period ends at the start of the fourth day, so there are three day rows; the empty
        ' second day still gets a row with 0.
        StringAssert.Contains(">0<", RowWith(text, ">" & #4/2/2025#.ToString("d") & "<"))
        StringAssert.Contains(">300<", RowWith(text, ">" & #4/3/2025#.ToString("d") & "<"))
    End Sub

    <Test()> Public Sub UserGroupingResolvesSids()
        Dim known As New SecurityIdentifier("S-1-5-21-10-20-30-1001"), unknown As New SecurityIdentifier("S-1-5-21-10-20-30-1002")
        ' VB array bounds are upper indices, so BinaryLength - 1 gives an array of exactly
        ' BinaryLength bytes.
        Dim knownBytes(known.BinaryLength - 1) As Byte, unknownBytes(unknown.BinaryLength - 1) As Byte
        known.GetBinaryForm(knownBytes, 0)
        unknown.GetBinaryForm(unknownBytes, 0)
        ' Deleting first keeps repeated runs from adding a duplicate name row.
        Sql("DELETE FROM UserAccountNames WHERE UserSid = @1", knownBytes)
        Sql("INSERT INTO UserAccountNames (UserSid, LastKnownUserAccountName) VALUES (@1, 'EXAMPLE\alice')", knownBytes)
        ClearStats(#5/1/2025#, #5/2/2025#)
        AddStats(#5/1/2025 10:00:00 AM#, "10.0.0.1", 100, knownBytes)
        AddStats(#5/1/2025 11:00:00 AM#, "10.0.0.2", 200, unknownBytes)
        ' This user id is UTF-16 text, not a SID, and is expected to appear as that text.
        AddStats(#5/1/2025 12:00:00 PM#, "10.0.0.3", 300, System.Text.Encoding.Unicode.GetBytes("bob"))
        Dim report As Report = RunJob("User grouping", Sub(j)
                                                            j.StaticPeriodFrom = #5/1/2025#
                                                            j.StaticPeriodTo = #5/2/2025#
                                                            j.WantedData = 1
                                                            j.GroupingField = GroupingFieldEnum.ClientUserName
                                                            j.SortingField = SortingFieldEnum.ClientUserName
                                                        End Sub)
        Assert.That(report.Status, Iz.EqualTo(ReportStatus.Succeeded), report.GenerationErrorMsg)
        Dim text As String = Html(report)
        StringAssert.Contains(">100<", RowWith(text, "EXAMPLE\alice"))
        ' A SID with no stored name is shown in its string form.
        StringAssert.Contains(">200<", RowWith(text, "S-1-5-21-10-20-30-1002"))
        StringAssert.Contains(">300<", RowWith(text, ">bob<"))
    End Sub

    <Test()> Public Sub EveryGroupingGivesTheSameTotal()
        ClearStats(#9/1/2025#, #9/3/2025#)
        AddStats(#9/1/2025 10:00:00 AM#, "10.0.0.1", 700, System.Text.Encoding.Unicode.GetBytes("ann"))
        AddStats(#9/2/2025 11:55:00 PM#, "10.0.0.2", 600, sent:=5)
        ' Runs one job per grouping value, each under its own job name.
        For Each grouping As GroupingFieldEnum In [Enum].GetValues(GetType(GroupingFieldEnum))
            Dim report As Report = RunJob("Grouping " & grouping.ToString(), Sub(j)
                                                                                  j.StaticPeriodFrom = #9/1/2025#
                                                                                  j.StaticPeriodTo = #9/3/2025#
                                                                                  j.WantedData = 1
                                                                                  j.GroupingField = grouping
                                                                                  j.IncludeGraphs = True
                                                                                  ' For these groupings a limit of one entry leaves
                                                                                  ' the second entity outside the list, yet the total
                                                                                  ' must still be 1,000.
                                                                                  If grouping <> GroupingFieldEnum.None AndAlso grouping < GroupingFieldEnum.Hour Then j.SortingField = 0 : j.ResultEntriesLimit = 1
                                                                              End Sub)
            Assert.That(report.Status, Iz.EqualTo(ReportStatus.Succeeded), grouping.ToString() & ": " & report.GenerationErrorMsg)
            ' Half of the second row lies after the period: 300 of its 600 bytes count.
            StringAssert.Contains(">1,000<", RowWith(Html(report), "Total"), grouping.ToString())
        Next
    End Sub

    <Test()> Public Sub RenderedReportHasGraphImages()
        ClearStats(#6/1/2025#, #6/2/2025#)
        AddStats(#6/1/2025 6:00:00 AM#, "10.0.0.1", 1000, sent:=500)
        Dim report As Report = RunJob("Graphs", Sub(j)
                                                     j.StaticPeriodFrom = #6/1/2025#
                                                     j.StaticPeriodTo = #6/2/2025#
                                                     j.WantedData = 3
                                                     j.GroupingField = GroupingFieldEnum.ClientIP
                                                     j.SortingField = SortingFieldEnum.ClientIP
                                                     j.IncludeGraphs = True
                                                 End Sub)
        Dim images() As ReportImage = Nothing
        Dim text As String = Agent().GetReportHtml(report.ReportId, images)
        ' Two figures for the item row and the total row.
        Assert.That(images.Length, Iz.EqualTo(4))
        ' The first four bytes are the PNG file signature.
        Assert.That(images(0).ImgBuffer.Take(4).ToArray(), Iz.EqualTo(New Byte() {&H89, &H50, &H4E, &H47}))
        ' The HTML refers to images by placeholders; {Img3} is the fourth, matching the four
        ' images returned.
        StringAssert.Contains("{Img3}", text)
        StringAssert.Contains("14 min, 24 s", text)
        ' The total row shows the 1000 received bytes with a group separator.
        StringAssert.Contains(">1,000<", RowWith(text, "Total"))
    End Sub

End Class
