Imports System.Text.RegularExpressions

''' <summary>
''' Drives the web pages through Browser against the live agent and database, then checks both the
''' rendered HTML and the stored state. Most tests add a fresh GUID to each job name, so text-based
''' row matching and JobNamed lookups do not hit jobs left behind by earlier runs.
''' </summary>
<TestFixture()> Public Class WebTests

    ''' <summary>
    ''' Pairs alternating arguments as key then value, so Fields("a", "1", "b", "2") gives a→1 and
    ''' b→2. A repeated key keeps its last value, no arguments give an empty dictionary, and an odd
    ''' count fails when it reads pairs(i + 1).
    ''' </summary>
    Private Shared Function Fields(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            result(pairs(i)) = pairs(i + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Searches every stored job and returns the first one whose name matches exactly, or Nothing.
    ''' Tests rely on Nothing to prove that a job was deleted or never saved.
    ''' </summary>
    Private Shared Function JobNamed(ByVal name As String) As ReportJob
        Return Agent().ReportJobs_GetAll().FirstOrDefault(Function(j) j.Name = name)
    End Function

    ''' <summary>The home page with the job's report list expanded.</summary>
    Private Shared Function Expanded(ByVal job As ReportJob) As Browser
        ' Each call starts a new Browser, so tests call this again after changing a report through
        ' SQL to get a page that reflects the new state.
        Dim b As New Browser()
        b.Get("Default.aspx")
        b.Click(">" & job.Name & "<", "ExpandCollapseBtn")
        Return b
    End Function

    <Test()> Public Sub JobListShowsSortsAndExpands()
        ' These settings make the row's period and schedule columns predictable: duration 3 with
        ' unit Day should read "Last 3 days", and 2 with unit Week should read "Auto (every 2
        ' weeks)". The next run is set 30 days ahead so it stays in the future.
        Dim job As ReportJob = SaveJob("Listed job " & Guid.NewGuid().ToString("N"), Sub(j)
                                                                                       j.PeriodType = PeriodTypeEnum.DynamicPeriod
                                                                                       j.DynamicPeriodDuration = 3
                                                                                       j.DynamicPeriodTimeUnit = TimeUnitEnum.Day
                                                                                       j.AutoGenerate = True
                                                                                       j.NextPlannedGenerationDateTime = Date.Now.AddDays(30)
                                                                                       j.AutoGeneratePeriodDuration = 2
                                                                                       j.AutoGeneratePeriodTimeUnit = TimeUnitEnum.Week
                                                                                   End Sub)
        ' Running the job leaves a report whose link should appear once the row is expanded.
        Dim report As Report = RunJob(job)
        Dim b As New Browser()
        Dim row As String = RowWith(b.Get("Default.aspx"), job.Name)
        StringAssert.Contains("Last 3 days", row)
        StringAssert.Contains("Auto (every 2 weeks)", row)
        ' Clicking the same header twice toggles its direction, and the sort order is kept in a
        ' cookie for the page.
        b.Click("class=""header""", "ctl00$ctl00")
        Assert.That(b.Cookie("Default.aspx"), Iz.EqualTo("Name ASC"))
        b.Click("class=""header""", "ctl00$ctl00")
        Assert.That(b.Cookie("Default.aspx"), Iz.EqualTo("Name DESC"))
        ' Collapsed jobs render no report rows, so this proves that expansion is what adds the
        ' link checked below.
        StringAssert.DoesNotContain("ReportItemRow", b.Html)
        b.Click(">" & job.Name & "<", "ExpandCollapseBtn")
        StringAssert.Contains("ViewReport.aspx?ReportId=" & report.ReportId, b.Html)
        ' A job with no reports covers the empty case of the expanded list.
        Dim unrun As ReportJob = SaveJob("Unrun job " & Guid.NewGuid().ToString("N"))
        ' The page is reloaded so the job saved after the first load is listed.
        b.Get("Default.aspx")
        b.Click(">" & unrun.Name & "<", "ExpandCollapseBtn")
        ' The search starts at the unrun job's name, so the "No reports" row found is the one that
        ' follows that job rather than an earlier one.
        StringAssert.Contains("No reports were generated yet.", RowWith(b.Html.Substring(b.Html.IndexOf(unrun.Name)), "No reports"))
    End Sub

    <Test()> Public Sub EmptyDatabaseShowsNoItemsRow()
        ' FORCE drops the database even while sessions are still open, so a database left by an
        ' earlier run cannot block the fresh, empty one.
        DatabaseFullTests.Psql("DROP DATABASE IF EXISTS bwreportsempty WITH (FORCE); CREATE DATABASE bwreportsempty;", "postgres")
        ' Applies the service's schema script to the new database. WaitForExit ensures the tables
        ' exist before the agent is pointed at it.
        Dim apply As Process = Process.Start("dotnet", "stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll --pg ""Host=127.0.0.1;Username=bwreports;Password=Reports-1"" --database BWReportsEmpty --script BWReportsSvc/src/Database.sql")
        apply.WaitForExit()
        ' From here the site reads an empty job table. The Finally block points the agent back at
        ' the main database even if the assertion fails, because later tests depend on it.
        Agent().SaveDatabaseSettings("127.0.0.1", 1433, "BWReportsEmpty", False, "bwreports", Nothing)
        Try
            StringAssert.Contains("No report jobs were found.", New Browser().Get("Default.aspx"))
        Finally
            Agent().SaveDatabaseSettings("127.0.0.1", 1433, "BWReports", False, "bwreports", Nothing)
        End Try
    End Sub

    <Test()> Public Sub NewerVersionShowsNoticeInHeader()
        ' The old row is deleted first so the insert cannot collide with one left by a failed run.
        Sql("DELETE FROM Props WHERE PropName = 'LatestBWReportsAppsVersion'")
        Sql("INSERT INTO Props (PropName, PropValue) VALUES ('LatestBWReportsAppsVersion', '1.10')")
        Try
            ' The two values show that the notice depends on the version number itself, not only
            ' on the row existing: '1.10' shows it, while '1.1' below does not.
            StringAssert.Contains("New version of reporting service and web application is available: 1.10", New Browser().Get("Default.aspx"))
            Sql("UPDATE Props SET PropValue = '1.1' WHERE PropName = 'LatestBWReportsAppsVersion'")
            StringAssert.DoesNotContain("New version", New Browser().Get("Default.aspx"))
        Finally
            ' The row is removed in every case so other page tests do not render the notice.
            Sql("DELETE FROM Props WHERE PropName = 'LatestBWReportsAppsVersion'")
        End Try
    End Sub

    <Test()> Public Sub JobRowActions()
        Dim job As ReportJob = SaveJob("Row actions job " & Guid.NewGuid().ToString("N"))
        Dim b As New Browser()
        b.Get("Default.aspx")
        ' Copying creates a job named "Copy of " plus the original name, both in the store and in
        ' the refreshed list.
        b.Click(">" & job.Name & "<", "CreateCopyBtn")
        Dim copy As ReportJob = JobNamed("Copy of " & job.Name)
        Assert.That(copy, [Is].Not.Null)
        StringAssert.Contains(">Copy of " & job.Name & "<", b.Html)
        ' Run should produce a report for the original job at once, which is checked through the
        ' agent.
        b.Click(">" & job.Name & "<", "RunBtn")
        Assert.That(Agent().Reports_GetAll().Any(Function(r) r.ReportJobId = job.Id), [Is].True)
        b.Click(">" & job.Name & "<", "PropertiesBtn")
        StringAssert.EndsWith("ReportJobProperties.aspx?id=" & job.Id, b.Url.ToString())
        ' Properties left the browser on another page, so the list is loaded again before
        ' deleting.
        b.Get("Default.aspx")
        ' This deletes the copy, not the original. The check below confirms it is gone both from
        ' storage and from the page.
        b.Click(">Copy of " & job.Name & "<", "DeleteBtn")
        Assert.That(JobNamed(copy.Name), [Is].Null)
        StringAssert.DoesNotContain("Copy of " & job.Name, b.Html)
    End Sub

    <Test()> Public Sub ReportRowActionsFollowStatus()
        Dim job As ReportJob = SaveJob("Report actions job " & Guid.NewGuid().ToString("N"))
        Dim report As Report = RunJob(job)
        ' The status is forced through SQL because the actions offered on a report row depend on
        ' it. Status 2 with an error message should render as "Failed." followed by the message.
        Sql("UPDATE Reports SET Status = 2, GenerationErrorMsg = 'broken' WHERE ReportId = @1", report.ReportId)
        Dim b As Browser = Expanded(job)
        StringAssert.Contains("Failed. broken", b.Html)
        b.Click(">" & job.Name & "<", "ReportRunBtn")
        ' Rerunning a failed report must end with Succeeded. WaitForReport is used because the
        ' status is read from storage after the click.
        Assert.That(WaitForReport(report.ReportId).Status, Iz.EqualTo(ReportStatus.Succeeded))
        Sql("UPDATE Reports SET Status = 0 WHERE ReportId = @1", report.ReportId)
        ' A fresh expanded page is needed after each SQL change, since the previous HTML still
        ' shows the buttons for the old status.
        b = Expanded(job)
        b.Click(">" & job.Name & "<", "ReportStopBtn")
        Assert.That(b.Status, Iz.EqualTo(200))
        Sql("UPDATE Reports SET Status = 1 WHERE ReportId = @1", report.ReportId)
        b = Expanded(job)
        b.Click(">" & job.Name & "<", "ReportDeleteBtn")
        Assert.That(Agent().Reports_GetAll().Any(Function(r) r.ReportId = report.ReportId), [Is].False)
    End Sub

    <Test()> Public Sub EmailFromReportRowAndJobRow()
        Dim job As ReportJob = SaveJob("Mailed job " & Guid.NewGuid().ToString("N"))
        Dim report As Report = RunJob(job)
        Try
            ' A new listener is used for each send, so each Conversation holds only the exchange
            ' for one email.
            Dim smtp As New SmtpListener()
            ' Points the site's mail at the local listener's port.
            Agent().SaveSmtpSettings("127.0.0.1", smtp.Port, "", Nothing, "reports@localhost")
            Dim b As Browser = Expanded(job)
            b.Click(">" & job.Name & "<", "ReportEmailBtn")
            ' The page generates the text box's full form name, so it is read from the HTML
            ' instead of being written out by hand.
            Dim textBox As String = Regex.Match(b.Html, "name=""([^""]*RecipientsTxt2)""").Groups(1).Value
            ' An empty recipient list must fail validation before anything is sent.
            b.Click("RecipientsPromptDiv2", "ConfirmSendReportToEmailBtn2", Fields(textBox, ""))
            StringAssert.Contains("Current page contains invalid values", b.Html)
            b.Click("RecipientsPromptDiv2", "ConfirmSendReportToEmailBtn2", Fields(textBox, "row@example.org"))
            ' The SMTP exchange should carry the entered recipient in angle brackets, which proves
            ' the mail was sent to it.
            StringAssert.Contains("<row@example.org>", smtp.Conversation(30))

            smtp = New SmtpListener()
            Agent().SaveSmtpSettings("127.0.0.1", smtp.Port, "", Nothing, "reports@localhost")
            b.Get("Default.aspx")
            b.Click(">" & job.Name & "<", "EmailLastReportBtn")
            textBox = Regex.Match(b.Html, "name=""([^""]*RecipientsTxt)""").Groups(1).Value
            ' Cancel must close the prompt without sending, which is why the text box disappears
            ' from the page.
            b.Click("RecipientsPromptDiv", "CancelSendReportToEmailBtn")
            StringAssert.DoesNotContain("RecipientsTxt", b.Html)
            b.Click(">" & job.Name & "<", "EmailLastReportBtn")
            b.Click("RecipientsPromptDiv", "ConfirmSendReportToEmailBtn", Fields(textBox, "job@example.org"))
            StringAssert.Contains("<job@example.org>", smtp.Conversation(30))
        Finally
            ' Restores the SMTP settings that other tests expect.
            Agent().SaveSmtpSettings("127.0.0.1", 2525, "", Nothing, "reports@localhost")
        End Try
    End Sub

    <Test()> Public Sub ViewReportServesHtmlAndImages()
        ' Clearing the range first makes the single inserted row the only data in the report, so
        ' its value 1000 should render with a thousands separator as ">1,000<".
        ClearStats(#8/1/2025#, #8/2/2025#)
        AddStats(#8/1/2025 6:00:00 AM#, "10.0.0.1", 1000)
        Dim report As Report = RunJob(SaveJob("Viewed job", Sub(j)
                                                                 j.StaticPeriodFrom = #8/1/2025#
                                                                 j.StaticPeriodTo = #8/2/2025#
                                                                 j.WantedData = 1
                                                                 j.IncludeGraphs = True
                                                             End Sub))
        Dim b As New Browser()
        Dim page As String = b.Get("ViewReport.aspx?ReportId=" & report.ReportId)
        ' Graphs are linked by index through ImageId, and 0 is the first image of the report.
        StringAssert.Contains("src=""ViewReport.aspx?ReportId=" & report.ReportId & "&ImageId=0""", page)
        StringAssert.Contains(">1,000<", page)
        b.Get("ViewReport.aspx?ReportId=" & report.ReportId & "&ImageId=0")
        Assert.That(b.Status, Iz.EqualTo(200))
        ' A PNG starts with a byte that is not valid UTF-8, so reading the body as text yields
        ' U+FFFD before "PNG".
        StringAssert.StartsWith(ChrW(&HFFFD) & "PNG", b.Html)
        ' An image index the report does not have returns 404 rather than an empty image.
        b.Get("ViewReport.aspx?ReportId=" & report.ReportId & "&ImageId=7")
        Assert.That(b.Status, Iz.EqualTo(404))
    End Sub

    <Test()> Public Sub CreateThenEditJob()
        Dim name As String = "Edited job " & Guid.NewGuid().ToString("N")
        Dim b As New Browser()
        b.Get("ReportJobProperties.aspx?id=new")
        ' Choosing grouping posts back so the page enables the group-by list, which stays disabled
        ' otherwise. Checkboxes 0 and 2 are ticked here.
        b.PostBack("GroupByRB", Fields("Grouping", "GroupByRB", "IncludedDataCBL$0", "0", "IncludedDataCBL$2", "2"))
        StringAssert.DoesNotContain("disabled", Regex.Match(b.Html, "<select[^>]*GroupByDDL[^>]*>").Value)
        ' Switching to automatic generation brings the schedule fields into the saved form.
        b.PostBack("Generation", Fields("Generation", "AutoGenerationRB"))
        b.Click("SaveBtn", "SaveBtn", Fields("ReportJobNameTxt", name, "StaticPeriodFromTxt", "02/01/2025", "StaticPeriodToTxt", "02/03/2025",
                                              "GroupByDDL", "1", "SortResultsByDDL", "2", "LimitNumberOfResultsCB", "on", "MaximumResultsTxt", "5",
                                              "AutoGenerateNextRunDateTxt", Date.Now.AddDays(2).ToString("MM/dd/yyyy"), "AutoGenerateNextRunTimeTxt", "10:30",
                                              "MaximumStoredReportsTxt", "4", "EmailReportCB", "on", "EmailReportToAddressesTxt", "a@example.org"))
        StringAssert.EndsWith("Default.aspx", b.Url.ToString())
        Dim job As ReportJob = JobNamed(name)
        ' The entered last day is stored as the midnight after it, which is why the stored end is
        ' one day later than the text entered, while the edit page shows the entered day again.
        Assert.That(job.StaticPeriodFrom, Iz.EqualTo(#2/1/2025#))
        Assert.That(job.StaticPeriodTo, Iz.EqualTo(#2/4/2025#))
        ' Checkbox values 0 and 2 combine as flags 2^0 + 2^2 = 1 + 4 = 5.
        Assert.That(job.WantedData, Iz.EqualTo(5))
        Assert.That(job.GroupingField, Iz.EqualTo(GroupingFieldEnum.ClientIP))
        Assert.That(job.SortingField, Iz.EqualTo(2))
        Assert.That(job.ResultEntriesLimit, Iz.EqualTo(5))
        Assert.That(job.AutoGenerate, [Is].True)
        ' The date and "10:30" are combined as that day's midnight plus 10.5 hours.
        Assert.That(job.NextPlannedGenerationDateTime, Iz.EqualTo(Date.Now.AddDays(2).Date.AddHours(10.5)))
        Assert.That(job.MaximumStoredReportsCount, Iz.EqualTo(4))
        Assert.That(job.SendReportsToEmail, Iz.EqualTo("a@example.org"))

        b.Get("ReportJobProperties.aspx?id=" & job.Id)
        StringAssert.Contains("value=""02/03/2025""", b.Html)
        ' Only the name is changed. The other fields come from the loaded form, so the asserts
        ' below prove that saving does not reset them or recompute the next run.
        b.Click("SaveBtn", "SaveBtn", Fields("ReportJobNameTxt", name & " edited"))
        Dim edited As ReportJob = Agent().ReportJobs_GetOne(job.Id)
        Assert.That(edited.Name, Iz.EqualTo(name & " edited"))
        Assert.That(edited.StaticPeriodTo, Iz.EqualTo(#2/4/2025#))
        Assert.That(edited.ResultEntriesLimit, Iz.EqualTo(5))
        Assert.That(edited.NextPlannedGenerationDateTime, Iz.EqualTo(job.NextPlannedGenerationDateTime))

        b.Get("ReportJobProperties.aspx?id=" & job.Id)
        ' Cancel must return to the list without saving.
        b.Click("CancelBtn", "CancelBtn")
        StringAssert.EndsWith("Default.aspx", b.Url.ToString())
    End Sub

    <Test()> Public Sub StaticPeriodEndingBeforeItStartsIsRefused()
        Dim name As String = "Refused job " & Guid.NewGuid().ToString("N")
        Dim b As New Browser()
        b.Get("ReportJobProperties.aspx?id=new")
        b.Click("SaveBtn", "SaveBtn", Fields("ReportJobNameTxt", name, "StaticPeriodFromTxt", "02/05/2025", "StaticPeriodToTxt", "02/03/2025", "IncludedDataCBL$0", "0"))
        StringAssert.Contains("Current page contains invalid values", b.Html)
        ' Hidden validator spans are stripped so that only messages actually shown to the user
        ' count.
        StringAssert.Contains("The period must not end before it starts.", Regex.Replace(b.Html, "<span[^>]*display:none[^>]*>[^<]*</span>", ""))
        ' A refused save must not create the job.
        Assert.That(JobNamed(name), [Is].Null)
    End Sub

    <Test()> Public Sub ValidatorRules()
        Dim b As New Browser()
        b.Get("ReportJobProperties.aspx?id=new")
        ' A time grouping over 60 days by hour gives 1464 entries: too many; by day it is fine.
        b.PostBack("GroupByRB", Fields("Grouping", "GroupByRB", "IncludedDataCBL$0", "0"))
        ' Two months of data make the group-by choice decide whether the entry limit is exceeded.
        Dim common As Dictionary(Of String, String) = Fields("ReportJobNameTxt", "Rules job", "StaticPeriodFromTxt", "01/01/2025", "StaticPeriodToTxt", "03/01/2025", "GroupByDDL", "6")
        b.Click("SaveBtn", "SaveBtn", common)
        Dim visible As String = Regex.Replace(b.Html, "<span[^>]*display:none[^>]*>[^<]*</span>", "")
        StringAssert.Contains("more than 1000 entries", visible)
        common("GroupByDDL") = "7"
        ' The post back revalidates with the new grouping, so the warning must disappear.
        b.PostBack("GroupByDDL", common)
        StringAssert.DoesNotContain("more than 1000 entries", Regex.Replace(b.Html, "<span[^>]*display:none[^>]*>[^<]*</span>", ""))

        ' The next run of an automatic job may not be in the past, unless the stored schedule is unchanged.
        b.PostBack("Generation", Fields("Generation", "AutoGenerationRB", "AutoGenerateNextRunDateTxt", "01/01/2020", "AutoGenerateNextRunTimeTxt", "10:00"))
        StringAssert.Contains("The next run must not be in the past.", Regex.Replace(b.Html, "<span[^>]*display:none[^>]*>[^<]*</span>", ""))
        ' A stored schedule in the past (not yet run) may be kept as it is, but not moved to another past time.
        Dim past As ReportJob = SaveJob("Past job " & Guid.NewGuid().ToString("N"), Sub(j)
                                                                                       j.AutoGenerate = True
                                                                                       j.NextPlannedGenerationDateTime = Date.Now.AddDays(1)
                                                                                   End Sub)
        ' The past time is written through SQL because saving it through the form would be
        ' refused.
        Sql("UPDATE ReportJobs SET NextPlannedGenerationDateTime = @1 WHERE Id = @2", #1/1/2020 10:00:00 AM#, past.Id)
        b.Get("ReportJobProperties.aspx?id=" & past.Id)
        StringAssert.DoesNotContain("The next run must not be in the past.", Regex.Replace(b.Html, "<span[^>]*display:none[^>]*>[^<]*</span>", ""))
        ' Changing only the time makes the schedule differ from the stored one, so the past-time
        ' rule applies again.
        b.PostBack("AutoGenerateNextRunTimeTxt", Fields("AutoGenerateNextRunTimeTxt", "11:00"))
        StringAssert.Contains("The next run must not be in the past.", Regex.Replace(b.Html, "<span[^>]*display:none[^>]*>[^<]*</span>", ""))
    End Sub

    <Test()> Public Sub SortOrderMovesClickedColumnFirst()
        Dim b As New Browser()
        b.Get("Default.aspx")
        ' Clicking the second column and then the first moves the clicked column to the front,
        ' while the other column keeps its direction. Clicking the front column again only toggles
        ' its direction.
        b.Click("class=""header""", "ctl00$ctl03")
        b.Click("class=""header""", "ctl00$ctl00")
        Assert.That(b.Cookie("Default.aspx"), Iz.EqualTo("Name ASC, NextRun ASC"))
        b.Click("class=""header""", "ctl00$ctl00")
        Assert.That(b.Cookie("Default.aspx"), Iz.EqualTo("Name DESC, NextRun ASC"))
        b.Click("class=""header""", "ctl00$ctl03")
        Assert.That(b.Cookie("Default.aspx"), Iz.EqualTo("NextRun ASC, Name DESC"))
    End Sub

    <Test()> Public Sub ConfigurationTestsAndAppliesSettings()
        Dim b As New Browser()
        b.Get("Configuration.aspx")
        ' The page shows a placeholder instead of the stored password.
        StringAssert.Contains("value=""(password)""", b.Html)
        StringAssert.DoesNotContain("DBSettingsWarningParagraph", b.Html)
        ' Port 70000 is outside the valid range, which ends at 65535, so the test is refused with
        ' an alert.
        b.PostBack("!DBTestBtn", Fields("DBServerPortTxt", "70000"))
        StringAssert.Contains("alert(""Invalid port number."")", b.Html)
        b.PostBack("!DBTestBtn", Fields("DBServerPortTxt", "1433"))
        ' The placeholder is not a real password, so the test asks for it to be entered again.
        StringAssert.Contains("Re-enter the password", b.Html)
        b.PostBack("!DBTestBtn", Fields("DBPasswordTxt", "wrong"))
        StringAssert.Contains("Database test failed.", b.Html)
        b.PostBack("!DBTestBtn", Fields("DBPasswordTxt", "Reports-1"))
        StringAssert.Contains("Database test completed successfully.", b.Html)
        Try
            b.Get("Configuration.aspx")
            ' Applying an empty server name breaks the database settings, and the page warns about
            ' it.
            b.PostBack("!DBApplyBtn", Fields("DBServerNameTxt", ""))
            StringAssert.Contains("DBSettingsWarningParagraph", b.Html)
            b.PostBack("!SmtpApplyBtn", Fields("SmtpServerTxt", "127.0.0.1", "SmtpPortTxt", "2526", "SmtpFromTxt", "web@localhost"))
            ' GetSmtpSettings fills these variables ByRef.
            Dim server As String = Nothing, port As Integer, user As String = Nothing, from As String = Nothing
            Agent().GetSmtpSettings(server, port, user, from)
            Assert.That(port, Iz.EqualTo(2526))
            Assert.That(from, Iz.EqualTo("web@localhost"))
        Finally
            ' Restores the database and SMTP settings so the later check and the other tests reach
            ' the database again.
            b.Get("Configuration.aspx")
            b.PostBack("!DBApplyBtn", Fields("DBServerNameTxt", "127.0.0.1"))
            Agent().SaveSmtpSettings("127.0.0.1", 2525, "", Nothing, "reports@localhost")
        End Try
        ' A non-empty job list confirms that the restored settings work.
        Assert.That(Agent().ReportJobs_GetAll(), [Is].Not.Empty)
    End Sub

    <Test()> Public Sub BadJobIdShowsErrorPage()
        Dim b As New Browser()
        ' A numeric id that does not exist and a non-numeric id produce different messages in the
        ' same error span.
        StringAssert.Contains("<span id=""ErrMsgSpan"">Report Job not found.</span>", b.Get("ReportJobProperties.aspx?id=999999"))
        StringAssert.Contains("<span id=""ErrMsgSpan"">Incorrect parameter.</span>", b.Get("ReportJobProperties.aspx?id=abc"))
    End Sub

End Class
