' Edits a single report job: on the first request the page fills its lists with enum values, then
' either puts default values into the form or loads an existing job from the reporting service
' agent and copies its fields into the controls. The change handlers turn dependent controls and
' their validators on or off, and UpdateSortControls rebuilds the sort list from the checked
' measures and the grouping. Custom validators check dates, times, period order, the estimated
' number of result rows and the next run time. SaveBtn_Click copies the controls into a new
' ReportJob and saves it. ViewState carries the edited id and the job's original schedule across
' postbacks.
Imports System.Web.UI.WebControls

Public Class ReportJobProperties
    Inherits MyBasePage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs InitializeComponent when the page initializes; that method has an empty body here, so
    ''' this step sets nothing up.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs only on the first request. On postbacks the list items, selections and enabled states
    ''' come back from view state. The lists are filled before the query string is handled because
    ''' the edit branch sets SelectedValue and calls FindByValue, and both need the items to be
    ''' present already.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            'init controls
            DynamicPeriodLengthUnitDDL.Items.Add(New ListItem("day(s)", CInt(TimeUnitEnum.Day)))
            DynamicPeriodLengthUnitDDL.Items.Add(New ListItem("week(s)", CInt(TimeUnitEnum.Week)))
            DynamicPeriodLengthUnitDDL.Items.Add(New ListItem("month(s)", CInt(TimeUnitEnum.Month)))

            ' These values are bit numbers in ReportJob.WantedData. The loops in the edit branch
            ' and in SaveBtn_Click look up every number from 0 to WantedDataBitNumbers.LastItem,
            ' so each number in that range needs an item here.
            IncludedDataCBL.Items.Add(New ListItem("General traffic IN", CInt(WantedDataBitNumbers.GeneralTrafficIn)))
            IncludedDataCBL.Items.Add(New ListItem("General traffic OUT", CInt(WantedDataBitNumbers.GeneralTrafficOut)))
            IncludedDataCBL.Items.Add(New ListItem("General traffic TOTAL", CInt(WantedDataBitNumbers.GeneralTrafficTotal)))
            IncludedDataCBL.Items.Add(New ListItem("Quota traffic IN", CInt(WantedDataBitNumbers.QuotaTrafficIn)))
            IncludedDataCBL.Items.Add(New ListItem("Quota traffic OUT", CInt(WantedDataBitNumbers.QuotaTrafficOut)))
            IncludedDataCBL.Items.Add(New ListItem("Quota traffic TOTAL", CInt(WantedDataBitNumbers.QuotaTrafficTotal)))
            IncludedDataCBL.Items.Add(New ListItem("Non-quota traffic IN", CInt(WantedDataBitNumbers.NonQuotaTrafficIn)))
            IncludedDataCBL.Items.Add(New ListItem("Non-quota traffic OUT", CInt(WantedDataBitNumbers.NonQuotaTrafficOut)))
            IncludedDataCBL.Items.Add(New ListItem("Non-quota traffic TOTAL", CInt(WantedDataBitNumbers.NonQuotaTrafficTotal)))
            IncludedDataCBL.Items.Add(New ListItem("Cache traffic IN", CInt(WantedDataBitNumbers.CacheTrafficIn)))
            IncludedDataCBL.Items.Add(New ListItem("Non-cache traffic IN", CInt(WantedDataBitNumbers.NonCacheTrafficIn)))

            ' Other methods compare these values with GroupingFieldEnum.Hour, so the values from
            ' Hour upward count as time groupings. UpdateSortControls also reuses these values,
            ' negated, as sort keys.
            GroupByDDL.Items.Add(New ListItem("Client IP", CInt(GroupingFieldEnum.ClientIP)))
            GroupByDDL.Items.Add(New ListItem("User name", CInt(GroupingFieldEnum.ClientUserName)))
            GroupByDDL.Items.Add(New ListItem("Client IP and user name", CInt(GroupingFieldEnum.ClientIP_ClientUserName)))
            GroupByDDL.Items.Add(New ListItem("Shaping rule", CInt(GroupingFieldEnum.ShapingRule)))
            GroupByDDL.Items.Add(New ListItem("Quota rule", CInt(GroupingFieldEnum.QuotaRule)))
            GroupByDDL.Items.Add(New ListItem("Hour", CInt(GroupingFieldEnum.Hour)))
            GroupByDDL.Items.Add(New ListItem("Day", CInt(GroupingFieldEnum.Day)))
            GroupByDDL.Items.Add(New ListItem("Week", CInt(GroupingFieldEnum.Week)))
            GroupByDDL.Items.Add(New ListItem("Month", CInt(GroupingFieldEnum.Month)))
            GroupByDDL.Items.Add(New ListItem("Year", CInt(GroupingFieldEnum.Year)))
            GroupByDDL.Items.Add(New ListItem("Hour of day", CInt(GroupingFieldEnum.DaytimeHour)))
            GroupByDDL.Items.Add(New ListItem("Day of week", CInt(GroupingFieldEnum.WeekDay)))
            GroupByDDL.Items.Add(New ListItem("Day of month", CInt(GroupingFieldEnum.MonthDay)))
            GroupByDDL.Items.Add(New ListItem("Month of year", CInt(GroupingFieldEnum.YearMonth)))

            AutoGeneratePeriodLengthUnitDDL.Items.Add(New ListItem("day(s)", CInt(TimeUnitEnum.Day)))
            AutoGeneratePeriodLengthUnitDDL.Items.Add(New ListItem("week(s)", CInt(TimeUnitEnum.Week)))
            AutoGeneratePeriodLengthUnitDDL.Items.Add(New ListItem("month(s)", CInt(TimeUnitEnum.Month)))

            ' The id must be "new" or a number. A missing id compares unequal to "new" and is not
            ' numeric, so it ends in the "Incorrect parameter." exception.
            Dim SEditId As String = Request.QueryString("id")
            Select Case SEditId
                Case "new"
                    'create new report job

                    'check permission (use non-effective function just to do the check)
                    RemotingClient.GetReportingServiceAgent().CheckAccess()

                    'init the form with default values
                    StaticPeriodFromTxt.Text = Now.ToShortDateString
                    ' For a new job both static dates default to today. Because SaveBtn_Click
                    ' makes the To date exclusive, this default covers exactly one day.
                    StaticPeriodToTxt.Text = Now.ToShortDateString
                    AutoGenerateNextRunDateTxt.Text = Now.ToShortDateString
                    ' The next run time defaults to one hour after the current time. It is written
                    ' in the short time pattern that the "t" parsing in the validators and in Save
                    ' expects.
                    AutoGenerateNextRunTimeTxt.Text = Now.AddHours(1).ToShortTimeString
                    MaximumStoredReportsTxt.Text = "10"
                Case Else
                    If IsNumeric(SEditId) Then
                        'edit existing report job
                        ViewState("EditId") = CInt(SEditId)

                        'load the report job properties
                        Dim ReportJob As ReportJob = RemotingClient.GetReportingServiceAgent().ReportJobs_GetOne(CInt(SEditId))
                        ' If the service returns no job for the id, page processing stops with
                        ' this exception.
                        If ReportJob Is Nothing Then Throw New MyException("Report Job not found.")

                        'precache controls data
                        ReportJobNameTxt.Text = ReportJob.Name
                        Select Case ReportJob.PeriodType
                            Case PeriodTypeEnum.StaticPeriod
                                PeriodStaticRB.Checked = True
                                PeriodDynamicRB.Checked = False
                                StaticPeriodFromTxt.Text = ReportJob.StaticPeriodFrom.ToShortDateString
                                'HACK: Remark the To date -1 day so the code, which
                                'unshifts it saves it, works IMAO
                                StaticPeriodToTxt.Text = ReportJob.StaticPeriodTo.AddDays(-1).ToShortDateString
                            Case PeriodTypeEnum.DynamicPeriod
                                PeriodStaticRB.Checked = False
                                PeriodDynamicRB.Checked = True
                                DynamicPeriodLengthTxt.Text = CStr(ReportJob.DynamicPeriodDuration)
                                ' The unit list holds TimeUnitEnum integers as text, so the stored
                                ' unit is converted the same way before it is selected.
                                DynamicPeriodLengthUnitDDL.SelectedValue = CStr(CInt(ReportJob.DynamicPeriodTimeUnit))
                                ' A dynamic job still gets valid static dates, so switching to a
                                ' static period later starts from today instead of empty fields.
                                StaticPeriodFromTxt.Text = Now.ToShortDateString
                                StaticPeriodToTxt.Text = Now.ToShortDateString
                        End Select
                        ' No CheckedChanged event fires on the first load, so the handler is
                        ' called directly to set the enabled state for the period type that was
                        ' loaded.
                        PeriodRB_CheckedChanged(Nothing, Nothing)

                        ' WantedData is a bit mask where bit i stands for the checkbox with value
                        ' i. WantedDataBitNumbers.LastItem must not be above the highest value added
                        ' above, or FindByValue finds no item. This loop must run before
                        ' GroupingRB_CheckedChanged, which builds the sort list from the checked
                        ' measures.
                        For i As Integer = 0 To WantedDataBitNumbers.LastItem
                            IncludedDataCBL.Items.FindByValue(i.ToString).Selected = _
                                Utils.IsBitSetInLong(ReportJob.WantedData, i)
                        Next

                        ' GroupingFieldEnum.None is shown through the No-grouping radio button,
                        ' and any other value selects that entry in GroupByDDL.
                        If ReportJob.GroupingField = GroupingFieldEnum.None Then
                            NoGroupingRB.Checked = True
                            GroupByRB.Checked = False
                        Else
                            NoGroupingRB.Checked = False
                            GroupByRB.Checked = True
                            GroupByDDL.SelectedValue = CInt(ReportJob.GroupingField).ToString
                        End If
                        ' Rebuilds the sort list from the checked measures and the grouping. It
                        ' also sets whether the result limit and the graphs checkbox are
                        ' available, which is why the sort value is restored only after this call.
                        GroupingRB_CheckedChanged(Nothing, Nothing)

                        IncludeGraphsCB.Checked = ReportJob.IncludeGraphs

                        ' Integer.MinValue means the job has no sorting, and SaveBtn_Click writes
                        ' it when sorting is disabled. The stored value must be one of the items
                        ' just built, because ListControl.SelectedValue throws for a value that is
                        ' not in the list.
                        If ReportJob.SortingField <> Integer.MinValue Then
                            SortResultsByDDL.SelectedValue = ReportJob.SortingField.ToString
                        End If

                        ' A limit of 0 means no limit, so the checkbox and the text box are filled
                        ' only for a non-zero limit.
                        LimitNumberOfResultsCB.Checked = ReportJob.ResultEntriesLimit <> 0
                        If ReportJob.ResultEntriesLimit <> 0 Then MaximumResultsTxt.Text = ReportJob.ResultEntriesLimit.ToString
                        ' Called again because the limit depends on the sort selection. The
                        ' earlier call in GroupingRB_CheckedChanged ran before the stored sort
                        ' value had been selected.
                        UpdateMaxResultsControls()

                        If ReportJob.AutoGenerate Then
                            ManualGenerationRB.Checked = False
                            AutoGenerationRB.Checked = True

                            AutoGenerateNextRunDateTxt.Text = ReportJob.NextPlannedGenerationDateTime.ToShortDateString
                            AutoGenerateNextRunTimeTxt.Text = ReportJob.NextPlannedGenerationDateTime.ToShortTimeString
                            ' The loaded schedule is kept so that NextRunDateCV and SaveBtn_Click
                            ' can tell whether the user changed it. These keys are set only for
                            ' jobs that generate automatically.
                            ViewState("NextPlannedGenerationDateTime") = ReportJob.NextPlannedGenerationDateTime
                            ViewState("AutoGeneratePeriodDuration") = ReportJob.AutoGeneratePeriodDuration
                            ViewState("AutoGeneratePeriodTimeUnit") = CType(ReportJob.AutoGeneratePeriodTimeUnit, Int32)

                            ' An AutoGeneratePeriodDuration of 0 means no generation period. In
                            ' that case the length and unit controls keep their defaults.
                            EnableAutoGeneratePeriodCB.Checked = ReportJob.AutoGeneratePeriodDuration <> 0
                            If ReportJob.AutoGeneratePeriodDuration <> 0 Then
                                AutoGeneratePeriodLengthTxt.Text = ReportJob.AutoGeneratePeriodDuration.ToString
                                AutoGeneratePeriodLengthUnitDDL.SelectedValue = CInt(ReportJob.AutoGeneratePeriodTimeUnit).ToString
                            End If
                        Else
                            ManualGenerationRB.Checked = True
                            AutoGenerationRB.Checked = False

                            ' A manual job gets the same next run defaults as a new job, so
                            ' switching to automatic generation starts with usable values.
                            AutoGenerateNextRunDateTxt.Text = Now.ToShortDateString
                            AutoGenerateNextRunTimeTxt.Text = Now.AddHours(1).ToShortTimeString
                        End If
                        ' Sets the enabled state of the schedule controls to match the loaded
                        ' generation type.
                        GenerationTypeRB_CheckedChanged(Nothing, Nothing)

                        MaximumStoredReportsTxt.Text = CStr(ReportJob.MaximumStoredReportsCount)

                        ' A Nothing address means reports are not emailed. SaveBtn_Click writes
                        ' Nothing again when the box is unchecked.
                        EmailReportCB.Checked = Not (ReportJob.SendReportsToEmail Is Nothing)
                        If Not (ReportJob.SendReportsToEmail Is Nothing) Then EmailReportToAddressesTxt.Text = ReportJob.SendReportsToEmail
                        EmailReportCB_CheckedChanged(Nothing, Nothing)
                    Else
                        'bad URL was entered
                        Throw New MyException("Incorrect parameter.")
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Validation runs on every request, including the first load and each postback from the update
    ''' handlers. This keeps the validator messages in line with the current values, not only after
    ''' Save is clicked.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Page.Validate()
    End Sub

#Region " UpdateControls "

    ''' <summary>
    ''' Each period section is enabled together with its validators. Disabled validators do not run,
    ''' so the fields of the period type that is not chosen are never checked. The calendar buttons
    ''' switch to a grayed image to match.
    ''' </summary>
    Private Sub PeriodRB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PeriodStaticRB.CheckedChanged, PeriodDynamicRB.CheckedChanged
        StaticPeriodFromLabel.Enabled = PeriodStaticRB.Checked
        StaticPeriodFromTxt.Enabled = PeriodStaticRB.Checked
        StaticPeriodFromRFV.Enabled = PeriodStaticRB.Checked
        StaticPeriodFromCV.Enabled = PeriodStaticRB.Checked
        SelectStaticPeriodFromDateBtn.Enabled = PeriodStaticRB.Checked
        StaticPeriodToLabel.Enabled = PeriodStaticRB.Checked
        StaticPeriodToTxt.Enabled = PeriodStaticRB.Checked
        StaticPeriodToRFV.Enabled = PeriodStaticRB.Checked
        StaticPeriodToCV.Enabled = PeriodStaticRB.Checked
        SelectStaticPeriodToDateBtn.Enabled = PeriodStaticRB.Checked
        StaticPeriodCV.Enabled = PeriodStaticRB.Checked
        StaticPeriodDescLabel.Enabled = PeriodStaticRB.Checked
        If PeriodStaticRB.Checked Then
            SelectStaticPeriodFromDateBtn.ImageUrl = "img/schedule.gif"
            SelectStaticPeriodToDateBtn.ImageUrl = "img/schedule.gif"
        Else
            SelectStaticPeriodFromDateBtn.ImageUrl = "img/schedule_grayed.gif"
            SelectStaticPeriodToDateBtn.ImageUrl = "img/schedule_grayed.gif"
        End If

        DynamicPeriodLastLabel.Enabled = PeriodDynamicRB.Checked
        DynamicPeriodLengthTxt.Enabled = PeriodDynamicRB.Checked
        DynamicPeriodLengthRFV.Enabled = PeriodDynamicRB.Checked
        DynamicPeriodLengthRV.Enabled = PeriodDynamicRB.Checked
        DynamicPeriodLengthUnitDDL.Enabled = PeriodDynamicRB.Checked
        DynamicPeriodDescLabel.Enabled = PeriodDynamicRB.Checked
    End Sub

    ''' <summary>
    ''' The result count estimate applies only when a grouping is chosen. The three updates run in
    ''' this order because UpdateMaxResultsControls reads the enabled state and selection that
    ''' UpdateSortControls has just set.
    ''' </summary>
    Private Sub GroupingRB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoGroupingRB.CheckedChanged, GroupByRB.CheckedChanged
        GroupByDDL.Enabled = GroupByRB.Checked
        ResultEntriesLimitCheckerCV.Enabled = GroupByDDL.Enabled

        UpdateSortControls()
        UpdateMaxResultsControls()
        UpdateIncludeGraphsCB()
    End Sub

    ''' <summary>
    ''' A different grouping can change the sort options, the limit and the graphs setting. These
    ''' are refreshed in the same order as in GroupingRB_CheckedChanged.
    ''' </summary>
    Private Sub GroupByDDL_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupByDDL.SelectedIndexChanged
        UpdateSortControls()
        UpdateMaxResultsControls()
        UpdateIncludeGraphsCB()
    End Sub

    ''' <summary>
    ''' For example, choosing Day as the grouping disables the checkbox. SaveBtn_Click then stores
    ''' IncludeGraphs as False even if the box is still checked.
    ''' </summary>
    Private Sub UpdateIncludeGraphsCB()
        ' Grouping values of Hour and above turn off graphs. This depends on the numeric order of
        ' GroupingFieldEnum.
        IncludeGraphsCB.Enabled = Not (GroupByRB.Checked AndAlso CInt(GroupByDDL.SelectedValue) >= GroupingFieldEnum.Hour)
    End Sub

    Private Sub UpdateMaxResultsControls()
        ' A result limit is offered only when grouping by a value below Hour and sorting by a
        ' measure. Sort values below 0 are grouping fields.
        LimitNumberOfResultsCB.Enabled = Not (GroupByRB.Checked = False OrElse _
            CInt(GroupByDDL.SelectedValue) >= GroupingFieldEnum.Hour OrElse _
            SortResultsByDDL.Enabled = False OrElse _
            CInt(SortResultsByDDL.SelectedValue) < 0)
        ' The limit text box and its validators are active only when the checkbox is both enabled
        ' and checked. This is also the condition under which SaveBtn_Click saves a limit.
        MaximumResultsTxt.Enabled = LimitNumberOfResultsCB.Enabled AndAlso LimitNumberOfResultsCB.Checked
        MaximumResultsRFV.Enabled = MaximumResultsTxt.Enabled
        MaximumResultsRV.Enabled = MaximumResultsTxt.Enabled
    End Sub

    Private Sub UpdateSortControls()
        ' Sorting is available only when a grouping is selected and its value is below Hour.
        Dim SortDisabled As Boolean = Not (Not NoGroupingRB.Checked AndAlso CInt(GroupByDDL.SelectedValue) < GroupingFieldEnum.Hour)
        SortResultsByLabel.Enabled = Not SortDisabled
        SortResultsByDDL.Enabled = Not SortDisabled
        If SortResultsByDDL.Enabled Then
            'fill the dropdown
            Dim SortResultsByDDLSelectedValue As String = SortResultsByDDL.SelectedValue
            SortResultsByDDL.Items.Clear()
            ' Each checked measure becomes a sort option with the same value as its bit number, in
            ' the order of the checkbox list.
            For Each Item As ListItem In IncludedDataCBL.Items
                If Item.Selected Then SortResultsByDDL.Items.Add(New ListItem(Item.Text, Item.Value))
            Next
            ' Grouping by client IP and user name offers both fields as separate sort keys. Any
            ' other grouping offers only the selected field. Each grouping key is stored as the
            ' negated value of its grouping field.
            If CInt(GroupByDDL.SelectedValue) = GroupingFieldEnum.ClientIP_ClientUserName Then
                SortResultsByDDL.Items.Add(New ListItem(GroupByDDL.Items.FindByValue(CInt(GroupingFieldEnum.ClientIP).ToString).Text, CInt(-GroupingFieldEnum.ClientIP).ToString))
                SortResultsByDDL.Items.Add(New ListItem(GroupByDDL.Items.FindByValue(CInt(GroupingFieldEnum.ClientUserName).ToString).Text, CInt(-GroupingFieldEnum.ClientUserName).ToString))
            Else
                SortResultsByDDL.Items.Add(New ListItem(GroupByDDL.SelectedItem.Text, (-CInt(GroupByDDL.SelectedValue)).ToString))
            End If
            Try
                SortResultsByDDL.SelectedValue = SortResultsByDDLSelectedValue
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checking or unchecking a measure changes which sort options are offered, so the sort list is
    ''' rebuilt.
    ''' </summary>
    Private Sub IncludedDataCBL_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles IncludedDataCBL.SelectedIndexChanged
        UpdateSortControls()
    End Sub

    Private Sub LimitNumberOfResultsCB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LimitNumberOfResultsCB.CheckedChanged
        UpdateMaxResultsControls()
    End Sub

    Private Sub SortResultsByDDL_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SortResultsByDDL.SelectedIndexChanged
        UpdateMaxResultsControls()
    End Sub

    ''' <summary>
    ''' Also handles the period checkbox. The period length controls need both automatic generation
    ''' and that checkbox, while the next run date and time need only automatic generation.
    ''' </summary>
    Private Sub GenerationTypeRB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ManualGenerationRB.CheckedChanged, AutoGenerationRB.CheckedChanged, EnableAutoGeneratePeriodCB.CheckedChanged
        AutoGenerateNextRunLabel.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunDateTxt.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunDateBtn.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunDateRFV.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunDateCV.Enabled = AutoGenerationRB.Checked
        If AutoGenerationRB.Checked Then
            AutoGenerateNextRunDateBtn.ImageUrl = "img/schedule.gif"
        Else
            AutoGenerateNextRunDateBtn.ImageUrl = "img/schedule_grayed.gif"
        End If
        AutoGenerateAtLabel.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunTimeTxt.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunTimeRFV.Enabled = AutoGenerationRB.Checked
        AutoGenerateNextRunTimeCV.Enabled = AutoGenerationRB.Checked
        NextRunDateCV.Enabled = AutoGenerationRB.Checked
        EnableAutoGeneratePeriodCB.Enabled = AutoGenerationRB.Checked
        AutoGeneratePeriodLengthTxt.Enabled = AutoGenerationRB.Checked AndAlso EnableAutoGeneratePeriodCB.Checked
        AutoGeneratePeriodLengthRFV.Enabled = AutoGeneratePeriodLengthTxt.Enabled
        AutoGeneratePeriodLengthRV.Enabled = AutoGeneratePeriodLengthTxt.Enabled
        AutoGeneratePeriodLengthUnitDDL.Enabled = AutoGenerationRB.Checked AndAlso EnableAutoGeneratePeriodCB.Checked
    End Sub

    Private Sub EmailReportCB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EmailReportCB.CheckedChanged
        EmailReportToAddressesTxt.Enabled = EmailReportCB.Checked
    End Sub
#End Region

#Region " CustomValidator handlers "

    ''' <summary>
    ''' A SelectedIndex of -1 means no measure is checked, so at least one measure is required.
    ''' </summary>
    Private Sub IncludedDataCV_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles IncludedDataCV.ServerValidate
        args.IsValid = Not (IncludedDataCBL.SelectedIndex = -1)
    End Sub

    ''' <summary>
    ''' args.IsValid is set to False only when Date.Parse throws. Parsing uses the current culture,
    ''' the same as the Date.Parse calls in SaveBtn_Click.
    ''' </summary>
    Private Sub DateField_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles StaticPeriodFromCV.ServerValidate, StaticPeriodToCV.ServerValidate, AutoGenerateNextRunDateCV.ServerValidate
        Try
            Date.Parse(args.Value)
        Catch ex As Exception
            args.IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' With a null provider, "t" is the current culture's short time pattern. This is the format
    ''' ToShortTimeString writes in Page_Load, so values the page writes can be parsed back.
    ''' </summary>
    Private Sub AutoGenerateNextRunTimeCV_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles AutoGenerateNextRunTimeCV.ServerValidate
        Try
            Date.ParseExact(args.Value, "t", Nothing)
        Catch ex As Exception
            args.IsValid = False
        End Try
    End Sub

    Private Sub StaticPeriodCV_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles StaticPeriodCV.ServerValidate
        Try
            ' Only From later than To fails. Equal dates are valid and cover one day. Unparsable
            ' dates are ignored here and left to the per-field validators.
            If Date.Parse(StaticPeriodFromTxt.Text) > Date.Parse(StaticPeriodToTxt.Text) Then args.IsValid = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ResultEntriesLimitCheckerCV_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles ResultEntriesLimitCheckerCV.ServerValidate
        ' Only Hour through Year reach the Select below, which throws for any other value. The
        ' count is capped at 1000 entries.
        If CInt(GroupByDDL.SelectedValue) >= GroupingFieldEnum.Hour AndAlso CInt(GroupByDDL.SelectedValue) <= GroupingFieldEnum.Year Then
            'time grouping is enabled; estimate resulting entries count
            Dim PeriodDaysCount As Integer = 0
            If PeriodStaticRB.Checked Then
                'staic period
                Try
                    'if static dates are entered incorrectly
                    PeriodDaysCount = Date.Parse(StaticPeriodToTxt.Text).AddDays(1).Subtract(Date.Parse(StaticPeriodFromTxt.Text)).Days
                Catch ex As Exception
                End Try
            ElseIf PeriodDynamicRB.Checked AndAlso IsNumeric(DynamicPeriodLengthTxt.Text) Then
                'dynamic period
                'convert to days
                Select Case CInt(DynamicPeriodLengthUnitDDL.SelectedValue)
                    Case TimeUnitEnum.Day
                        PeriodDaysCount = CInt(DynamicPeriodLengthTxt.Text)
                    Case TimeUnitEnum.Week
                        PeriodDaysCount = CInt(DynamicPeriodLengthTxt.Text) * 7
                    Case TimeUnitEnum.Month
                        ' A month counts as 31 days here, while the conversion back below uses 30.
                        ' A two-month dynamic period is therefore 62 days.
                        PeriodDaysCount = CInt(DynamicPeriodLengthTxt.Text) * 31
                    Case Else
                        Throw New MyException("Bad parameter.")
                End Select
            End If

            'convert days count to the units of grouping
            Dim PeriodUnitsCount As Integer
            Select Case CInt(GroupByDDL.SelectedValue)
                Case GroupingFieldEnum.Hour
                    'does not matter if static dates include odd hours
                    PeriodUnitsCount = PeriodDaysCount * 24
                Case GroupingFieldEnum.Day
                    PeriodUnitsCount = PeriodDaysCount
                Case GroupingFieldEnum.Week
                    ' CInt rounds to the nearest whole number, and the check then adds one if the
                    ' result fell short. Together they give the ceiling. For example, 10 days
                    ' gives 1.43, which rounds to 1, and 7 < 10 raises it to 2 weeks.
                    PeriodUnitsCount = CInt(PeriodDaysCount / 7)
                    If PeriodUnitsCount * 7 < PeriodDaysCount Then
                        PeriodUnitsCount = PeriodUnitsCount + 1
                    End If
                Case GroupingFieldEnum.Month
                    ' Uses the same ceiling rule with 30-day months. For example, 62 days gives
                    ' 2.07, which rounds to 2, and 60 < 62 raises it to 3 months.
                    PeriodUnitsCount = CInt(PeriodDaysCount / 30)
                    If PeriodUnitsCount * 30 < PeriodDaysCount Then
                        PeriodUnitsCount = PeriodUnitsCount + 1
                    End If
                Case GroupingFieldEnum.Year
                    ' Uses the same ceiling rule with 365-day years. For example, 400 days gives
                    ' 1.10, which rounds to 1, and 365 < 400 raises it to 2 years.
                    PeriodUnitsCount = CInt(PeriodDaysCount / 365)
                    If PeriodUnitsCount * 365 < PeriodDaysCount Then
                        PeriodUnitsCount = PeriodUnitsCount + 1
                    End If
                Case Else
                    Throw New MyException("Bad parameter.")
            End Select

            ' More than 1000 estimated rows fails validation.
            If PeriodUnitsCount > 1000 Then args.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' Combines the date field and the time field into one value and rejects it if it is in the
    ''' past. A parse or conversion failure anywhere ends in the empty Catch, which leaves the value
    ''' valid for the field validators to report.
    ''' </summary>
    Private Sub NextRunDateCV_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles NextRunDateCV.ServerValidate
        Try
            Dim D As Date = Date.Parse(AutoGenerateNextRunDateTxt.Text)
            Dim T As Date = Date.ParseExact(AutoGenerateNextRunTimeTxt.Text, "t", Nothing)
            Dim DT As New Date(D.Year, D.Month, D.Day, T.Hour, T.Minute, T.Second)
            'if this is edit mode, then check for past dates only if the
            'date/time is different from the old one's or period has been changed
            If Not (ViewState("NextPlannedGenerationDateTime") Is Nothing) Then
                ' The past-time check is skipped only when editing a job whose next run time,
                ' period on or off state, length and unit all equal the stored ones. This lets a
                ' job whose planned run has already passed be saved without changes.
                If Date.Compare(CType(ViewState("NextPlannedGenerationDateTime"), Date), DT) = 0 Then
                    ' Comparison binds tighter than Not, so this is True when the stored duration
                    ' being non-zero matches the period checkbox.
                    If Not (CInt(ViewState("AutoGeneratePeriodDuration")) = 0) = EnableAutoGeneratePeriodCB.Checked Then
                        If Not EnableAutoGeneratePeriodCB.Checked OrElse (CInt(ViewState("AutoGeneratePeriodDuration")) = CInt(AutoGeneratePeriodLengthTxt.Text) AndAlso _
                            CInt(ViewState("AutoGeneratePeriodTimeUnit")) = CInt(AutoGeneratePeriodLengthUnitDDL.SelectedValue)) Then
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' The combined value is compared with the server's current local time.
            If Date.Compare(DT, Now) < 0 Then args.IsValid = False
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " SaveBtn, CancelBtn "

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        Response.Redirect("Default.aspx")
    End Sub

    ''' <summary>
    ''' Page.IsValid reflects the validators that ran during this postback. If any of them failed,
    ''' nothing is saved and the page stays open.
    ''' </summary>
    Private Sub SaveBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveBtn.Click
        If Not Page.IsValid Then
            PageIsInvalid("Current page contains invalid values in some form fields. Please correct them.")
            Exit Sub
        End If

        'collect data from controls

        'save
        Dim ReportJob As New ReportJob
        Dim SkipChangingNextPlannedGenerationDateTime As Boolean = False  'will be set to True if the Next Run Date and Time and
                                                                          'Period Length/Unit hasn't changed. In this case the stored
                                                                          'next run date and time is kept

        ReportJob.Name = ReportJobNameTxt.Text

        If PeriodStaticRB.Checked Then
            ReportJob.PeriodType = PeriodTypeEnum.StaticPeriod
            ' DateOnly removes the time part, and one day is added to To so the stored range ends
            ' exclusively. For example, 1 March to 1 March is stored as 1 March to 2 March.
            ReportJob.StaticPeriodFrom = Utils.DateOnly(Date.Parse(StaticPeriodFromTxt.Text))
            ReportJob.StaticPeriodTo = Utils.DateOnly(Date.Parse(StaticPeriodToTxt.Text)).AddDays(1)
        Else
            ReportJob.PeriodType = PeriodTypeEnum.DynamicPeriod
            ' Only the fields of the chosen period type are set. The others keep the values a new
            ' ReportJob starts with.
            ReportJob.DynamicPeriodDuration = CInt(DynamicPeriodLengthTxt.Text)
            ReportJob.DynamicPeriodTimeUnit = CType(CInt(DynamicPeriodLengthUnitDDL.SelectedValue), TimeUnitEnum)
        End If

        'ya-ya know it is just convoluted stuff, but I'm too lazy to replace it now
        'with something more straightforward... also you can enjoy the idea of dropping
        'dropdowns (with values from an enumerator) and using a "for" loop instead
        ReportJob.WantedData = 0
        ' One bit is set for each checked measure. For example, checking the items with values 0
        ' and 2 sets bits 0 and 2.
        For i As Integer = 0 To WantedDataBitNumbers.LastItem
            If IncludedDataCBL.Items.FindByValue(i.ToString).Selected Then
                Utils.SetBitInLong(ReportJob.WantedData, i)
            End If
        Next

        If GroupByRB.Checked Then
            ReportJob.GroupingField = CType(CInt(GroupByDDL.SelectedValue), GroupingFieldEnum)
        Else
            ReportJob.GroupingField = GroupingFieldEnum.None
        End If

        ' A checked graphs box is stored only while it is enabled. A time grouping disables it,
        ' and the job then saves False.
        ReportJob.IncludeGraphs = IncludeGraphsCB.Enabled AndAlso IncludeGraphsCB.Checked

        If SortResultsByDDL.Enabled Then
            ReportJob.SortingField = CInt(SortResultsByDDL.SelectedValue)
        Else
            ReportJob.SortingField = Integer.MinValue 'if sort is hidden, do not save any sorting
        End If

        ' MaximumResultsTxt is enabled only when the limit checkbox is both enabled and checked,
        ' so a hidden or unchecked limit is saved as 0.
        If LimitNumberOfResultsCB.Checked AndAlso MaximumResultsTxt.Enabled Then
            ReportJob.ResultEntriesLimit = CInt(MaximumResultsTxt.Text)
        Else
            ReportJob.ResultEntriesLimit = 0
        End If

        ' For a manual job, none of the schedule fields are assigned, and they keep the new
        ' ReportJob's starting values.
        ReportJob.AutoGenerate = AutoGenerationRB.Checked
        If AutoGenerationRB.Checked Then
            Dim D As Date = Date.Parse(AutoGenerateNextRunDateTxt.Text)
            Dim T As Date = Date.ParseExact(AutoGenerateNextRunTimeTxt.Text, "t", Nothing)
            Dim DT As New Date(D.Year, D.Month, D.Day, T.Hour, T.Minute, T.Second)
            ReportJob.NextPlannedGenerationDateTime = DT
            If EnableAutoGeneratePeriodCB.Checked Then
                ReportJob.AutoGeneratePeriodDuration = CInt(AutoGeneratePeriodLengthTxt.Text)
                ReportJob.AutoGeneratePeriodTimeUnit = CType(CInt(AutoGeneratePeriodLengthUnitDDL.SelectedValue), TimeUnitEnum)
            Else
                ReportJob.AutoGeneratePeriodDuration = 0
            End If
            ' This must stay in step with the skip condition in NextRunDateCV. When the schedule
            ' is unchanged, the service keeps the stored next run.
            If Not (ViewState("EditId") Is Nothing) AndAlso Date.Compare(CType(ViewState("NextPlannedGenerationDateTime"), Date), DT) = 0 _
                AndAlso Not (CInt(ViewState("AutoGeneratePeriodDuration")) = 0) = EnableAutoGeneratePeriodCB.Checked Then
                If Not EnableAutoGeneratePeriodCB.Checked OrElse (CInt(ViewState("AutoGeneratePeriodDuration")) = CInt(AutoGeneratePeriodLengthTxt.Text) AndAlso _
                    CInt(ViewState("AutoGeneratePeriodTimeUnit")) = CInt(AutoGeneratePeriodLengthUnitDDL.SelectedValue)) Then
                    SkipChangingNextPlannedGenerationDateTime = True
                End If
            End If
        End If

        ReportJob.MaximumStoredReportsCount = CInt(MaximumStoredReportsTxt.Text)
        If EmailReportCB.Checked Then
            ' The address text is trimmed before it is stored.
            ReportJob.SendReportsToEmail = EmailReportToAddressesTxt.Text.Trim
        Else
            ReportJob.SendReportsToEmail = Nothing
        End If

        ' The Id is set only in edit mode. The second argument to ReportJobs_Save is True when the
        ' job is new.
        If Not (ViewState("EditId") Is Nothing) Then ReportJob.Id = CType(ViewState("EditId"), Int32)

        'save
        RemotingClient.GetReportingServiceAgent().ReportJobs_Save(ReportJob, (ViewState("EditId") Is Nothing), SkipChangingNextPlannedGenerationDateTime)

        ' After saving, the user is sent back to Default.aspx, the same target as Cancel.
        Response.Redirect("Default.aspx")
    End Sub

#End Region

End Class
