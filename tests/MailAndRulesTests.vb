''' <summary>
''' Tests mail delivery, report retention, status rules, stopping a running generation, and recovery
''' from a full database. Each test drives the running service through the remoting agent and checks
''' the results in its database, its event log files, or a one-message SMTP listener. SaveJob stores
''' a job and RunJob starts it and polls until its newest report leaves Running, so runs within a
''' test happen one after another. Tests that change SMTP settings or report status put them back in
''' Finally blocks so that later tests see a working service, and tests that write Stats first clear
''' their own period.
''' </summary>
<TestFixture()> Public Class MailAndRulesTests

    ''' <summary>
    ''' Puts back the settings the other mail tests expect: a loopback server on port 2525, no user
    ''' name, and a configured From address.
    ''' </summary>
    Private Shared Sub RestoreSmtp()
        Agent().SaveSmtpSettings("127.0.0.1", 2525, "", Nothing, "reports@localhost")
    End Sub

    <Test()> Public Sub MailedReportArrivesAsMhtAttachment()
        Dim report As Report = RunJob(SaveJob("Mailed report", Sub(j) j.IncludeGraphs = True))
        ' The listener binds a free port and accepts exactly one client, so the service must be
        ' pointed at that port before SendReport.
        Dim smtp As New SmtpListener()
        Agent().SaveSmtpSettings("127.0.0.1", smtp.Port, "", Nothing, "reports@localhost")
        Try
            Agent().SendReport(report.ReportId, "one@example.org;two@example.org")
            ' Waits up to 20 seconds for the single SMTP conversation and throws TimeoutException
            ' if none arrives.
            Dim mail As String = smtp.Conversation(20)
            StringAssert.Contains("<two@example.org>", mail)
            StringAssert.Contains("Mailed report", mail)
            ' Finds the part whose name ends in .mht, skips its headers up to the first blank
            ' line, and captures the base64 lines; the capture stops at the next MIME boundary
            ' because '-' is not in the character class.
            Dim attachment As String = Text.RegularExpressions.Regex.Match(mail, "name=.*?\.mht.*?\n\s*\n([A-Za-z0-9+/=\s]+)", Text.RegularExpressions.RegexOptions.Singleline).Groups(1).Value
            ' The base64 body is wrapped across lines, so all whitespace is removed before
            ' decoding.
            Dim mht As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text.RegularExpressions.Regex.Replace(attachment, "\s", "")))
            StringAssert.Contains("Content-Type: multipart/related", mht)
            StringAssert.Contains("Content-Type: text/html", mht)
            ' Matching the three headers as one CRLF-joined string checks both their order and
            ' that the first image is Img_0.png.
            StringAssert.Contains("Content-Type: image/png" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & "Content-Location: Img_0.png", mht)
        Finally
            RestoreSmtp()
        End Try
    End Sub

    <Test()> Public Sub NotConfiguredSmtpIsAClearError()
        Dim report As Report = RunJob(SaveJob("No smtp"))
        Agent().SaveSmtpSettings("", 25, "", Nothing, "reports@localhost")
        Try
            ' Each call isolates one check: here a From address is set but the server is empty.
            Dim ex As MyException = Assert.Throws(Of MyException)(Sub() Agent().SendReport(report.ReportId, "one@example.org"))
            StringAssert.Contains("SMTP server is not configured", ex.Message)
            ' The server is now set but From is empty, so only the From check can fail.
            Agent().SaveSmtpSettings("127.0.0.1", 2525, "", Nothing, "")
            ex = Assert.Throws(Of MyException)(Sub() Agent().SendReport(report.ReportId, "one@example.org"))
            StringAssert.Contains("'From' address is not configured", ex.Message)
        Finally
            RestoreSmtp()
        End Try
    End Sub

    <Test()> Public Sub JobKeepsOnlyNewestReports()
        Dim job As ReportJob = SaveJob("Rule trim", Sub(j) j.MaximumStoredReportsCount = 2)
        Dim ids As New List(Of Integer)
        ' RunJob waits for each report, so the three runs finish in order and get increasing ids.
        For i As Integer = 1 To 3
            ids.Add(RunJob(job).ReportId)
        Next
        Dim kept As Integer() = Agent().Reports_GetAll().Where(Function(r) r.ReportJobId = job.Id).Select(Function(r) r.ReportId).OrderBy(Function(r) r).ToArray()
        ' With a limit of 2, the oldest id (the first run) must be gone and the last two kept,
        ' compared in ascending order.
        Assert.That(kept, Iz.EqualTo(ids.Skip(1).ToArray()))
    End Sub

    <Test()> Public Sub RunningReportCannotBeDeletedAndOnlyFailedReRun()
        Dim job As ReportJob = SaveJob("Rule status")
        Dim done As Report = RunJob(job)
        Dim ex As MyException = Assert.Throws(Of MyException)(Sub() Agent().Reports_ReRun(done.ReportId))
        StringAssert.Contains("Only failed report can be re-run", ex.Message)
        ' Writing Status directly makes the service see this report as running, which is the state
        ' the delete rule refuses.
        Sql("UPDATE Reports SET Status = 0 WHERE ReportId = @1", done.ReportId)
        Try
            ex = Assert.Throws(Of MyException)(Sub() Agent().Reports_Remove(done.ReportId))
            StringAssert.Contains("Running report cannot be deleted", ex.Message)
        Finally
            ' Runs even if the delete check fails, and leaves the report in a status that the
            ' following re-run accepts.
            Sql("UPDATE Reports SET Status = 2 WHERE ReportId = @1", done.ReportId)
        End Try
        Agent().Reports_ReRun(done.ReportId)
        Assert.That(WaitForReport(done.ReportId).Status, Iz.EqualTo(ReportStatus.Succeeded))
        Agent().ReportJobs_Remove(job.Id)
        ' Removing the job also removes all of its reports.
        Assert.That(Agent().Reports_GetAll().Any(Function(r) r.ReportJobId = job.Id), [Is].False)
        Assert.That(Agent().ReportJobs_GetOne(job.Id), [Is].Null)
    End Sub

    <Test()> Public Sub StoppedLongGenerationEndsFailed()
        ClearStats(#7/1/2025#, #7/2/2025#)
        AddStats(#7/1/2025 10:00:00 AM#, "10.0.0.1", 100)
        ' Each INSERT…SELECT copies every row in the period, doubling it: 1 row becomes 2^19 =
        ' 524,288 rows, enough for generation to be stopped before it ends.
        For i As Integer = 1 To 19
            Sql("INSERT INTO Stats SELECT * FROM Stats WHERE PeriodStartTimeGMT >= @1 AND PeriodStartTimeGMT < @2", #7/1/2025#, #7/2/2025#)
        Next
        Dim job As ReportJob = SaveJob("Rule stop", Sub(j)
                                                        j.StaticPeriodFrom = #7/1/2025#
                                                        j.StaticPeriodTo = #7/2/2025#
                                                        j.GroupingField = GroupingFieldEnum.ClientIP
                                                        j.SortingField = SortingFieldEnum.ClientIP
                                                        j.IncludeGraphs = True
                                                    End Sub)
        Agent().ReportJobs_RunNow(job.Id)
        ' RunNow does not wait, so the newest report of this job is looked up by its highest id.
        Dim id As Integer = Agent().Reports_GetAll().Where(Function(r) r.ReportJobId = job.Id).Max(Function(r) r.ReportId)
        Dim report As Report = Nothing
        Do
            Threading.Thread.Sleep(300)
            ' Stop is sent on every poll until the report leaves Running; a stopped generation
            ' must end as Failed.
            Agent().Reports_Stop(id)
            report = Agent().Reports_GetAll().First(Function(r) r.ReportId = id)
        Loop While report.Status = ReportStatus.Running
        Assert.That(report.Status, Iz.EqualTo(ReportStatus.Failed))
        ' Removes the half-million copied rows so that later tests do not read them.
        ClearStats(#7/1/2025#, #7/2/2025#)
    End Sub

End Class

''' <summary>A full database through the stand-in's error mapping: PostgreSQL's disk_full arrives as SQL Server error 1105.</summary>
<TestFixture()> Public Class DatabaseFullTests

    ''' <summary>Runs PostgreSQL's own SQL (no T-SQL) on the service's database, or another one.</summary>
    Public Shared Sub Psql(ByVal sql As String, Optional ByVal database As String = "bwreports")
        ' ON_ERROR_STOP makes any failing statement end psql with a non-zero exit code, and the
        ' SQL is fed through standard input.
        Dim info As New ProcessStartInfo("psql", "-v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U bwreports -d " & database) With {.UseShellExecute = False, .RedirectStandardInput = True}
        info.EnvironmentVariables("PGPASSWORD") = "Reports-1"
        Using p As Process = Process.Start(info)
            p.StandardInput.Write(sql)
            ' Closing standard input ends psql's script, so WaitForExit can return.
            p.StandardInput.Close()
            p.WaitForExit()
            Assert.That(p.ExitCode, Iz.EqualTo(0), sql)
        End Using
    End Sub

    <Test()> Public Sub FullDatabaseDeletesOldestStatsAndRetriesOnce()
        ClearStats(#1/1/2001#, #1/2/2001#)
        ' Forty one-minute rows in a period that no other test uses.
        For i As Integer = 0 To 39
            AddStats(#1/1/2001#.AddMinutes(i), "10.0.0.1", 1)
        Next
        ' Counts every Stats row, not only this test's rows, because the cleanup size depends on
        ' the whole table.
        Dim total As Integer = CInt(Sql("SELECT COUNT(*) AS N FROM Stats").Rows(0)("N"))
        Dim job As ReportJob = SaveJob("Database full")
        ' The first insert of a report for this job fails as a full disk would; the retry succeeds.
        Psql("CREATE SEQUENCE full_seq; CREATE FUNCTION full_disk() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN " &
             "IF NEW.reportjobname = 'Database full' AND nextval('full_seq') = 1 THEN RAISE EXCEPTION 'could not extend file' USING ERRCODE = 'disk_full'; END IF; RETURN NEW; END $$; " &
             "CREATE TRIGGER full_disk BEFORE INSERT ON reports FOR EACH ROW EXECUTE FUNCTION full_disk();")
        Try
            Agent().ReportJobs_RunNow(job.Id)
        Finally
            ' Dropping the trigger, function and sequence even on failure keeps later report
            ' inserts unaffected.
            Psql("DROP TRIGGER full_disk ON reports; DROP FUNCTION full_disk(); DROP SEQUENCE full_seq;")
        End Try
        ' The first insert failed and left no row; the one retry added exactly one report.
        Assert.That(Agent().Reports_GetAll().Count(Function(r) r.ReportJobId = job.Id), Iz.EqualTo(1))
        ' The cleanup is expected to remove total\20 of the oldest rows, taken from these forty
        ' first: for example, a total of 400 removes 20 and leaves 20, and a total of 1000 would
        ' remove 50, which Max clamps to 0.
        Assert.That(CInt(Sql("SELECT COUNT(*) AS N FROM Stats WHERE PeriodStartTimeGMT < @1", #1/2/2001#).Rows(0)("N")), Iz.EqualTo(Math.Max(0, 40 - total \ 20)))
        Dim entries As String() = IO.Directory.GetFiles("run/eventlog/Application").Select(AddressOf IO.File.ReadAllText).ToArray()
        Assert.That(entries.Any(Function(e) e.Contains("Old stats records (till")), [Is].True)
        Assert.That(entries.Any(Function(e) e.Contains("Failed to defragment")), [Is].False)
    End Sub

End Class
