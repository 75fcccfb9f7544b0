' Builds each report's result table on thread-pool workers: the requested period is split into
' chunk rows in a temporary table, Stats rows are joined with those chunks and their byte counts
' prorated by overlap into ReportData_<ReportId>, and the report row is marked succeeded or
' failed. StartGeneration queues one worker per report, ReportGenerationThreadProc does all its
' database work in one transaction, and CancelReportGeneration reaches a running worker through
' s_Items, a map of reports in progress guarded by a lock on the class type. After a commit the
' report may be mailed, and an out-of-space failure triggers one Stats cleanup and a full retry.
Imports System.Data.SqlClient

Class ReportGeneration

  ''' <summary>
  ''' Number of equal-length chunks the period is cut into when a report with a non-time grouping
  ''' includes graphs; in that case it is also stored as the report's ReportPeriodChunkCount.
  ''' </summary>
  Private Const GraphChunkCount As Integer = 100

  ''' <summary>
  ''' Per-report state shared between the worker and CancelReportGeneration; instances live only in
  ''' s_Items and are read and written under the class-type lock.
  ''' </summary>
  Private Class ReportGenThreadInfo
    ''' <summary>
    ''' The command the worker runs all of its statements on, so cancelling it interrupts whichever
    ''' statement is running at that moment.
    ''' </summary>
    Public MainCommand As SqlCommand
    ''' <summary>
    ''' Set by CancelReportGeneration and read back by the worker when it unregisters, so that the
    ''' failure the cancel causes stays out of the event log.
    ''' </summary>
    Public Cancelled As Boolean
  End Class

  ''' <summary>
  ''' Maps ReportId to ReportGenThreadInfo for reports whose worker has registered and not yet
  ''' finished; every access locks GetType(ReportGeneration).
  ''' </summary>
  Private Shared s_Items As New System.Collections.Specialized.ListDictionary()

  ''' <summary>
  ''' Queues one worker per report and returns at once; nothing is queued while the service is
  ''' stopping.
  ''' </summary>
  Public Shared Sub StartGeneration(ByVal reports() As Report)
    If BWReportsService.Instance.IsStopping Then
      Return
    End If
    For Each report As Report In reports
      SyncLock GetType(ReportGeneration)
        ' This check only skips reports whose worker has already registered, so two calls close
        ' together can queue the same report twice; the worker's own check under the same lock
        ' makes the later one return without doing anything.
        If s_Items.Contains(report.ReportId) Then
          Continue For
        End If
        ' A False return means the request was not queued; it is only logged, and the loop goes on
        ' with the next report.
        If Not System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ReportGenerationThreadProc, report) Then
          BWReportsService.Instance.EventLog.WriteEntry("Unable to queue ThreadPool request.", EventLogEntryType.Error)
        End If
      End SyncLock
    Next
  End Sub

  ''' <summary>
  ''' Does nothing if the report is not registered, for example when its worker has not reached
  ''' registration yet or has already finished.
  ''' </summary>
  Public Shared Sub CancelReportGeneration(ReportId As Integer)
    SyncLock GetType(ReportGeneration)
      If Not s_Items.Contains(ReportId) Then
        Return
      End If
      Dim info As ReportGenThreadInfo = s_Items(ReportId)
      info.Cancelled = True
      ' Cancelling the running statement makes it throw a SqlException in the worker, which then
      ' takes the failure path: the transaction is rolled back and the report is marked Failed,
      ' but the Cancelled flag keeps the error out of the event log.
      info.MainCommand.Cancel()
    End SyncLock
  End Sub

  ''' <summary>
  ''' Worker entry point; stateInfo must be a Report. Each pass of the loop is one full attempt in
  ''' its own transaction, and a second pass happens only after an out-of-space error was cleared by
  ''' deleting old Stats rows.
  ''' </summary>
  Public Shared Sub ReportGenerationThreadProc(ByVal stateInfo As Object)
    Dim report As Report = stateInfo
    ' Limits the stats cleanup retry to one per call, so a database that stays full fails on the
    ' second attempt instead of looping.
    Dim alreadyRetriedAfterStatsCleanup As Boolean = False
    Dim retryAfterStatsCleanup As Boolean
    Do
      retryAfterStatsCleanup = False
      ' Reset on each attempt and set in the inner Finally from the registered entry, so the outer
      ' handler knows whether this attempt's failure came from a cancellation.
      Dim cancelled As Boolean = False
      Try
        Dim tran As New MySqlTransaction
        Try

          ' Every statement below, including the final Reports update, runs on this one command
          ' inside tran, so the whole report is committed or rolled back together.
          Dim mainCommand As SqlCommand = tran.CreateCommand
          mainCommand.CommandTimeout = 24 * 60 * 60 ' One day.
          Dim reportDataTableName As String = "ReportData_" & report.ReportId
          ' The # prefix makes the chunk table a SQL Server local temporary table, visible only on
          ' this connection; the report table itself is permanent.
          Dim reportDataAuxTableName As String = "#" & reportDataTableName & "_Aux"
          mainCommand.CommandText = "SELECT IS_MEMBER ('db_owner')"
          mainCommand.Parameters.Clear()
          ' IS_MEMBER returns 1 only for members of db_owner, and for them the report table name
          ' is qualified with the dbo schema.
          Dim isDbOwner As Boolean = CInt(Utils.DBToNETType(mainCommand.ExecuteScalar())) = 1
          If isDbOwner Then
            reportDataTableName = "dbo." & reportDataTableName
          End If
          ' Registration happens only after the first query, under the same lock the other two
          ' methods use; a second worker for a report already running returns here, and since the
          ' Finally that removes entries starts below, it leaves the first worker's entry in
          ' place.
          SyncLock GetType(ReportGeneration)
            If s_Items.Contains(report.ReportId) Then
              Return
            End If
            Dim threadInfo As New ReportGenThreadInfo()
            threadInfo.MainCommand = mainCommand
            s_Items.Add(report.ReportId, threadInfo)
          End SyncLock
          Try

            ' Any table left from an earlier generation of the same report is dropped first, so
            ' the SELECT INTO below can create it afresh.
            mainCommand.CommandText = String.Format("IF OBJECT_ID('{0}','U') IS NOT NULL DROP TABLE {0}", reportDataTableName)
            mainCommand.Parameters.Clear()
            mainCommand.ExecuteNonQuery()
            mainCommand.CommandText = String.Format("IF OBJECT_ID('{0}','U') IS NOT NULL DROP TABLE {0}", reportDataAuxTableName)
            mainCommand.Parameters.Clear()
            mainCommand.ExecuteNonQuery()

            Dim reportPeriodChunkCount As Integer = 0
            ' One row per chunk; PeriodChunkIndex need not be unique, because the periodic
            ' groupings below give many time slices the same index and the final GROUP BY adds
            ' them together.
            mainCommand.CommandText = String.Format("CREATE TABLE {0} ( PeriodChunkIndex int NOT NULL, PeriodChunkFromGMT datetime NOT NULL, PeriodChunkToGMT datetime NOT NULL)", reportDataAuxTableName)
            mainCommand.Parameters.Clear()
            mainCommand.ExecuteNonQuery()
            mainCommand.CommandText = String.Format("INSERT INTO {0} (PeriodChunkIndex, PeriodChunkFromGMT, PeriodChunkToGMT) VALUES (@Idx, @FromGmt, @ToGmt)", reportDataAuxTableName)
            mainCommand.Parameters.Clear()
            mainCommand.Parameters.Add(New SqlParameter("@Idx", SqlDbType.Int))
            mainCommand.Parameters.Add(New SqlParameter("@FromGmt", SqlDbType.DateTime))
            mainCommand.Parameters.Add(New SqlParameter("@ToGmt", SqlDbType.DateTime))
            ' Prepared once and re-executed with new parameter values for each chunk row inserted
            ' below.
            mainCommand.Prepare()

            ' Groupings at or below QuotaRule group by client or rule, so time needs only one
            ' chunk or, for graphs, fixed slices; the larger values are time groupings whose
            ' chunks follow calendar boundaries in local time.
            If report.GroupingField <= GroupingFieldEnum.QuotaRule Then
              Dim beginFromGmt As DateTime = report.PeriodFrom.ToUniversalTime()
              Dim beginToGmt As DateTime = report.PeriodTo.ToUniversalTime()
              If report.IncludeGraphs Then
                reportPeriodChunkCount = GraphChunkCount
                ' Example: a 10-day period with 100 chunks gives 0.1 day, or 2.4 hours, per chunk,
                ' and the last chunk ends 10 days after the start.
                Dim perChunkDurationDays As Double = (beginToGmt - beginFromGmt).TotalDays / reportPeriodChunkCount
                For idx As Integer = 0 To reportPeriodChunkCount - 1
                  mainCommand.Parameters("@Idx").Value = idx
                  mainCommand.Parameters("@FromGmt").Value = beginFromGmt.AddDays(perChunkDurationDays * idx)
                  mainCommand.Parameters("@ToGmt").Value = beginFromGmt.AddDays(perChunkDurationDays * (idx + 1))
                  mainCommand.ExecuteNonQuery()
                Next
              Else
                ' Without graphs the whole period is a single chunk with index 0.
                mainCommand.Parameters("@Idx").Value = 0
                mainCommand.Parameters("@FromGmt").Value = beginFromGmt
                mainCommand.Parameters("@ToGmt").Value = beginToGmt
                mainCommand.ExecuteNonQuery()
              End If
            Else
              ' Calendar grouping needs both ends of the period at local midnight, so the day,
              ' week, month and year slices line up with their boundaries.
              Utils.MyAssert(report.PeriodFrom.Hour = 0 AndAlso report.PeriodFrom.Minute = 0 AndAlso report.PeriodFrom.Second = 0 AndAlso report.PeriodFrom.Millisecond = 0)
              Utils.MyAssert(report.PeriodTo.Hour = 0 AndAlso report.PeriodTo.Minute = 0 AndAlso report.PeriodTo.Second = 0 AndAlso report.PeriodTo.Millisecond = 0)
              ' Starts at -1 so the sequential groupings number their first chunk 0.
              Dim idx As Integer = -1
              Dim beginLocal, endLocal As DateTime
              beginLocal = report.PeriodFrom
              ' An empty or reversed period inserts no chunks, so the report table comes out
              ' empty.
              Do While beginLocal < report.PeriodTo
                Dim beginLocal0 As DateTime = beginLocal
                Select Case report.GroupingField
                  Case GroupingFieldEnum.Hour
                    idx += 1
                    endLocal = beginLocal.AddHours(1)
                  Case GroupingFieldEnum.Day
                    idx += 1
                    endLocal = beginLocal.AddDays(1)
                  Case GroupingFieldEnum.Week
                    idx += 1
                    endLocal = beginLocal.AddDays(7)
                    ' Steps back from one week ahead to the last FirstDayOfWeek, so only the first
                    ' chunk can be short; e.g. a period starting on a Wednesday with weeks
                    ' starting on Monday gets a first chunk of 5 days, then whole weeks.
                    While endLocal.DayOfWeek <> report.FirstDayOfWeek
                      endLocal = endLocal.AddDays(-1)
                    End While
                  Case GroupingFieldEnum.Month
                    idx += 1
                    endLocal = beginLocal.AddMonths(1)
                    ' Truncating to the first of the month aligns later chunks; e.g. a start of 15
                    ' January gives a first chunk from 15 January to 1 February.
                    endLocal = New DateTime(endLocal.Year, endLocal.Month, 1)
                  Case GroupingFieldEnum.Year
                    idx += 1
                    endLocal = beginLocal.AddYears(1)
                    endLocal = New DateTime(endLocal.Year, 1, 1)
                  Case GroupingFieldEnum.DaytimeHour
                    ' For the periodic groupings the index is the position in the cycle, not a
                    ' running count, so every 9:00 to 10:00 slice of a week-long period gets index
                    ' 9 and their figures are summed into one row.
                    idx = beginLocal.Hour
                    endLocal = beginLocal.AddHours(1)
                  Case GroupingFieldEnum.WeekDay
                    ' Adding 7 before Mod keeps the result in 0 to 6; e.g. with FirstDayOfWeek
                    ' Monday (1), a Sunday (0) gives (0 - 1 + 7) Mod 7 = 6, the last day of the
                    ' week.
                    idx = (CInt(beginLocal.DayOfWeek) - report.FirstDayOfWeek + 7) Mod 7
                    endLocal = beginLocal.AddDays(1)
                  Case GroupingFieldEnum.MonthDay
                    ' Indexes are day numbers 1 to 31 here and month numbers 1 to 12 for
                    ' YearMonth, so index 0 is unused for both.
                    idx = beginLocal.Day
                    endLocal = beginLocal.AddDays(1)
                  Case GroupingFieldEnum.YearMonth
                    idx = beginLocal.Month
                    endLocal = beginLocal.AddMonths(1)
                    endLocal = New DateTime(endLocal.Year, endLocal.Month, 1)
                  Case Else
                    Throw New MyException("Unallowed grouping field.")
                End Select
                ' Clamping keeps the last chunk inside the requested period.
                If endLocal > report.PeriodTo Then
                  endLocal = report.PeriodTo
                End If
                beginLocal = endLocal
                mainCommand.Parameters("@Idx").Value = idx
                ' Each boundary is converted to UTC separately, so a slice spanning a
                ' daylight-saving change gets its true UTC length, such as 23 or 25 hours for a
                ' day.
                mainCommand.Parameters("@FromGmt").Value = beginLocal0.ToUniversalTime()
                mainCommand.Parameters("@ToGmt").Value = endLocal.ToUniversalTime()
                mainCommand.ExecuteNonQuery()
              Loop
            End If

            ' These five flags decide which Sum columns exist; the SELECT INTO list, the derived
            ' table's column list and the excluded-items insert further down each test them, so
            ' the three must stay in step.
            Dim selectTotalBytesSent As Boolean = False
            Dim selectTotalBytesRecvd As Boolean = False
            Dim selectCacheBytesRecvd As Boolean = False
            Dim selectQuotedBytesSent As Boolean = False
            Dim selectQuotedBytesRecvd As Boolean = False

            ' Bit n of WantedData matches sorting case n below, e.g. NonQuotaTrafficTotal is
            ' total minus quoted in both directions, so it needs all four of those columns. A
            ' column is selected when any wanted figure uses it. SortingField must name a figure whose columns are
            ' selected here, or the ranking query refers to a missing column.
            If Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.GeneralTrafficOut) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.GeneralTrafficTotal) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficOut) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then
              selectTotalBytesSent = True
            End If
            If Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.GeneralTrafficIn) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.GeneralTrafficTotal) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficIn) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonCacheTrafficIn) Then
              selectTotalBytesRecvd = True
            End If
            If Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.CacheTrafficIn) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonCacheTrafficIn) Then
              selectCacheBytesRecvd = True
            End If
            If Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.QuotaTrafficOut) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.QuotaTrafficTotal) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficOut) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then
              selectQuotedBytesSent = True
            End If
            If Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.QuotaTrafficIn) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.QuotaTrafficTotal) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficIn) OrElse _
              Utils.IsBitSetInLong(report.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then
              selectQuotedBytesRecvd = True
            End If

            ' Only the non-time groupings add key columns; for every other value, including None,
            ' groupingColumns stays Nothing and rows are keyed by PeriodChunkIndex alone.
            Dim groupingColumns() As String = Nothing
            Select Case report.GroupingField
              Case GroupingFieldEnum.ClientIP
                groupingColumns = New String() {"ClientIP"}
              Case GroupingFieldEnum.ClientUserName
                groupingColumns = New String() {"ClientUserId"}
              Case GroupingFieldEnum.ClientIP_ClientUserName
                groupingColumns = New String() {"ClientIP", "ClientUserId"}
              Case GroupingFieldEnum.ShapingRule
                groupingColumns = New String() {"ShapingRule"}
              Case GroupingFieldEnum.QuotaRule
                groupingColumns = New String() {"QuotaRule"}
              Case Else
                ' Do nothing
            End Select

            ' Builds one SELECT INTO that creates and fills the report table in a single
            ' statement, with one row per chunk index and grouping key and a Sum column for each
            ' selected counter.
            Dim sql As String = "SELECT PeriodChunkIndex"
            If groupingColumns IsNot Nothing Then
              For Each groupColumn As String In groupingColumns
                sql &= ", " & groupColumn
              Next
            End If
            If selectTotalBytesSent Then
              ' Each Stats row is prorated by the share of its own period that falls in the chunk;
              ' e.g. 1,000 bytes over a 600-second row that overlaps a chunk by 150 seconds adds
              ' 1,000 × 150 / 600 = 250. The CAST to float keeps the fraction from being cut by
              ' integer division.
              sql &= ", SUM(TotalBytesSent * CAST(DATEDIFF(s, IntersectDateFrom, IntersectDateTo) AS float) / PeriodDurationSeconds) As SumTotalBytesSent"
            End If
            If selectTotalBytesRecvd Then
              sql &= ", SUM(TotalBytesRecvd * CAST(DATEDIFF(s, IntersectDateFrom, IntersectDateTo) AS float) / PeriodDurationSeconds) As SumTotalBytesRecvd"
            End If
            If selectCacheBytesRecvd Then
              sql &= ", SUM(CacheBytesRecvd * CAST(DATEDIFF(s, IntersectDateFrom, IntersectDateTo) AS float) / PeriodDurationSeconds) As SumCacheBytesRecvd"
            End If
            If selectQuotedBytesSent Then
              sql &= ", SUM(QuotedBytesSent * CAST(DATEDIFF(s, IntersectDateFrom, IntersectDateTo) AS float) / PeriodDurationSeconds) As SumQuotedBytesSent"
            End If
            If selectQuotedBytesRecvd Then
              sql &= ", SUM(QuotedBytesRecvd * CAST(DATEDIFF(s, IntersectDateFrom, IntersectDateTo) AS float) / PeriodDurationSeconds) As SumQuotedBytesRecvd"
            End If
            sql &= String.Format(" INTO {0}", reportDataTableName)
            sql &= " FROM  " & _
              " (SELECT Stats.PeriodDurationSeconds"
            If groupingColumns IsNot Nothing Then
              For Each groupColumn As String In groupingColumns
                sql &= ", Stats." & groupColumn
              Next
            End If
            If selectTotalBytesSent Then
              sql &= ", Stats.TotalBytesSent"
            End If
            If selectTotalBytesRecvd Then
              sql &= ", Stats.TotalBytesRecvd"
            End If
            If selectCacheBytesRecvd Then
              sql &= ", Stats.CacheBytesRecvd"
            End If
            If selectQuotedBytesSent Then
              sql &= ", Stats.QuotedBytesSent"
            End If
            If selectQuotedBytesRecvd Then
              sql &= ", Stats.QuotedBytesRecvd"
            End If
            ' The derived table pairs every Stats row with every chunk and clips the row's span,
            ' PeriodStartTimeGMT plus PeriodDurationSeconds, to the chunk by taking the later
            ' start and the earlier end; the WHERE then drops pairs that do not overlap.
            sql &= String.Format("" & _
              "  , {0}.PeriodChunkIndex" & _
              "  , CASE WHEN Stats.PeriodStartTimeGMT > {0}.PeriodChunkFromGMT" & _
              " THEN     Stats.PeriodStartTimeGMT" & _
              "    ELSE     {0}.PeriodChunkFromGMT" & _
              "    END AS IntersectDateFrom" & _
              "  , CASE WHEN DATEADD(s, Stats.PeriodDurationSeconds, Stats.PeriodStartTimeGMT) < {0}.PeriodChunkToGMT" & _
              " THEN     DATEADD(s, Stats.PeriodDurationSeconds, Stats.PeriodStartTimeGMT)" & _
              "    ELSE     {0}.PeriodChunkToGMT" & _
              "    END AS IntersectDateTo" & _
              "   FROM Stats CROSS JOIN {0}" & _
              "  ) AS DerivedTbl_1" & _
              " WHERE IntersectDateFrom < IntersectDateTo" & _
              " GROUP BY PeriodChunkIndex", reportDataAuxTableName)
            ' The grouping columns must appear in GROUP BY as well as in both SELECT lists, in the
            ' same order.
            If groupingColumns IsNot Nothing Then
              For Each groupColumn As String In groupingColumns
                sql &= ", " & groupColumn
              Next
            End If
            mainCommand.CommandText = sql
            mainCommand.Parameters.Clear()
            mainCommand.ExecuteNonQuery()

            ' User groupings store ClientUserId, which is replaced by a readable ClientUserName
            ' column and then dropped, so later steps and readers of the table see names only.
            If report.GroupingField = GroupingFieldEnum.ClientUserName OrElse _
               report.GroupingField = GroupingFieldEnum.ClientIP_ClientUserName Then
              mainCommand.CommandText = String.Format("ALTER TABLE {0} ADD ClientUserName nvarchar(127) NULL", reportDataTableName)
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()
              ' Values whose first byte is 1 are treated as binary SIDs and looked up in
              ' UserAccountNames first; a SID with no entry there gets NULL from the subquery and
              ' is resolved below.
              mainCommand.CommandText = String.Format("UPDATE {0} SET ClientUserName = " & _
                " (SELECT LastKnownUserAccountName " & _
                "  FROM UserAccountNames " & _
                "  WHERE UserSid = {0}.ClientUserId) " & _
                "WHERE ASCII(ClientUserId) = 1", reportDataTableName)
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()
              ' All other ids are stored as their plain text conversion.
              mainCommand.CommandText = String.Format("UPDATE {0} SET ClientUserName = CAST(ClientUserId as nvarchar) WHERE ASCII(ClientUserId) <> 1", reportDataTableName)
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()
              ' Each distinct SID still without a name is fetched once; Fill completes before the
              ' loop reuses the same command for its updates.
              mainCommand.CommandText = String.Format("SELECT DISTINCT ClientUserId FROM {0} WHERE ASCII(ClientUserId) = 1 " & _
                     "      AND ClientUserName IS NULL", reportDataTableName)
              Dim ad As New SqlDataAdapter(mainCommand)
              mainCommand.Parameters.Clear()
              Dim dsN As New DataSet
              ad.Fill(dsN)
              For Each row As DataRow In dsN.Tables(0).Rows
                Dim sid As Byte() = DirectCast(row.Item("ClientUserId"), Byte())
                Dim userName As String

                ' If the SID cannot be mapped to an account name, its string SID form is stored
                ' instead.
                Try
                  userName = SidSupport.BinarySidToAccountName(sid)
                Catch ex As Exception
                  userName = SidSupport.BinarySidToStringSid(sid)
                End Try
                ' Cut to 127 characters to fit the nvarchar(127) column added above.
                If userName.Length > 127 Then
                  userName = userName.Substring(0, 127)
                End If

                mainCommand.CommandText = String.Format("UPDATE {0} SET ClientUserName=@1 WHERE ClientUserId=@2", reportDataTableName)
                mainCommand.Parameters.Clear()
                mainCommand.Parameters.Add(New SqlParameter("@1", userName))
                mainCommand.Parameters.Add(New SqlParameter("@2", row.Item("ClientUserId")))
                mainCommand.ExecuteNonQuery()
              Next
              ' Dropped only after the name updates, since they match rows by this column.
              mainCommand.CommandText = String.Format("ALTER TABLE {0} DROP COLUMN ClientUserId", reportDataTableName)
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()
            End If

            ' The top-N step runs only for non-time groupings with a sort field set and a nonzero
            ' ResultEntriesLimit; rows outside the top ResultEntriesLimit keys are folded into one
            ' summary row per chunk flagged with IsExcludedItemsSum = 1.
            If report.GroupingField > GroupingFieldEnum.None AndAlso report.GroupingField <= GroupingFieldEnum.QuotaRule AndAlso report.SortingField >= 0 AndAlso report.ResultEntriesLimit <> 0 Then
              mainCommand.CommandText = String.Format("ALTER TABLE {0} ADD IsExcludedItemsSum bit NULL", reportDataTableName)
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()
              Dim sortExpr As String
              ' The chosen expression is summed over all chunks of a key to rank it, so it may use
              ' only Sum columns created above.
              Select Case report.SortingField
                Case SortingFieldEnum.GeneralTrafficIn
                  sortExpr = "SumTotalBytesRecvd"
                Case SortingFieldEnum.GeneralTrafficOut
                  sortExpr = "SumTotalBytesSent"
                Case SortingFieldEnum.GeneralTrafficTotal
                  sortExpr = "SumTotalBytesRecvd + SumTotalBytesSent"
                Case SortingFieldEnum.QuotaTrafficIn
                  sortExpr = "SumQuotedBytesRecvd"
                Case SortingFieldEnum.QuotaTrafficOut
                  sortExpr = "SumQuotedBytesSent"
                Case SortingFieldEnum.QuotaTrafficTotal
                  sortExpr = "SumQuotedBytesRecvd + SumQuotedBytesSent"
                Case SortingFieldEnum.NonQuotaTrafficIn
                  sortExpr = "SumTotalBytesRecvd - SumQuotedBytesRecvd"
                Case SortingFieldEnum.NonQuotaTrafficOut
                  sortExpr = "SumTotalBytesSent - SumQuotedBytesSent"
                Case SortingFieldEnum.NonQuotaTrafficTotal
                  sortExpr = "SumTotalBytesRecvd + SumTotalBytesSent - SumQuotedBytesRecvd - SumQuotedBytesSent"
                Case SortingFieldEnum.CacheTrafficIn
                  sortExpr = "SumCacheBytesRecvd"
                Case SortingFieldEnum.NonCacheTrafficIn
                  sortExpr = "SumTotalBytesRecvd - SumCacheBytesRecvd"
                Case Else
                  Throw New MyException("Unknown sorting column.")
              End Select
              ' ClientUserId was dropped above, so the name column stands in for it in the ranking
              ' and summary statements.
              Dim processedColumns(groupingColumns.Length - 1) As String
              For idx As Integer = 0 To groupingColumns.Length - 1
                If groupingColumns(idx) = "ClientUserId" Then
                  processedColumns(idx) = "ClientUserName"
                Else
                  processedColumns(idx) = groupingColumns(idx)
                End If
              Next
              Dim topItemsWhereClause As String
              ' Matches rows whose grouping key is not among the top ResultEntriesLimit keys,
              ' ranked by the sort expression summed over all chunks; summary rows with
              ' IsExcludedItemsSum = 1 are left out of both the ranking and the matched set.
              topItemsWhereClause = String.Format("WHERE NOT EXISTS (" & _
                "SELECT {0} " & _
                " FROM " & _
                "  (SELECT TOP {1} {0} " & _
                "     FROM {2} " & _
                "     WHERE ((IsExcludedItemsSum IS NULL) OR (IsExcludedItemsSum = 0)) " & _
                "     GROUP BY {0} " & _
                "     ORDER BY SUM({3}) DESC " & _
                "  ) AS TopItemsDerivedTbl " & _
                " WHERE ", String.Join(", ", processedColumns), report.ResultEntriesLimit, reportDataTableName, sortExpr)
              Dim tmp As New ArrayList
              For Each item As String In processedColumns
                ' ISNULL on both sides lets a NULL key value match a NULL in the top list, since
                ' NULL = NULL is not true in SQL.
                tmp.Add(String.Format("(ISNULL({0}.{1}, '') = ISNULL(TopItemsDerivedTbl.{1}, ''))", reportDataTableName, item))
              Next
              topItemsWhereClause &= String.Join(" AND ", DirectCast(tmp.ToArray(GetType(String)), String()))
              topItemsWhereClause &= " ) AND ((IsExcludedItemsSum IS NULL) OR (IsExcludedItemsSum = 0))"

              ' The summary rows store NULL as ClientIP, so the column is made nullable before
              ' they are inserted.
              If report.GroupingField = GroupingFieldEnum.ClientIP OrElse report.GroupingField = GroupingFieldEnum.ClientIP_ClientUserName Then
                mainCommand.CommandText = String.Format("ALTER TABLE {0} ALTER COLUMN ClientIP int NULL", reportDataTableName)
                mainCommand.Parameters.Clear()
                mainCommand.ExecuteNonQuery()
              End If

              ' Builds an INSERT ... SELECT writing one summary row per chunk index, with NULL
              ' keys and the summed counters of every row outside the top list.
              sql = String.Format("INSERT INTO {0} (PeriodChunkIndex", reportDataTableName)
              For Each col As String In processedColumns
                sql &= ", " & col
              Next
              Dim sumColumns As String = ""
              If selectTotalBytesSent Then
                sql &= ", SumTotalBytesSent"
                sumColumns &= ", SUM(SumTotalBytesSent)"
              End If
              If selectTotalBytesRecvd Then
                sql &= ", SumTotalBytesRecvd"
                sumColumns &= ", SUM(SumTotalBytesRecvd)"
              End If
              If selectCacheBytesRecvd Then
                sql &= ", SumCacheBytesRecvd"
                sumColumns &= ", SUM(SumCacheBytesRecvd)"
              End If
              If selectQuotedBytesSent Then
                sql &= ", SumQuotedBytesSent"
                sumColumns &= ", SUM(SumQuotedBytesSent)"
              End If
              If selectQuotedBytesRecvd Then
                sql &= ", SumQuotedBytesRecvd"
                sumColumns &= ", SUM(SumQuotedBytesRecvd)"
              End If
              sql &= ", IsExcludedItemsSum)"
              sql &= " SELECT PeriodChunkIndex"
              For Each col As String In processedColumns
                sql &= ", NULL"
              Next
              sql &= sumColumns
              sql &= ", 1"
              ' This insert must run before the DELETE below, which uses the same WHERE clause to
              ' remove the rows just summed; the new rows carry IsExcludedItemsSum = 1 and so are
              ' not deleted.
              sql &= String.Format(" FROM {0} {1} GROUP BY PeriodChunkIndex", reportDataTableName, topItemsWhereClause)
              mainCommand.CommandText = sql
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()

              ' Example: with a limit of 10 and 25 clients, each chunk keeps rows only for the 10
              ' top-ranked clients plus at most one summary row covering the other 15.
              mainCommand.CommandText = String.Format("DELETE FROM {0} {1}", reportDataTableName, topItemsWhereClause)
              mainCommand.Parameters.Clear()
              mainCommand.ExecuteNonQuery()
            End If

            ' Now index the table. This seems to speed up SQL server at a later stage.
            mainCommand.CommandText = String.Format("CREATE CLUSTERED INDEX IX_Dummy ON {0} (PeriodChunkIndex)", reportDataTableName)
            mainCommand.Parameters.Clear()
            mainCommand.ExecuteNonQuery()
            mainCommand.CommandText = String.Format("DROP INDEX {0}.IX_Dummy", reportDataTableName)
            mainCommand.ExecuteNonQuery()

            ' ReportPeriodChunkCount stays NULL unless graph chunks were built.
            mainCommand.CommandText = "UPDATE Reports SET Status=@1, GenerationFinished=@2, " & _
                                      "GenerationErrorMsg=@3, ReportPeriodChunkCount=@4 WHERE ReportId=@5"
            mainCommand.Parameters.Clear()
            ' Written in the same transaction as the report table, so the Succeeded status becomes
            ' visible only together with the data.
            mainCommand.Parameters.Add(New SqlParameter("@1", CInt(ReportStatus.Succeeded)))
            mainCommand.Parameters.Add(New SqlParameter("@2", DateTime.Now))
            mainCommand.Parameters.Add(New SqlParameter("@3", System.DBNull.Value))
            If reportPeriodChunkCount <> 0 Then
              mainCommand.Parameters.Add(New SqlParameter("@4", reportPeriodChunkCount))
            Else
              mainCommand.Parameters.Add(New SqlParameter("@4", System.DBNull.Value))
            End If
            mainCommand.Parameters.Add(New SqlParameter("@5", report.ReportId))
            mainCommand.ExecuteNonQuery()

            ' The chunk table is dropped before committing, since nothing reads it once the report
            ' table is built.
            mainCommand.CommandText = String.Format("IF OBJECT_ID('{0}','U') IS NOT NULL DROP TABLE {0}", reportDataAuxTableName)
            mainCommand.Parameters.Clear()
            mainCommand.ExecuteNonQuery()

            tran.Commit()

          Finally
            ' Runs whether the statements succeeded or failed, and before the Catch below, so the
            ' entry is gone and cancelled is set by the time a failure is handled; a
            ' CancelReportGeneration call after this point finds nothing.
            SyncLock GetType(ReportGeneration)
              cancelled = DirectCast(s_Items(report.ReportId), ReportGenThreadInfo).Cancelled
              s_Items.Remove(report.ReportId)
            End SyncLock
          End Try

          ' Send this report via email, if required.
          Try
            ' Mailing happens only after a successful commit and after unregistering, so a cancel
            ' can no longer reach it; mail errors are logged and never change the report's status.
            Dim rj As ReportJob = Functions.ReportJobs_GetOne(report.ReportJobId)
            If rj.SendReportsToEmail IsNot Nothing AndAlso rj.SendReportsToEmail.Trim() <> "" Then
              MyMail.SendReport(report.ReportId, rj.SendReportsToEmail)
            End If
          Catch ex As Exception
            BWReportsService.Instance.EventLog.WriteEntry("Failed to send generated report via email." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
          End Try

        Catch ex As Exception
          ' Undoes all work of this attempt, including the drop of any old report table.
          tran.Rollback()
          If TypeOf ex Is SqlException AndAlso _
             (DirectCast(ex, SqlException).Number = 1101 OrElse _
             DirectCast(ex, SqlException).Number = 1105) Then
            ' Out of space on primary. Clean out old records in the Stats table
            If Not alreadyRetriedAfterStatsCleanup AndAlso _
               Functions.DeleteOldRecordsInStatsTable() Then
              ' A retry is set only on the first such failure and only when the cleanup reports
              ' success; the report is then neither marked failed nor logged, and the loop
              ' restarts the whole generation.
              retryAfterStatsCleanup = True
              alreadyRetriedAfterStatsCleanup = True
            End If
          End If
          ' The failure is recorded in a separate transaction because tran has just been rolled
          ' back; if even that fails, the problem is logged and the original exception still
          ' propagates.
          If Not retryAfterStatsCleanup Then
            Try
              Dim failTran As New MySqlTransaction
              Try
                Dim c As SqlCommand = failTran.CreateCommand
                c.CommandText = "UPDATE Reports SET Status=@1, GenerationFinished=@2, " & _
                                          "GenerationErrorMsg=@3, ReportPeriodChunkCount=@4 WHERE ReportId=@5"
                c.Parameters.Clear()
                c.Parameters.Add(New SqlParameter("@1", CInt(ReportStatus.Failed)))
                c.Parameters.Add(New SqlParameter("@2", DateTime.Now))
                c.Parameters.Add(New SqlParameter("@3", ex.Message))
                c.Parameters.Add(New SqlParameter("@4", System.DBNull.Value))
                c.Parameters.Add(New SqlParameter("@5", report.ReportId))
                c.ExecuteNonQuery()
                failTran.Commit()
              Catch ex3 As Exception
                failTran.Rollback()
                Throw
              Finally
                failTran.Close()
              End Try
            Catch ex2 As Exception
              BWReportsService.Instance.EventLog.WriteEntry("Failed to mark report as failed." & vbCrLf & ex2.ToString(), EventLogEntryType.Error)
            End Try
            ' Rethrowing sends the original error to the outer handler, which logs it unless the
            ' attempt was cancelled.
            Throw
          End If
        Finally
          ' Closing runs on every path, including the early return of a duplicate worker and the
          ' retry case.
          tran.Close()
        End Try

      Catch ex As Exception
        ' Errors from cancelled attempts are not logged, since the cancel caused them; all other
        ' errors that reach here are logged, including those raised before the worker registered.
        If Not cancelled Then
          BWReportsService.Instance.EventLog.WriteEntry("Report generation failed." & vbCrLf & ex.ToString(), EventLogEntryType.Error)
        End If
      End Try
    Loop While retryAfterStatsCleanup
  End Sub

End Class
