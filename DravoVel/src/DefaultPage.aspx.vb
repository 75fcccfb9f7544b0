' Lists report jobs with their latest generated report, and lets the user expand each job to view,
' run, stop, delete or email its individual reports. BindList fetches all jobs and all reports
' from the reporting service agent and turns each job into one DataTable row. It caches the
' reports array and a DataView of that table in Session, then binds the outer DataList.
' ItemDataBound styles each job row and, for jobs whose JobExpanded session flag is set, builds
' and binds a nested DataList from the same reports. Most commands call the service and redirect
' back to Default.aspx, while the email commands rebind from the session cache so an inline
' recipients prompt can appear in the same response. The nested lists' ItemCommand handler is
' attached by hand on each postback, and PreRender hands any visible prompt to HandleClientEnter.
Imports System.Runtime.Remoting
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DravoVel.ReportingService

''' <summary>
''' GetNextZIndex, FocusControl, ScrollIntoViewControl, HandleClientEnter, PageIsInvalid and
''' OnSortColumnClick are used here but not declared in this class, so they come from MyBasePage or
''' its ancestors.
''' </summary>
Public Class DefaultPage
    Inherits MyBasePage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Holds every report from the service. BindList sets it before the outer list is bound, and
    ''' ItemDataBound reads it to build each expanded job's nested list. It lives for one request
    ''' only; the Default_Reports session entry carries it across requests.
    ''' </summary>
    Private reports() As Report

#End Region

#Region "Page Events"

    ''' <summary>
    ''' On first load the list is built from the service. On postback the controls come back from
    ''' view state instead of being rebound, so only the handler wiring is redone.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' Populate reports data grid with values
            BindList(True)
        Else
            ' The nested ReportsDatalist has no declarative handler, so its ItemCommand must be
            ' subscribed here during Load, before postback events are raised. Without this, run,
            ' stop, delete and email clicks on individual reports would go unhandled. Only data
            ' items carry the template rows, so other item types are skipped.
            For i As Integer = 0 To ReportJobsDataList.Items.Count - 1
                If ReportJobsDataList.Items(i).ItemType = ListItemType.Item OrElse ReportJobsDataList.Items(i).ItemType = ListItemType.AlternatingItem Then
                    Dim reportsListTR As TableRow = DirectCast(ReportJobsDataList.Items(i).FindControl("ReportsListTR"), TableRow)
                    ' A collapsed job's ReportsListTR is invisible and its nested list was never
                    ' bound, so nothing in it can raise a command.
                    If reportsListTR.Visible Then
                        Dim ReportsDatalist As DataList = DirectCast(ReportJobsDataList.Items(i).FindControl("ReportsDatalist"), DataList)
                        ' Extra Subscription for reload reports
                        AddHandler ReportsDatalist.ItemCommand, AddressOf ReportsDataList_ItemCommand
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reload True always queries the service. False reuses the session cache, but only when both
    ''' the reports array and the data view are present; otherwise it falls back to a full load. On
    ''' either path, reports is set before DataBind, and ItemDataBound depends on that order.
    ''' </summary>
    Public Sub BindList(ByVal Reload As Boolean)
        If Not Reload AndAlso Session("Default_ReportsDataView") IsNot Nothing AndAlso Session("Default_Reports") IsNot Nothing Then
            ' Restore reports from cache
            reports = DirectCast(Session("Default_Reports"), Report())
        Else
            ' Load reports from the database
            Dim reportJobs() As ReportJob = RemotingClient.GetReportingServiceAgent().ReportJobs_GetAll()
            ' Jobs and reports come from two separate calls and are matched in memory by
            ' ReportJobId. The whole reports array is cached, not just the latest report per job,
            ' because expanded jobs list all of theirs.
            reports = RemotingClient.GetReportingServiceAgent().Reports_GetAll()

            ' Save last generated reports to cache
            Session("Default_Reports") = reports

            ' Create data view
            Dim reportsTable As New DataTable()
            ' ItemDataBound later reads these values back through labels such as
            ' LastReportStatusLabel and LastReportIdLabel. A job with no last report leaves the
            ' LastReport columns as DBNull, which shows up there as empty label text.
            reportsTable.Columns.Add(New DataColumn("Id", GetType(Integer)))
            reportsTable.Columns.Add(New DataColumn("Name", GetType(String)))
            reportsTable.Columns.Add(New DataColumn("ReportPeriodText", GetType(String)))
            reportsTable.Columns.Add(New DataColumn("AutoGenerate", GetType(Boolean)))
            reportsTable.Columns.Add(New DataColumn("GenerationMode", GetType(String)))
            reportsTable.Columns.Add(New DataColumn("NextRun", GetType(DateTime)))
            reportsTable.Columns.Add(New DataColumn("LastReportRunTime", GetType(DateTime)))
            reportsTable.Columns.Add(New DataColumn("LastReportId", GetType(Integer)))
            reportsTable.Columns.Add(New DataColumn("LastReportStatus", GetType(Integer)))
            reportsTable.Columns.Add(New DataColumn("LastReportStatusText", GetType(String)))

            For Each curReportJob As ReportJob In reportJobs
                Dim newReportRow As DataRow = reportsTable.NewRow()
                newReportRow("Id") = curReportJob.Id
                newReportRow("Name") = curReportJob.Name

                ' Only the two period types are handled; any other value leaves ReportPeriodText
                ' as DBNull.
                Select Case curReportJob.PeriodType
                    Case PeriodTypeEnum.StaticPeriod
                        ' One day is subtracted from the stored end for display. A period whose
                        ' end is the first day of a month is therefore shown as ending on the last
                        ' day of the previous month.
                        newReportRow("ReportPeriodText") = curReportJob.StaticPeriodFrom.ToShortDateString() & " - " & curReportJob.StaticPeriodTo.AddDays(-1).ToShortDateString()
                    Case PeriodTypeEnum.DynamicPeriod
                        ' A duration of 3 with a unit named Day gives "Last 3 days". A duration of
                        ' 1 gives "Last 1 day", because the plural s is added only above 1.
                        Dim periodText As String = "Last " & curReportJob.DynamicPeriodDuration & " " & curReportJob.DynamicPeriodTimeUnit.ToString().ToLower()
                        If curReportJob.DynamicPeriodDuration > 1 Then
                            periodText &= "s"
                        End If
                        newReportRow("ReportPeriodText") = periodText
                End Select

                If curReportJob.AutoGenerate Then
                    ' A duration of zero means a single automatic run, shown as "Auto (once)".
                    ' Otherwise, with a unit named Hour, a duration of 1 gives "Auto (every hour)"
                    ' and 6 gives "Auto (every 6 hours)"; the number is written only when it is
                    ' above 1.
                    If curReportJob.AutoGeneratePeriodDuration <> 0 Then
                        Dim generationPeriodText As String = "Auto (every "
                        If curReportJob.AutoGeneratePeriodDuration > 1 Then
                            generationPeriodText &= curReportJob.AutoGeneratePeriodDuration & " " & curReportJob.AutoGeneratePeriodTimeUnit.ToString().ToLower() & "s"
                        Else
                            generationPeriodText &= curReportJob.AutoGeneratePeriodTimeUnit.ToString().ToLower()
                        End If
                        generationPeriodText &= ")"

                        newReportRow("GenerationMode") = generationPeriodText
                    Else
                        newReportRow("GenerationMode") = "Auto (once)"
                    End If
                Else
                    newReportRow("GenerationMode") = "Manual"
                End If

                ' Comparing a DateTime with Nothing compares it with the default DateTime, so an
                ' unset next run leaves the column DBNull.
                If curReportJob.NextPlannedGenerationDateTime <> Nothing Then
                    newReportRow("NextRun") = curReportJob.NextPlannedGenerationDateTime.ToString()
                End If

                ' These starting values matter only when no report matches. LastReportRunTime then
                ' stays at the default DateTime, and the check below leaves the last-report
                ' columns empty.
                Dim LastReportId As Integer = 0
                Dim LastReportRunTime As DateTime = Nothing
                Dim LastReportStatus As ReportStatus = ReportStatus.Failed
                Dim LastReportStatusText As String = Nothing
                ' Keeps the report with the highest ReportId for this job, scanning every report
                ' once per job. The running maximum starts at 0, so only positive ids can win. If
                ' a job has reports 4, 9 and 7, the loop ends holding report 9's start time and
                ' status.
                For Each curReport As Report In reports
                    If curReport.ReportJobId = curReportJob.Id AndAlso LastReportId < curReport.ReportId Then
                        LastReportId = curReport.ReportId
                        LastReportRunTime = curReport.GenerationStarted
                        LastReportStatus = curReport.Status
                        LastReportStatusText = curReport.Status.ToString()
                    End If
                Next

                ' A winning report whose GenerationStarted equals the default DateTime is treated
                ' as if the job had no report.
                If LastReportRunTime <> Nothing Then
                    newReportRow("LastReportId") = LastReportId
                    newReportRow("LastReportRunTime") = LastReportRunTime.ToString()
                    newReportRow("LastReportStatus") = CInt(LastReportStatus)
                    newReportRow("LastReportStatusText") = LastReportStatusText
                End If

                ' Finished creating data row for the report job
                reportsTable.Rows.Add(newReportRow)
            Next

            ' The view is cached so later BindList(False) calls, used by the email prompts, can
            ' rebind without querying the service.
            Session("Default_ReportsDataView") = New DataView(reportsTable)
        End If

        ' The view is read back from Session on both paths, so the cached and fresh cases share
        ' the sort and bind steps below.
        Dim reportsView As DataView = DirectCast(Session("Default_ReportsDataView"), DataView)

        ' A saved expression that names a missing column makes the Sort assignment throw. The
        ' expression is then discarded and binding goes ahead unsorted.
        If ViewState("SortExpr") IsNot Nothing Then
            Try
                reportsView.Sort = CStr(ViewState("SortExpr"))
            Catch ex As Exception
                ' Probably sort column order has been changed compared with expected by saved sort expression
                ' So, skip sorting by unexisted column
                ViewState("SortExpr") = Nothing
            End Try
        End If

        ' Bind the report jobs to the datalist
        ReportJobsDataList.DataSource = reportsView
        ' DataBind raises ItemDataBound for each row. That is where each job's controls are styled
        ' and its expanded nested list is bound.
        ReportJobsDataList.DataBind()

        ' The header is still created when the list is empty. The NoItemsRow it holds is looked up
        ' under the list's first child control and shown.
        If ReportJobsDataList.Items.Count = 0 Then
            ' insert "No items were found..." message if no items were found
            Dim parentControl As Control = ReportJobsDataList.Controls(0).Controls(0)
            parentControl.FindControl("NoItemsRow").Visible = True
        End If

        ' Add event handlers for control items
        For i As Integer = 0 To ReportJobsDataList.Items.Count - 1
            ' Only data items contain ItemRow and ExpandCollapseBtn.
            If ReportJobsDataList.Items(i).ItemType = ListItemType.Item OrElse ReportJobsDataList.Items(i).ItemType = ListItemType.AlternatingItem Then
                Dim curRow As TableRow = DirectCast(ReportJobsDataList.Items(i).FindControl("ItemRow"), TableRow)
                Dim ExpandCollapseBtn As LinkButton = DirectCast(ReportJobsDataList.Items(i).FindControl("ExpandCollapseBtn"), LinkButton)
                ' define onclick event for row so that users can click everywhere on the row
                curRow.Attributes.Add("onmouseover", "javascript:if ((event.target || event.srcElement).tagName.toUpperCase() != 'TD') {} else { this.style.cursor='pointer'; } this.style.exbackgroundColor=this.style.backgroundColor;this.style.backgroundColor='#f6ffdd';")
                ' The hover scripts act only when the event target is a table cell, so links and
                ' images inside the row keep their own cursor. The previous background colour is
                ' stored in a custom style property on mouse over and put back on mouse out.
                curRow.Attributes.Add("onmouseout", "javascript:if ((event.target || event.srcElement).tagName.toUpperCase() != 'TD') {} else { this.style.cursor='default'; } this.style.backgroundColor=this.style.exbackgroundColor;")
                ' Clicking a plain cell posts back just as ExpandCollapseBtn would, so the whole
                ' row toggles the job's report list through the same command handler.
                curRow.Attributes.Add("onclick", "javascript:if ((event.target || event.srcElement).tagName.toUpperCase() != 'TD') return;" & ClientScript.GetPostBackEventReference(ExpandCollapseBtn, Nothing))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fetches the job, prefixes its name with "Copy of " and saves it through ReportJobs_Save with
    ''' the flags True and False. A missing job raises MyException and nothing is saved.
    ''' </summary>
    Private Sub CreateCopy(ByVal Id As Integer)
        ' Get report job
        Dim sourceJob As ReportJob = RemotingClient.GetReportingServiceAgent().ReportJobs_GetOne(Id)
        If sourceJob Is Nothing Then
            Throw New MyException("Report Job not found.")
        End If

        ' Change name
        sourceJob.Name = "Copy of " & sourceJob.Name

        ' Save it as new report
        RemotingClient.GetReportingServiceAgent().ReportJobs_Save(sourceJob, True, False)
    End Sub

    ''' <summary>
    ''' Each job command reads the id back from the item's IdLabel text, so a non-numeric label
    ''' makes the conversion throw. Action commands end with a redirect to Default.aspx, so the next
    ''' GET runs BindList(True) and shows fresh data.
    ''' </summary>
    Private Sub ReportJobsDataList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles ReportJobsDataList.ItemCommand
        Select Case e.CommandName
            Case "properties"
                Dim reportJobId As Integer = CType(CType(e.Item.FindControl("IdLabel"), Label).Text, Integer)
                Response.Redirect("ReportJobProperties.aspx?id=" & reportJobId)
            Case "createcopy"
                Dim reportJobId As Integer = CType(CType(e.Item.FindControl("IdLabel"), Label).Text, Integer)
                CreateCopy(reportJobId)
                Response.Redirect("Default.aspx")
            Case "delete"
                Dim reportJobId As Integer = CType(CType(e.Item.FindControl("IdLabel"), Label).Text, Integer)
                RemotingClient.GetReportingServiceAgent().ReportJobs_Remove(reportJobId)
                Response.Redirect("Default.aspx")
            Case "run"
                Dim reportJobId As Integer = CType(CType(e.Item.FindControl("IdLabel"), Label).Text, Integer)
                RemotingClient.GetReportingServiceAgent().ReportJobs_RunNow(reportJobId)
                Response.Redirect("Default.aspx")
            Case "expandcollapse"
                Dim reportJobId As Integer = CType(CType(e.Item.FindControl("IdLabel"), Label).Text, Integer)
                ' Expand/Collapse current item
                Dim oExpanded As Object = Session("JobExpanded" & reportJobId)
                Dim btExpanded As Boolean = (oExpanded IsNot Nothing) AndAlso CBool(oExpanded)
                Session("JobExpanded" & reportJobId) = Not btExpanded
                Response.Redirect("Default.aspx")
            Case "sort"
                ' The column to sort by comes from the SortColumn attribute on the clicked link,
                ' not from the command argument.
                OnSortColumnClick(DirectCast(e.CommandSource, LinkButton).Attributes("SortColumn"))
                Response.Redirect("Default.aspx")

            Case "emaillastreport"
                Dim lastReportId As Integer = CType(CType(e.Item.FindControl("LastReportIdLabel"), Label).Text, Integer)
                ' Showing the prompt needs the item tree rebuilt, and the cached data is reused
                ' rather than calling the service. No redirect follows, so the prompt appears in
                ' this response.
                BindList(False)
                ' The clicked item's index locates the rebound item. This works because the same
                ' cached view and sort expression are bound again, giving the same order.
                Dim curListItem As DataListItem = ReportJobsDataList.Items(e.Item.ItemIndex)
                Dim recipientsPromptDiv As HtmlGenericControl = DirectCast(curListItem.FindControl("RecipientsPromptDiv"), HtmlGenericControl)
                recipientsPromptDiv.Visible = True
                recipientsPromptDiv.Style("z-index") = GetNextZIndex()
                FocusControl(curListItem.FindControl("RecipientsTxt"))
                ScrollIntoViewControl(recipientsPromptDiv)

            Case "cancelSendReportToEmail"
                Response.Redirect("Default.aspx")

            Case "confirmSendReportToEmail"
                ' Validators are checked first. If any fails, PageIsInvalid is called and nothing
                ' is sent.
                If Not Page.IsValid Then
                    PageIsInvalid("Current page contains invalid values in some form fields. Please correct them.")
                    Exit Sub
                End If
                Dim lastReportId As Integer = CType(CType(e.Item.FindControl("LastReportIdLabel"), Label).Text, Integer)
                Dim recipientsTxt As TextBox = DirectCast(e.Item.FindControl("RecipientsTxt"), TextBox)
                ' The recipients text is passed trimmed but otherwise unparsed; splitting it into
                ' addresses is up to SendReport.
                RemotingClient.GetReportingServiceAgent().SendReport(lastReportId, recipientsTxt.Text.Trim())
                Response.Redirect("Default.aspx")
        End Select
    End Sub

    ''' <summary>
    ''' Runs once per outer item during BindList's DataBind. Header, footer and separator items
    ''' carry none of these controls and are skipped.
    ''' </summary>
    Private Sub ReportJobsDataList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles ReportJobsDataList.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim viewLastReportImg As HtmlImage = DirectCast(e.Item.FindControl("ViewLastReportImg"), HtmlImage)
            Dim emailLastReportImg As HtmlImage = DirectCast(e.Item.FindControl("EmailLastReportImg"), HtmlImage)
            Dim viewLastReportLink As HyperLink = DirectCast(e.Item.FindControl("ViewLastReportLink"), HyperLink)
            Dim lastReportStatusLabel As Label = DirectCast(e.Item.FindControl("LastReportStatusLabel"), Label)
            ' An empty status label means the job has no last report. View and email are offered
            ' only when the last report's status is Succeeded, so running or failed last reports
            ' disable them too.
            Dim lastReportExists As Boolean = Not (lastReportStatusLabel.Text = "") AndAlso CInt(lastReportStatusLabel.Text) = CInt(ReportStatus.Succeeded)
            If Not lastReportExists Then
                Dim EmailLastReportBtn As LinkButton = DirectCast(e.Item.FindControl("EmailLastReportBtn"), LinkButton)
                viewLastReportLink.Enabled = False
                ' Both the older filter style and the standard opacity property are set, so the
                ' image dims to 40% in either kind of browser.
                viewLastReportImg.Style.Add("filter", "alpha(opacity=40)")
                viewLastReportImg.Style.Add("opacity", ".40")
                EmailLastReportBtn.Enabled = False
                emailLastReportImg.Style.Add("filter", "alpha(opacity=40)")
                emailLastReportImg.Style.Add("opacity", ".40")
            Else
                For Each rowImg As HtmlImage In New HtmlImage() {viewLastReportImg, emailLastReportImg}
                    ' These hover scripts recolour the image's grandparent element and keep its
                    ' previous colour on the image itself so it can be restored.
                    rowImg.Attributes.Add("onmouseover", "this.oldbgcolor=this.parentNode.parentNode.style.backgroundColor;this.parentNode.parentNode.style.backgroundColor='#d8e91b';")
                    rowImg.Attributes.Add("onmouseout", "this.parentNode.parentNode.style.backgroundColor=this.oldbgcolor;")
                Next
            End If

            For Each rowImg As HtmlImage In New HtmlImage() {DirectCast(e.Item.FindControl("PropertiesImg"), HtmlImage), DirectCast(e.Item.FindControl("RunImg"), HtmlImage), DirectCast(e.Item.FindControl("CreateCopyImg"), HtmlImage), DirectCast(e.Item.FindControl("DeleteImg"), HtmlImage)}
                rowImg.Attributes.Add("onmouseover", "this.oldbgcolor=this.parentNode.parentNode.style.backgroundColor;this.parentNode.parentNode.style.backgroundColor='#d8e91b';")
                rowImg.Attributes.Add("onmouseout", "this.parentNode.parentNode.style.backgroundColor=this.oldbgcolor;")
            Next

            Dim lastReportIdLabel As Label = DirectCast(e.Item.FindControl("LastReportIdLabel"), Label)
            If lastReportIdLabel.Text <> "" Then
                ' The link target is set whenever a last report id exists, even when the link was
                ' disabled above because of a non-succeeded status.
                viewLastReportLink.NavigateUrl = "ViewReport.aspx?ReportId=" & CInt(lastReportIdLabel.Text)
            End If

            If Not lastReportStatusLabel.Text = "" Then
                Dim statusCell As TableCell = DirectCast(e.Item.FindControl("StatusCell"), TableCell)
                ' The label holds the status as the integer BindList wrote, and each of the three
                ' known statuses gets its own background icon.
                Select Case CType(lastReportStatusLabel.Text, Integer)
                    Case ReportStatus.Running
                        statusCell.Style("background-image") = "url(img/status-running.gif)"
                    Case ReportStatus.Succeeded
                        statusCell.Style("background-image") = "url(img/status-succeeded.gif)"
                    Case ReportStatus.Failed
                        statusCell.Style("background-image") = "url(img/status-failed.gif)"
                End Select
            End If

            Dim reportJobId As Integer = CType(CType(e.Item.FindControl("IdLabel"), Label).Text, Integer)
            Dim ReportsListTR As TableRow = CType(e.Item.FindControl("ReportsListTR"), TableRow)

            ' Check out whether reportjob has been expanded or not
            Dim oExpanded As Object = Session("JobExpanded" & reportJobId)
            ' Reads the same per-job flag that the expandcollapse command toggles.
            Dim btExpanded As Boolean = oExpanded IsNot Nothing AndAlso CBool(oExpanded)

            Dim expandCollapseImg As HtmlImage = DirectCast(e.Item.FindControl("ExpandCollapseImg"), HtmlImage)
            If btExpanded Then
                expandCollapseImg.Src = "img/listexpanded.gif"
                expandCollapseImg.Attributes("title") = "Hide list of generated reports"

                ReportsListTR.Visible = True
            Else
                expandCollapseImg.Src = "img/listcollapsed.gif"
                expandCollapseImg.Attributes("title") = "Show list of generated reports"

                ReportsListTR.Visible = False
            End If

            ' Only expanded jobs get a nested list. It is built from the reports field, which
            ' BindList filled before binding, so collapsed jobs cost no extra work.
            If ReportsListTR.Visible Then
                ' Handle load of reports list
                Dim ReportsDatalist As DataList = DirectCast(e.Item.FindControl("ReportsDatalist"), DataList)

                ' Create data table
                Dim reportsTable As New DataTable()
                reportsTable.Columns.Add(New DataColumn("ReportId", GetType(Integer)))
                reportsTable.Columns.Add(New DataColumn("PeriodFrom", GetType(DateTime)))
                reportsTable.Columns.Add(New DataColumn("PeriodTo", GetType(DateTime)))
                reportsTable.Columns.Add(New DataColumn("RunTypeText", GetType(String)))
                reportsTable.Columns.Add(New DataColumn("ReportPeriodText", GetType(String)))
                reportsTable.Columns.Add(New DataColumn("GenerationStarted", GetType(DateTime)))
                reportsTable.Columns.Add(New DataColumn("GenerationFinished", GetType(DateTime)))
                reportsTable.Columns.Add(New DataColumn("Status", GetType(Integer)))
                reportsTable.Columns.Add(New DataColumn("StatusText", GetType(String)))

                ' Every report is scanned for each expanded job and matched on ReportJobId.
                For Each curReport As Report In reports
                    If curReport.ReportJobId = reportJobId Then
                        Dim newReportRow As DataRow = reportsTable.NewRow()
                        newReportRow("ReportId") = curReport.ReportId
                        newReportRow("PeriodFrom") = curReport.PeriodFrom
                        newReportRow("PeriodTo") = curReport.PeriodTo
                        ' As with static job periods, the display end is one day before the stored
                        ' PeriodTo.
                        newReportRow("ReportPeriodText") = curReport.PeriodFrom.ToShortDateString() & " - " & curReport.PeriodTo.AddDays(-1).ToShortDateString()
                        If curReport.ScheduledRun Then
                            newReportRow("RunTypeText") = "Scheduled"
                        Else
                            newReportRow("RunTypeText") = "Manual"
                        End If
                        newReportRow("GenerationStarted") = curReport.GenerationStarted
                        ' A finish time equal to the default DateTime leaves the cell DBNull.
                        If curReport.GenerationFinished <> Nothing Then
                            newReportRow("GenerationFinished") = curReport.GenerationFinished
                        End If
                        newReportRow("Status") = CInt(curReport.Status)
                        Dim statusText As String = curReport.Status.ToString()
                        ' A non-empty error message is appended after the status name, producing
                        ' text such as "Failed. " followed by the message.
                        If curReport.GenerationErrorMsg <> "" Then
                            statusText &= ". " & curReport.GenerationErrorMsg
                        End If
                        newReportRow("StatusText") = statusText
                        reportsTable.Rows.Add(newReportRow)
                    End If
                Next

                Dim reportsView As New DataView(reportsTable)
                ' Sort with newer reports first
                reportsView.Sort = "ReportId DESC"

                ' Bind the reports to the datalist
                ReportsDatalist.DataSource = reportsView
                ReportsDatalist.DataBind()

                ' As with the outer list, the empty-state row is looked up under the nested list's
                ' first child control.
                If ReportsDatalist.Items.Count = 0 Then
                    ' insert "No items were found..." message if no items were found
                    Dim parentControl As Control = ReportsDatalist.Controls(0).Controls(0)
                    parentControl.FindControl("NoReportItemsRow").Visible = True
                End If

                ' Add event handlers for report items
                For i As Integer = 0 To ReportsDatalist.Items.Count - 1
                    If ReportsDatalist.Items(i).ItemType = ListItemType.Item OrElse ReportsDatalist.Items(i).ItemType = ListItemType.AlternatingItem Then

                        Dim statusLabel As Label = DirectCast(ReportsDatalist.Items(i).FindControl("StatusLabel"), Label)
                        Dim curRow As TableRow = DirectCast(ReportsDatalist.Items(i).FindControl("ReportItemRow"), TableRow)

                        Dim reportViewLink As HyperLink = DirectCast(ReportsDatalist.Items(i).FindControl("ReportViewLink"), HyperLink)
                        Dim reportEmailBtn As LinkButton = DirectCast(ReportsDatalist.Items(i).FindControl("ReportEmailBtn"), LinkButton)
                        Dim reportRunBtn As LinkButton = DirectCast(ReportsDatalist.Items(i).FindControl("ReportRunBtn"), LinkButton)
                        Dim reportStopBtn As LinkButton = DirectCast(ReportsDatalist.Items(i).FindControl("ReportStopBtn"), LinkButton)
                        Dim reportDeleteBtn As LinkButton = DirectCast(ReportsDatalist.Items(i).FindControl("ReportDeleteBtn"), LinkButton)

                        Dim reportViewImg As HtmlImage = DirectCast(ReportsDatalist.Items(i).FindControl("ReportViewImg"), HtmlImage)
                        Dim reportEmailImg As HtmlImage = DirectCast(ReportsDatalist.Items(i).FindControl("ReportEmailImg"), HtmlImage)
                        Dim reportRunImg As HtmlImage = DirectCast(ReportsDatalist.Items(i).FindControl("ReportRunImg"), HtmlImage)
                        Dim reportStopImg As HtmlImage = DirectCast(ReportsDatalist.Items(i).FindControl("ReportStopImg"), HtmlImage)
                        Dim ReportDeleteImg As HtmlImage = DirectCast(ReportsDatalist.Items(i).FindControl("ReportDeleteImg"), HtmlImage)

                        ' Only succeeded reports get a clickable row. Clicking a plain cell clicks
                        ' the row's ReportViewLink on the client, so the row opens the report.
                        If CType(statusLabel.Text, Integer) = CType(ReportStatus.Succeeded, Integer) Then
                            ' define onclick event for row so that users can click everywhere on the row
                            curRow.Attributes.Add("onmouseover", "javascript:if ((event.target || event.srcElement).tagName.toUpperCase() != 'TD') {} else { this.style.cursor='pointer'; } this.style.exbackgroundColor=this.style.backgroundColor;this.style.backgroundColor='#ffffdd';")
                            curRow.Attributes.Add("onmouseout", "javascript:if ((event.target || event.srcElement).tagName.toUpperCase() != 'TD') {} else { this.style.cursor='default'; } this.style.backgroundColor=this.style.exbackgroundColor;")
                            curRow.Attributes.Add("onclick", "javascript:if ((event.target || event.srcElement).tagName.toUpperCase() != 'TD') return;document.getElementById('" & reportViewLink.ClientID & "').click();")
                        Else
                            curRow.Attributes.Add("onmouseover", "javascript:this.style.exbackgroundColor=this.style.backgroundColor;this.style.backgroundColor='#ffffdd';")
                            curRow.Attributes.Add("onmouseout", "javascript:this.style.backgroundColor=this.style.exbackgroundColor;")
                        End If

                        Dim firstCell As TableCell = DirectCast(ReportsDatalist.Items(i).FindControl("FirstCell"), TableCell)

                        ' Each status has a fixed set of usable actions: Running allows stop;
                        ' Succeeded allows view, email and delete; Failed allows run and delete.
                        ' Controls and images outside the chosen set are disabled or dimmed below.
                        Dim availControls() As WebControl = Nothing
                        Dim availImgs() As HtmlImage = Nothing
                        Select Case CType(statusLabel.Text, Integer)
                            Case ReportStatus.Running
                                firstCell.Style("background-image") = "url(img/report-running.gif)"
                                availControls = New LinkButton() {reportStopBtn}
                                availImgs = New HtmlImage() {reportStopImg}
                            Case ReportStatus.Succeeded
                                firstCell.Style("background-image") = "url(img/report-succeeded.gif)"
                                availControls = New WebControl() {reportViewLink, reportEmailBtn, reportDeleteBtn}
                                availImgs = New HtmlImage() {reportViewImg, reportEmailImg, ReportDeleteImg}
                            Case ReportStatus.Failed
                                firstCell.Style("background-image") = "url(img/report-failed.gif)"
                                availControls = New LinkButton() {reportRunBtn, reportDeleteBtn}
                                availImgs = New HtmlImage() {reportRunImg, ReportDeleteImg}
                        End Select

                        ' Disable controls that cannot be used for current report status
                        For Each Control As WebControl In New WebControl() {reportViewLink, reportEmailBtn, reportRunBtn, reportStopBtn, reportDeleteBtn}
                            ' IndexOf compares references, so a control stays enabled only if it
                            ' is the very instance placed in availControls.
                            If Array.IndexOf(availControls, Control) = -1 Then
                                Control.Enabled = False
                            End If
                        Next

                        ' Gray out images for disabled controls
                        For Each Img As HtmlImage In New HtmlImage() {reportViewImg, reportEmailImg, reportRunImg, reportStopImg, ReportDeleteImg}
                            ' Usable actions get the hover highlight, and the rest are dimmed to
                            ' 40% the same way as at job level.
                            If Array.IndexOf(availImgs, Img) <> -1 Then
                                Img.Attributes.Add("onmouseover", "this.oldbgcolor=this.parentNode.parentNode.style.backgroundColor;this.parentNode.parentNode.style.backgroundColor='#e9e71b';")
                                Img.Attributes.Add("onmouseout", "this.parentNode.parentNode.style.backgroundColor=this.oldbgcolor;")
                            Else
                                Img.Style.Add("filter", "alpha(opacity=40)")
                                Img.Style.Add("opacity", ".40")
                            End If
                        Next

                        ' Every report's view URL is set here, including reports whose view link
                        ' was disabled above.
                        Dim reportId As Integer = CType(CType(ReportsDatalist.Items(i).FindControl("ReportIdLabel"), Label).Text, Integer)
                        reportViewLink.NavigateUrl = "ViewReport.aspx?ReportId=" & reportId
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause; Page_Load attaches it to each visible nested list on postback. Action
    ''' commands redirect to Default.aspx for a fresh load, just as the job-level handler does.
    ''' </summary>
    Private Sub ReportsDataList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs)
        ' For reloaded reports
        Select Case e.CommandName
            Case "run"
                Dim reportId As Integer = CType(CType(e.Item.FindControl("ReportIdLabel"), Label).Text, Integer)
                RemotingClient.GetReportingServiceAgent().Reports_ReRun(reportId)
                Response.Redirect("Default.aspx")
            Case "stop"
                Dim reportId As Integer = CType(CType(e.Item.FindControl("ReportIdLabel"), Label).Text, Integer)
                RemotingClient.GetReportingServiceAgent().Reports_Stop(reportId)
                Response.Redirect("Default.aspx")
            Case "delete"
                Dim reportId As Integer = CType(CType(e.Item.FindControl("ReportIdLabel"), Label).Text, Integer)
                RemotingClient.GetReportingServiceAgent().Reports_Remove(reportId)
                Response.Redirect("Default.aspx")
            Case "emailreport"
                Dim reportId As Integer = CType(CType(e.Item.FindControl("ReportIdLabel"), Label).Text, Integer)

                ' Save current report job index
                Dim reportJobReportsDataList As DataList = CType(e.Item.NamingContainer, DataList)
                ' The clicked report item sits inside a nested DataList, and that list's naming
                ' container is the outer job item. The job's index is saved because BindList
                ' replaces the items of both lists.
                Dim jobListItem As DataListItem = CType(reportJobReportsDataList.NamingContainer, DataListItem)
                Dim jobIndex As Integer = jobListItem.ItemIndex

                ' Rebinding from the cache rebuilds every job, plus the nested lists of jobs whose
                ' flag is still set. The saved job index and the report item's index then lead to
                ' the rebound controls.
                BindList(False)
                ' Get the job from the list again
                Dim reboundJobListItem As DataListItem = ReportJobsDataList.Items(jobIndex)
                Dim reboundReportJobReportsDataList As DataList = DirectCast(reboundJobListItem.FindControl("ReportsDatalist"), DataList)
                Dim curListItem As DataListItem = reboundReportJobReportsDataList.Items(e.Item.ItemIndex)
                Dim recipientsPromptDiv2 As HtmlGenericControl = DirectCast(curListItem.FindControl("RecipientsPromptDiv2"), HtmlGenericControl)
                recipientsPromptDiv2.Visible = True
                recipientsPromptDiv2.Style("z-index") = GetNextZIndex()
                FocusControl(curListItem.FindControl("RecipientsTxt2"))
                ScrollIntoViewControl(recipientsPromptDiv2)

            Case "cancelSendReportToEmail"
                Response.Redirect("Default.aspx")

            Case "confirmSendReportToEmail"
                ' Validation works as in the job-level confirm: on failure PageIsInvalid is called
                ' and no report is sent.
                If Not Page.IsValid Then
                    PageIsInvalid("Current page contains invalid values in some form fields. Please correct them.")
                    Exit Sub
                End If
                Dim reportId As Integer = CType(CType(e.Item.FindControl("ReportIdLabel"), Label).Text, Integer)
                Dim recipientsTxt As TextBox = DirectCast(e.Item.FindControl("RecipientsTxt2"), TextBox)
                ' The report id and trimmed recipients text are read from the posted item itself,
                ' not from a rebound one.
                RemotingClient.GetReportingServiceAgent().SendReport(reportId, recipientsTxt.Text.Trim())
                Response.Redirect("Default.aspx")
        End Select
    End Sub

    ''' <summary>
    ''' Runs after all command handlers, so it sees whichever recipients prompt a handler made
    ''' visible in this request. That covers both the job level and the nested lists of expanded
    ''' jobs, and each visible prompt's text box and confirm button go to HandleClientEnter.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        For Each listItem As DataListItem In ReportJobsDataList.Items
            If listItem.ItemType = ListItemType.Item OrElse listItem.ItemType = ListItemType.AlternatingItem Then
                Dim RecipientsPromptDiv As HtmlGenericControl = DirectCast(listItem.FindControl("RecipientsPromptDiv"), HtmlGenericControl)
                If RecipientsPromptDiv.Visible Then
                    Dim confirmSendReportToEmailBtn As LinkButton = DirectCast(listItem.FindControl("ConfirmSendReportToEmailBtn"), LinkButton)
                    HandleClientEnter(listItem.FindControl("RecipientsTxt"), confirmSendReportToEmailBtn)
                End If

                Dim reportsListTR As TableRow = DirectCast(listItem.FindControl("ReportsListTR"), TableRow)
                ' Nested report items exist only for expanded jobs, so collapsed ones are not
                ' searched.
                If reportsListTR.Visible Then
                    Dim reportsDatalist As DataList = DirectCast(listItem.FindControl("ReportsDatalist"), DataList)
                    For Each reportItem As DataListItem In reportsDatalist.Items
                        If reportItem.ItemType = ListItemType.Item OrElse reportItem.ItemType = ListItemType.AlternatingItem Then

                            Dim recipientsPromptDiv2 As HtmlGenericControl = DirectCast(reportItem.FindControl("RecipientsPromptDiv2"), HtmlGenericControl)
                            If recipientsPromptDiv2.Visible Then
                                Dim confirmSendReportToEmailBtn2 As LinkButton = DirectCast(reportItem.FindControl("ConfirmSendReportToEmailBtn2"), LinkButton)
                                HandleClientEnter(reportItem.FindControl("RecipientsTxt2"), confirmSendReportToEmailBtn2)
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

#End Region

End Class
