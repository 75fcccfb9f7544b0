' Stores, reads and deletes report jobs and their generated reports in SQL Server, starts report
' generation, and fires scheduled jobs when they fall due. Each job and report method runs under
' one shared type lock, and each write runs in its own transaction: it is committed on success and
' rolled back and rethrown on error. CheckScheduledReportJobRuns and ReportJobs_Save feed
' StartReportGeneration, and that method ends with CheckPendingReports, which hands every Running
' report to ReportGeneration. When a save fails with a full filegroup,
' DeleteOldRecordsInStatsTable removes the oldest 5% of Stats rows and the save is retried once.
' DefragIndexInStatsTable then compacts the Stats index.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports BWReportsServiceShared

Friend Class Functions
	''' <summary>
	''' Every job and report method locks on the Type object of this private class, so in this
	''' process they all run one at a time. Monitor locks are reentrant, so
	''' CheckScheduledReportJobRuns can call StartReportGeneration while it already holds the lock.
	''' </summary>
	Private Class ReportJobsLocker
	End Class
	''' <summary>
	''' Stats cleanup has its own lock, separate from the report lock. A save that is retrying takes
	''' this lock while it still holds the report lock.
	''' </summary>
	Private Class DeleteOldRecordsLocker
	End Class

	''' <summary>
	''' Starting 1000 days in the past means the first cleanup call always passes the one-hour
	''' throttle.
	''' </summary>
	Private Shared LastTimeOldRecordsDeleted As DateTime = Date.Now.AddDays(-1000)

	Public Shared Function ReportJobs_GetAll() As ReportJob()
		SyncLock GetType(ReportJobsLocker)
			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM ReportJobs", Nothing)

			' With zero rows the bound is -1, which gives an empty array rather than Nothing.
			ReportJobs_GetAll = New ReportJob(ds.Tables(0).Rows.Count - 1) {}
			For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
				Dim job As New ReportJob
				job.Fill(ds.Tables(0).Rows(i))
				ReportJobs_GetAll.SetValue(job, i)
			Next
		End SyncLock
	End Function

	Public Shared Function ReportJobs_GetOne(ByVal Id As Integer) As ReportJob
		SyncLock GetType(ReportJobsLocker)
			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM ReportJobs WHERE Id=@1", Id)

			' Returns Nothing unless exactly one row matches, so a missing Id gives Nothing rather
			' than an exception.
			If ds.Tables(0).Rows.Count = 1 Then
				ReportJobs_GetOne = New ReportJob
				ReportJobs_GetOne.Fill(ds.Tables(0).Rows(0))
			Else
				ReportJobs_GetOne = Nothing
			End If
		End SyncLock
	End Function

	''' <summary>Saves report job. Either creates new report or changing existing one.</summary>
	''' <param name="job">Job.</param>
	''' <param name="CreateNew">If true then new record will be created, otherwise record with same job.Id will be updated.</param>
	''' <param name="SkipChangingNextPlannedGenerationDateTime">Skip saving NextPlannedGenerationDateTime field.</param>
	Public Shared Sub ReportJobs_Save(ByVal job As ReportJob, ByVal CreateNew As Boolean, _
	 ByVal SkipChangingNextPlannedGenerationDateTime As Boolean)

		' Save attempts loop until one commits or fails without the chance of a retry. The
		' scheduled-run timer is refreshed only after a successful save, because every failure is
		' rethrown before the last call.
		Dim AlreadyRetriedAfterStatsCleanup As Boolean
		AlreadyRetriedAfterStatsCleanup = False

		SyncLock GetType(ReportJobsLocker)
			Dim DeleteAndTryAgain As Boolean
			Do
				DeleteAndTryAgain = False

				' Each attempt gets a new transaction, so a retry starts from a clean state after
				' the rollback.
				Dim transaction As New MySqlTransaction
				Try
					Dim SqlCommand As SqlCommand
					SqlCommand = transaction.CreateCommand()

					SqlCommand.Parameters.Clear()
					' Each name is both a column name and, with "@" in front, a parameter name.
					' Every entry therefore needs a matching parameter, and these same names build
					' both the INSERT and the UPDATE text.
					Dim fieldNames As New ArrayList

					SqlCommand.Parameters.Add(New SqlParameter("@Name", job.Name))
					fieldNames.Add("Name")

					SqlCommand.Parameters.Add(New SqlParameter("@PeriodType", CInt(job.PeriodType)))
					fieldNames.Add("PeriodType")

					' Both the static and the dynamic columns are always bound, and the pair that
					' does not apply is set to NULL. This way a change of period type clears the
					' old values.
					If job.PeriodType = PeriodTypeEnum.StaticPeriod Then
						MyAssert(job.StaticPeriodFrom <> Nothing)
						MyAssert(job.StaticPeriodTo <> Nothing)
						MyAssert(job.StaticPeriodFrom < job.StaticPeriodTo)
						SqlCommand.Parameters.Add(New SqlParameter("@StaticPeriodFrom", job.StaticPeriodFrom))
						SqlCommand.Parameters.Add(New SqlParameter("@StaticPeriodTo", job.StaticPeriodTo))
						SqlCommand.Parameters.Add(New SqlParameter("@DynamicPeriodDuration", DBNull.Value))
						SqlCommand.Parameters.Add(New SqlParameter("@DynamicPeriodTimeUnit", DBNull.Value))
					Else
						MyAssert(job.DynamicPeriodDuration > 0)
						SqlCommand.Parameters.Add(New SqlParameter("@StaticPeriodFrom", DBNull.Value))
						SqlCommand.Parameters.Add(New SqlParameter("@StaticPeriodTo", DBNull.Value))
						SqlCommand.Parameters.Add(New SqlParameter("@DynamicPeriodDuration", job.DynamicPeriodDuration))
						SqlCommand.Parameters.Add(New SqlParameter("@DynamicPeriodTimeUnit", CInt(job.DynamicPeriodTimeUnit)))
					End If
					fieldNames.Add("StaticPeriodFrom")
					fieldNames.Add("StaticPeriodTo")
					fieldNames.Add("DynamicPeriodDuration")
					fieldNames.Add("DynamicPeriodTimeUnit")

					MyAssert(job.WantedData <> 0)
					SqlCommand.Parameters.Add(New SqlParameter("@WantedData", job.WantedData))
					fieldNames.Add("WantedData")

					' GroupingFieldEnum.None is stored as NULL, not as its integer value.
					If job.GroupingField <> GroupingFieldEnum.None Then
						SqlCommand.Parameters.Add(New SqlParameter("@GroupingField", CInt(job.GroupingField)))
					Else
						SqlCommand.Parameters.Add(New SqlParameter("@GroupingField", DBNull.Value))
					End If
					fieldNames.Add("GroupingField")

					SqlCommand.Parameters.Add(New SqlParameter("@IncludeGraphs", job.IncludeGraphs))
					fieldNames.Add("IncludeGraphs")

					' A limit of 0 is stored as NULL.
					If job.ResultEntriesLimit <> 0 Then
						SqlCommand.Parameters.Add(New SqlParameter("@ResultEntriesLimit", job.ResultEntriesLimit))
					Else
						SqlCommand.Parameters.Add(New SqlParameter("@ResultEntriesLimit", DBNull.Value))
					End If
					fieldNames.Add("ResultEntriesLimit")

					' Integer.MinValue means that no sorting field is set, and it is stored as
					' NULL.
					If job.SortingField <> Integer.MinValue Then
						SqlCommand.Parameters.Add(New SqlParameter("@SortingField", job.SortingField))
					Else
						SqlCommand.Parameters.Add(New SqlParameter("@SortingField", DBNull.Value))
					End If
					fieldNames.Add("SortingField")

					SqlCommand.Parameters.Add(New SqlParameter("@AutoGenerate", job.AutoGenerate))
					fieldNames.Add("AutoGenerate")

					' When auto-generation is off, the planned time and the repeat period are all
					' nulled. This happens whatever SkipChangingNextPlannedGenerationDateTime
					' says.
					If job.AutoGenerate = False Then
						SqlCommand.Parameters.Add(New SqlParameter("@NextPlannedGenerationDateTime", DBNull.Value))
						fieldNames.Add("NextPlannedGenerationDateTime")
						SqlCommand.Parameters.Add(New SqlParameter("@AutoGeneratePeriodDuration", DBNull.Value))
						SqlCommand.Parameters.Add(New SqlParameter("@AutoGeneratePeriodTimeUnit", DBNull.Value))
					Else
						' When skipping, the column is left out of both the parameters and
						' fieldNames. An UPDATE then keeps the stored value, and an INSERT leaves
						' the column to the table default.
						If SkipChangingNextPlannedGenerationDateTime = False Then
							SqlCommand.Parameters.Add(New SqlParameter("@NextPlannedGenerationDateTime", NETToDBType(job.NextPlannedGenerationDateTime)))
							fieldNames.Add("NextPlannedGenerationDateTime")
						End If

						If job.AutoGeneratePeriodDuration <> 0 Then
							SqlCommand.Parameters.Add(New SqlParameter("@AutoGeneratePeriodDuration", job.AutoGeneratePeriodDuration))
							SqlCommand.Parameters.Add(New SqlParameter("@AutoGeneratePeriodTimeUnit", CInt(job.AutoGeneratePeriodTimeUnit)))
						Else
							SqlCommand.Parameters.Add(New SqlParameter("@AutoGeneratePeriodDuration", DBNull.Value))
							SqlCommand.Parameters.Add(New SqlParameter("@AutoGeneratePeriodTimeUnit", DBNull.Value))
						End If
					End If
					' These two names are added after both branches, because each branch binds
					' both parameters.
					fieldNames.Add("AutoGeneratePeriodDuration")
					fieldNames.Add("AutoGeneratePeriodTimeUnit")

					SqlCommand.Parameters.Add(New SqlParameter("@MaximumStoredReportsCount", job.MaximumStoredReportsCount))
					fieldNames.Add("MaximumStoredReportsCount")

					SqlCommand.Parameters.Add(New SqlParameter("@SendReportsToEmail", NETToDBType(job.SendReportsToEmail)))
					fieldNames.Add("SendReportsToEmail")

					' For example, fieldNames {Name, PeriodType} gives "INSERT INTO ReportJobs
					' (Name, PeriodType) VALUES (@Name, @PeriodType)".
					If CreateNew Then
						SqlCommand.CommandText = String.Format("INSERT INTO ReportJobs ({0}) VALUES ({1})", _
													 String.Join(", ", CType(fieldNames.ToArray(GetType(String)), String())), "@" & String.Join(", @", CType(fieldNames.ToArray(GetType(String)), String())))
					Else
						' @Id is bound only for an UPDATE, and it is kept out of fieldNames so
						' that Id itself is never set.
						SqlCommand.Parameters.Add(New SqlParameter("@Id", job.Id))

						Dim ParamString As String = ""
						For i As Integer = 0 To fieldNames.Count - 1
							ParamString += CStr(fieldNames(i)) & "=@" & CStr(fieldNames(i))
							If i <> fieldNames.Count - 1 Then
								ParamString += ", "
							End If
						Next

						SqlCommand.CommandText = String.Format("UPDATE ReportJobs SET {0} WHERE Id=@Id", ParamString)
					End If
					SqlCommand.ExecuteNonQuery()

					transaction.Commit()
				Catch ex As Exception
					' Rollback comes before the error is examined, so the Stats cleanup runs
					' outside the failed transaction.
					transaction.Rollback()

					If TypeOf ex Is SqlException Then
						Dim sqlEx As SqlException
						sqlEx = CType(ex, SqlException)
						' SQL Server errors 1101 and 1105 report that a filegroup ran out of
						' space, so old Stats rows are deleted and the whole save is retried.
						' AlreadyRetriedAfterStatsCleanup caps this at one retry per call. Any other
						' error is rethrown after rollback.
						If sqlEx.Number = 1101 OrElse sqlEx.Number = 1105 Then
							If AlreadyRetriedAfterStatsCleanup = False Then
								If DeleteOldRecordsInStatsTable() Then
									DeleteAndTryAgain = True
									AlreadyRetriedAfterStatsCleanup = True
								End If
							End If
						End If
					End If

					' A bare Throw rethrows the original exception with its stack trace whenever
					' no retry was set up.
					If Not DeleteAndTryAgain Then
						Throw
					End If
				Finally
					' The transaction is closed after every attempt, including the attempt that
					' sets up a retry.
					transaction.Close()
				End Try
			Loop While DeleteAndTryAgain
		End SyncLock

		'Reflect all changes in scheduled run timer.
		BWReportsService.Instance.UpdateScheduledJobRunTimer()
	End Sub

	''' <summary>
	''' Deletes a job, its reports and their data tables in one transaction. A Running report makes
	''' Reports_Remove_Int throw, so the whole removal rolls back.
	''' </summary>
	Public Shared Sub ReportJobs_Remove(ByVal Id As Integer)
		SyncLock GetType(ReportJobsLocker)
			Dim transaction As New MySqlTransaction
			Try
				Dim SqlCommand As SqlCommand
				SqlCommand = transaction.CreateCommand()

				SqlCommand.CommandText = "SELECT * FROM Reports WHERE ReportJobId=@1"
				' The adapter keeps a reference to the command, so parameters added after it is
				' built still apply when Fill runs.
				Dim da As SqlDataAdapter = New SqlDataAdapter(SqlCommand)
				SqlCommand.Parameters.Clear()
				SqlCommand.Parameters.Add(New SqlParameter("@1", Id))
				Dim ds As DataSet = New DataSet()
				da.Fill(ds)

				'Remove all corresponding reports (and all their data).
				For Each dr As DataRow In ds.Tables(0).Rows
					' The rows were fully loaded into ds first. This matters because
					' Reports_Remove_Int overwrites the text and parameters of the shared command
					' on each call.
					Dim report As New Report
					report.Fill(dr)
					Reports_Remove_Int(report.ReportId, SqlCommand)
				Next

				'Finally remove report job itself.
				SqlCommand.CommandText = "DELETE FROM ReportJobs WHERE Id=@1"
				SqlCommand.Parameters.Clear()
				SqlCommand.Parameters.Add(New SqlParameter("@1", Id))
				SqlCommand.ExecuteNonQuery()

				transaction.Commit()
			Catch ex As Exception
				transaction.Rollback()
				Throw
			Finally
				transaction.Close()
			End Try
		End SyncLock
	End Sub

	''' <summary>
	''' Takes the same lock as the job methods, so it never reads while a report is being inserted
	''' or removed.
	''' </summary>
	Public Shared Function Reports_GetAll() As Report()
		SyncLock GetType(ReportJobsLocker)
			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM Reports", Nothing)

			Reports_GetAll = New Report(ds.Tables(0).Rows.Count - 1) {}
			For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
				Dim report As New Report
				report.Fill(ds.Tables(0).Rows(i))
				Reports_GetAll.SetValue(report, i)
			Next
		End SyncLock
	End Function

	''' <summary>
	''' Public wrapper that gives Reports_Remove_Int its own transaction and the shared lock.
	''' </summary>
	Public Shared Sub Reports_Remove(ByVal ReportId As Integer)
		SyncLock GetType(ReportJobsLocker)
			Dim transaction As New MySqlTransaction
			Try
				Dim SqlCommand As SqlCommand
				SqlCommand = transaction.CreateCommand()
				Reports_Remove_Int(ReportId, SqlCommand)
				transaction.Commit()
			Catch ex As Exception
				transaction.Rollback()
				Throw
			Finally
				transaction.Close()
			End Try
		End SyncLock
	End Sub

	''' <summary>Removes report with all its data.</summary>
	Private Shared Sub Reports_Remove_Int(ByVal ReportId As Integer, ByVal myCommand As SqlCommand)
		' Runs inside the caller's transaction through the command passed in, so the caller must
		' hold the lock and commit or roll back. It throws if the report is missing or Running.
		myCommand.CommandText = "SELECT * FROM Reports WHERE ReportId=@1"
		Dim da As New SqlDataAdapter(myCommand)
		myCommand.Parameters.Clear()
		myCommand.Parameters.Add(New SqlParameter("@1", ReportId))
		Dim ds As New DataSet
		da.Fill(ds)
		If ds.Tables(0).Rows.Count = 0 Then
			Throw New MyException("Report not found.")
		End If

		Dim report As New Report
		report.Fill(ds.Tables(0).Rows(0))
		' Refusing Running reports keeps a data table from being dropped while generation may
		' still be using it.
		If report.Status = ReportStatus.Running Then
			Throw New MyException("Running report cannot be deleted.")
		End If

		'Remove data table.
		Dim TableName As String = "ReportData_" & ReportId
		' The table name comes from the integer ReportId; for example, 42 gives ReportData_42. The
		' OBJECT_ID check with type 'U' makes a missing table a no-op rather than an error.
		myCommand.CommandText = String.Format("IF OBJECT_ID('{0}','U') IS NOT NULL DROP TABLE {0}", TableName)
		myCommand.Parameters.Clear()
		myCommand.ExecuteNonQuery()

		'Remove report.
		myCommand.CommandText = "DELETE FROM Reports WHERE ReportId=@1"
		' The data table is dropped before the Reports row is deleted, and both are in the same
		' transaction.
		myCommand.Parameters.Clear()
		myCommand.Parameters.Add(New SqlParameter("@1", ReportId))
		myCommand.ExecuteNonQuery()
	End Sub

	''' <summary>
	''' Only a Failed report can be re-run. It is reset to Running with a new start time, and its
	''' finish time and error message are cleared.
	''' </summary>
	Public Shared Sub Reports_ReRun(ByVal ReportId As Integer)
		SyncLock GetType(ReportJobsLocker)
			Dim transaction As New MySqlTransaction
			Try
				Dim SqlCommand As SqlCommand
				SqlCommand = transaction.CreateCommand()

				SqlCommand.CommandText = "SELECT * FROM Reports WHERE ReportId=@1"
				Dim da As SqlDataAdapter = New SqlDataAdapter(SqlCommand)
				SqlCommand.Parameters.Clear()
				SqlCommand.Parameters.Add(New SqlParameter("@1", ReportId))
				Dim ds As DataSet = New DataSet()
				da.Fill(ds)
				If ds.Tables(0).Rows.Count = 0 Then
					Throw New MyException("Report not found.")
				End If

				Dim report As New Report
				report.Fill(ds.Tables(0).Rows(0))
				' Reports in any other status, Running and Succeeded included, are rejected.
				If report.Status <> ReportStatus.Failed Then
					Throw New MyException("Only failed report can be re-run.")
				End If

				SqlCommand.CommandText = "UPDATE Reports SET Status=@1, GenerationStarted=@2, GenerationFinished=@3, GenerationErrorMsg=@4 WHERE ReportId=@5"
				SqlCommand.Parameters.Clear()
				SqlCommand.Parameters.Add(New SqlParameter("@1", CInt(ReportStatus.Running)))
				SqlCommand.Parameters.Add(New SqlParameter("@2", Date.Now))
				SqlCommand.Parameters.Add(New SqlParameter("@3", DBNull.Value))
				SqlCommand.Parameters.Add(New SqlParameter("@4", DBNull.Value))
				SqlCommand.Parameters.Add(New SqlParameter("@5", ReportId))
				SqlCommand.ExecuteNonQuery()

				transaction.Commit()
			Catch ex As Exception
				transaction.Rollback()
				Throw
			Finally
				transaction.Close()
			End Try
		End SyncLock
		' Runs after the lock is released and the update is committed, so CheckPendingReports
		' reads the report as Running.
		CheckPendingReports()
	End Sub

	''' <summary>
	''' Takes no lock and only forwards the cancel request to ReportGeneration.
	''' </summary>
	Public Shared Sub Reports_Stop(ByVal ReportId As Integer)
		ReportGeneration.CancelReportGeneration(ReportId)
	End Sub

	'Starts new report generation.
	Public Shared Sub StartReportGeneration(ByVal ReportJobId As Integer, ByVal AssumedGenerationDate As Date, _
	 ByVal ChangeNextPlannedGenerationDateTime As Boolean, ByVal NextPlannedGenerationDateTime As Date)

		' Inserts a Running report row for the job, with the period worked out from
		' AssumedGenerationDate. It can move the job's next planned time, trim old reports to
		' MaximumStoredReportsCount, and then start pending reports. The whole transaction is
		' retried once after a Stats cleanup if the filegroup is full.
		Dim AlreadyRetriedAfterStatsCleanup As Boolean
		AlreadyRetriedAfterStatsCleanup = False

		SyncLock GetType(ReportJobsLocker)
			Dim DeleteAndTryAgain As Boolean
			Do
				DeleteAndTryAgain = False

				' The rollback undoes the inserted report row, so a retry never leaves a
				' duplicate.
				Dim transaction As New MySqlTransaction
				Try
					Dim SqlCommand As SqlCommand
					SqlCommand = transaction.CreateCommand()

					SqlCommand.CommandText = "SELECT * FROM ReportJobs WHERE Id=@1"
					Dim da As SqlDataAdapter = New SqlDataAdapter(SqlCommand)
					SqlCommand.Parameters.Clear()
					SqlCommand.Parameters.Add(New SqlParameter("@1", ReportJobId))
					Dim ds As DataSet = New DataSet()
					da.Fill(ds)
					If ds.Tables(0).Rows.Count = 0 Then
						Throw New MyException("Report job not found.")
					End If

					Dim ReportJob As New ReportJob
					ReportJob.Fill(ds.Tables(0).Rows(0))

					' Week periods use the first day of the week from the current culture, and the
					' same value is stored on the report.
					Dim FirstDayOfWeek As DayOfWeek
					FirstDayOfWeek = System.Globalization.DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek

					SqlCommand.CommandText = "INSERT INTO Reports " & _
					 "(Status, GenerationStarted, ReportJobId, ReportJobName, PeriodFrom, PeriodTo, WantedData, " & _
					 "GroupingField, IncludeGraphs, ResultEntriesLimit, SortingField, FirstDayOfWeek, ScheduledRun) VALUES " & _
					 "(@1, @2, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12, @13)"
					SqlCommand.Parameters.Clear()
					SqlCommand.Parameters.Add(New SqlParameter("@1", CInt(ReportStatus.Running)))
					SqlCommand.Parameters.Add(New SqlParameter("@2", Date.Now))
					SqlCommand.Parameters.Add(New SqlParameter("@3", ReportJob.Id))
					SqlCommand.Parameters.Add(New SqlParameter("@4", ReportJob.Name))
					Dim PeriodFrom, PeriodTo As Date
					If ReportJob.PeriodType = PeriodTypeEnum.StaticPeriod Then
						MyAssert(ReportJob.StaticPeriodFrom <> Nothing)
						MyAssert(ReportJob.StaticPeriodTo <> Nothing)
						MyAssert(ReportJob.StaticPeriodFrom < ReportJob.StaticPeriodTo)
						PeriodFrom = ReportJob.StaticPeriodFrom
						PeriodTo = ReportJob.StaticPeriodTo
					Else
						MyAssert(AssumedGenerationDate <> Nothing)
						MyAssert(ReportJob.DynamicPeriodDuration > 0)
						' A dynamic period ends at a boundary at or before AssumedGenerationDate
						' and reaches back DynamicPeriodDuration units.
						Select Case ReportJob.DynamicPeriodTimeUnit
							Case TimeUnitEnum.Day
								PeriodTo = DateOnly(AssumedGenerationDate)
								PeriodFrom = PeriodTo.AddDays(-ReportJob.DynamicPeriodDuration)
							' For example, with a Monday week start, a Thursday generation date
							' and a duration of 2, PeriodTo steps back to that Monday and
							' PeriodFrom is 14 days earlier.
							Case TimeUnitEnum.Week
								PeriodTo = DateOnly(AssumedGenerationDate)
								While PeriodTo.DayOfWeek <> FirstDayOfWeek
									PeriodTo = PeriodTo.AddDays(-1)
								End While
								PeriodFrom = PeriodTo.AddDays(-ReportJob.DynamicPeriodDuration * 7)
							' For example, a generation date on the 17th with a duration of 3
							' gives PeriodTo as the 1st of that month and PeriodFrom as the 1st of
							' three months earlier.
							Case TimeUnitEnum.Month
								PeriodTo = New Date(AssumedGenerationDate.Year, AssumedGenerationDate.Month, 1)
								PeriodFrom = PeriodTo.AddMonths(-ReportJob.DynamicPeriodDuration)
							Case Else
								Throw New MyException("Unknown time unit.")
						End Select
					End If
					SqlCommand.Parameters.Add(New SqlParameter("@5", PeriodFrom))
					SqlCommand.Parameters.Add(New SqlParameter("@6", PeriodTo))

					MyAssert(ReportJob.WantedData <> 0)
					SqlCommand.Parameters.Add(New SqlParameter("@7", ReportJob.WantedData))

					If ReportJob.GroupingField <> GroupingFieldEnum.None Then
						SqlCommand.Parameters.Add(New SqlParameter("@8", CInt(ReportJob.GroupingField)))
					Else
						SqlCommand.Parameters.Add(New SqlParameter("@8", DBNull.Value))
					End If

					SqlCommand.Parameters.Add(New SqlParameter("@9", ReportJob.IncludeGraphs))

					If ReportJob.ResultEntriesLimit <> 0 Then
						SqlCommand.Parameters.Add(New SqlParameter("@10", ReportJob.ResultEntriesLimit))
					Else
						SqlCommand.Parameters.Add(New SqlParameter("@10", DBNull.Value))
					End If

					If ReportJob.SortingField <> Integer.MinValue Then
						SqlCommand.Parameters.Add(New SqlParameter("@11", ReportJob.SortingField))
					Else
						SqlCommand.Parameters.Add(New SqlParameter("@11", DBNull.Value))
					End If

					' ChangeNextPlannedGenerationDateTime is also what marks the report as a
					' scheduled run, in the ScheduledRun column.
					SqlCommand.Parameters.Add(New SqlParameter("@12", FirstDayOfWeek))

					SqlCommand.Parameters.Add(New SqlParameter("@13", ChangeNextPlannedGenerationDateTime))

					SqlCommand.ExecuteNonQuery()

					If ChangeNextPlannedGenerationDateTime Then
						SqlCommand.CommandText = "UPDATE ReportJobs SET AutoGenerate=@1, NextPlannedGenerationDateTime=@2 WHERE Id=@3"
						SqlCommand.Parameters.Clear()
						' An empty (Nothing) next time turns AutoGenerate off, so a job with no
						' repeat period stops after this run.
						SqlCommand.Parameters.Add(New SqlParameter("@1", NextPlannedGenerationDateTime <> Nothing))
						SqlCommand.Parameters.Add(New SqlParameter("@2", NETToDBType(NextPlannedGenerationDateTime)))
						SqlCommand.Parameters.Add(New SqlParameter("@3", ReportJobId))
						SqlCommand.ExecuteNonQuery()
					End If

					' A MaximumStoredReportsCount of 0 means reports are kept without limit.
					If ReportJob.MaximumStoredReportsCount <> 0 Then
						' The subquery keeps the N highest ReportIds of this job, and that
						' includes the row just inserted in this transaction. For example, with N
						' = 5, every older report that is not Running is removed. Running reports
						' are left out because Reports_Remove_Int would throw on them.
						SqlCommand.CommandText = String.Format( _
						 "SELECT ReportId FROM Reports WHERE Status <> @1 AND ReportJobId = @2 AND ReportId NOT IN " & _
						 "(SELECT TOP {0} ReportId FROM Reports " & _
						 " WHERE ReportJobId = @2 " & _
						 " ORDER BY ReportId DESC)", ReportJob.MaximumStoredReportsCount)
						Dim daOldReports As SqlDataAdapter = New SqlDataAdapter(SqlCommand)
						SqlCommand.Parameters.Clear()
						SqlCommand.Parameters.Add(New SqlParameter("@1", CInt(ReportStatus.Running)))
						SqlCommand.Parameters.Add(New SqlParameter("@2", ReportJob.Id))
						Dim dsOldReports As DataSet = New DataSet()
						daOldReports.Fill(dsOldReports)

						'Remove old reports.
						For Each dr As DataRow In dsOldReports.Tables(0).Rows
							' The IDs come from the already-filled dsOldReports, so reusing
							' SqlCommand inside Reports_Remove_Int does not disturb the loop.
							Dim ReportId As Integer
							ReportId = CInt(dr("ReportId"))
							Reports_Remove_Int(ReportId, SqlCommand)
						Next
					End If

					transaction.Commit()
				Catch ex As Exception
					transaction.Rollback()

					If TypeOf ex Is SqlException Then
						Dim sqlEx As SqlException
						sqlEx = CType(ex, SqlException)
						' This is handled the same way as in ReportJobs_Save. The retry repeats
						' everything from reading the job onward.
						If sqlEx.Number = 1101 OrElse sqlEx.Number = 1105 Then
							If AlreadyRetriedAfterStatsCleanup = False Then
								If DeleteOldRecordsInStatsTable() Then
									DeleteAndTryAgain = True
									AlreadyRetriedAfterStatsCleanup = True
								End If
							End If
						End If
					End If

					If Not DeleteAndTryAgain Then
						Throw
					End If
				Finally
					transaction.Close()
				End Try
			Loop While DeleteAndTryAgain
		End SyncLock

		' When called from CheckScheduledReportJobRuns, the outer lock is still held here.
		CheckPendingReports()
	End Sub

	'Starts report generation if necessary.
	Friend Shared Sub CheckPendingReports()
		' Collects every report in Running status and passes them all to ReportGeneration in one
		' call.
		SyncLock GetType(ReportJobsLocker)
			'Start pending report (if any).
			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM Reports WHERE Status=@1", CInt(ReportStatus.Running))
			Dim reports As Report()
			reports = New Report(ds.Tables(0).Rows.Count - 1) {}
			For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
				reports(i) = New Report
				reports(i).Fill(ds.Tables(0).Rows(i))
			Next

			' ReportGeneration is not called when nothing is pending.
			If reports.Length <> 0 Then
				ReportGeneration.StartGeneration(reports)
			End If
		End SyncLock
	End Sub

	'Checks scheduled report jobs and starts their launching if necessary.
	Friend Shared Sub CheckScheduledReportJobRuns()
		' Runs every auto-generating job whose planned time has passed, and moves its planned time
		' forward by one repeat period.
		SyncLock GetType(ReportJobsLocker)
			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM ReportJobs WHERE AutoGenerate=1", Nothing)
			For Each dr As DataRow In ds.Tables(0).Rows
				Dim ReportJob As New ReportJob
				ReportJob.Fill(dr)

				' An empty (Nothing) planned time is skipped, so a job with AutoGenerate set but
				' no time never fires.
				If ReportJob.NextPlannedGenerationDateTime <> Nothing AndAlso ReportJob.NextPlannedGenerationDateTime < Date.Now Then
					'Calculate next generation date.
					Dim NextNextPlannedGenerationDateTime As Date
					' A repeat duration of 0 makes the next time Nothing, and
					' StartReportGeneration then turns AutoGenerate off.
					If ReportJob.AutoGeneratePeriodDuration = 0 Then
						NextNextPlannedGenerationDateTime = Nothing
					Else
						Select Case ReportJob.AutoGeneratePeriodTimeUnit
							Case TimeUnitEnum.Day
								' The period is added to the planned time, not to the current
								' time. If several periods were missed, the new time can still be
								' in the past and will fire on a later check.
								NextNextPlannedGenerationDateTime = ReportJob.NextPlannedGenerationDateTime.AddDays(ReportJob.AutoGeneratePeriodDuration)
							Case TimeUnitEnum.Week
								NextNextPlannedGenerationDateTime = ReportJob.NextPlannedGenerationDateTime.AddDays(ReportJob.AutoGeneratePeriodDuration * 7)
							Case TimeUnitEnum.Month
								NextNextPlannedGenerationDateTime = ReportJob.NextPlannedGenerationDateTime.AddMonths(ReportJob.AutoGeneratePeriodDuration)
							Case Else
								Throw New MyException("Unknown time unit.")
						End Select
					End If

					' The planned time, not the current time, is what the dynamic report period is
					' computed from.
					StartReportGeneration(ReportJob.Id, ReportJob.NextPlannedGenerationDateTime, True, NextNextPlannedGenerationDateTime)
				End If
			Next
		End SyncLock
	End Sub

	'Returns nearest date of scheduled run time. If not found then DateTime.MaxValue is returned.
	Friend Shared Function GetNearestScheduledReportJobRunDate() As Date
		' Returns the earliest set planned time among the auto-generating jobs, or
		' DateTime.MaxValue if there are none. The result can already be in the past.
		SyncLock GetType(ReportJobsLocker)
			Dim NearestTime As Date
			NearestTime = DateTime.MaxValue

			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM ReportJobs WHERE AutoGenerate=1", Nothing)
			For Each dr As DataRow In ds.Tables(0).Rows
				Dim ReportJob As New ReportJob
				ReportJob.Fill(dr)

				' Unset (Nothing) times are ignored, so they cannot count as the minimum Date.
				If ReportJob.NextPlannedGenerationDateTime <> Nothing AndAlso ReportJob.NextPlannedGenerationDateTime < NearestTime Then
					NearestTime = ReportJob.NextPlannedGenerationDateTime
				End If
			Next

			GetNearestScheduledReportJobRunDate = NearestTime
		End SyncLock
	End Function

	'Checks if report is successfully completed. If true then it's data is returned. If false then throws an MyException.
	Friend Shared Function GetCompletedReport(ByVal ReportId As Integer) As Report
		' Throws unless the report exists and its status is Succeeded, so callers get only
		' finished report data.
		SyncLock GetType(ReportJobsLocker)
			Dim ds As DataSet
			ds = DBProxy.SelectRecords("SELECT * FROM Reports WHERE ReportId=@1", ReportId)
			If ds.Tables(0).Rows.Count = 0 Then
				Throw New MyException("Report not found.")
			End If

			GetCompletedReport = New Report
			GetCompletedReport.Fill(ds.Tables(0).Rows(0))
			' A report in any status other than Succeeded is rejected.
			If GetCompletedReport.Status <> ReportStatus.Succeeded Then
				Throw New MyException("Report is not successfully completed.")
			End If
		End SyncLock
	End Function

	''' <summary>Deletes old records in stats table to free up space in database (at most once per hour).</summary>
	''' <returns>False if there was nothing to delete or deletion failed, otherwise true.</returns>
	Public Shared Function DeleteOldRecordsInStatsTable() As Boolean
		' Removes the oldest 5% of Stats rows at most once per hour, and then defragments the
		' index.
		SyncLock GetType(DeleteOldRecordsLocker)
			' Within an hour of the last cleanup, the body is skipped and True is still returned,
			' so a caller retries without a new deletion.
			If Date.Now.Subtract(LastTimeOldRecordsDeleted).TotalHours > 1 Then

				Try
					Dim transaction As New MySqlTransaction
					Try
						Dim SqlCommand As SqlCommand
						SqlCommand = transaction.CreateCommand()
						' 21600 seconds is six hours, which leaves time for COUNT and DELETE on a
						' large table.
						SqlCommand.CommandTimeout = 21600

						'Get number of rows in Stats table.
						SqlCommand.CommandText = "SELECT COUNT(*) AS RowCnt FROM Stats"
						Dim da As SqlDataAdapter = New SqlDataAdapter(SqlCommand)
						Dim ds As DataSet = New DataSet()
						da.Fill(ds)

						Dim RowsInStatsTable As Long
						RowsInStatsTable = CLng(ds.Tables(0).Rows(0)("RowCnt"))

						'Figure out how many rows (5%) we should delete.
						Dim HowManyRowsToDelete As Long
						' Integer division: 1,000,000 rows gives 50,000 to delete, and fewer than
						' 20 rows gives 0.
						HowManyRowsToDelete = RowsInStatsTable \ 20

						' Returning here passes through the Finally that closes the transaction.
						' LastTimeOldRecordsDeleted is not updated, so the next call tries again.
						If HowManyRowsToDelete = 0 Then
							'Just in case there are 0 rows in Stats table.
							Return False
						End If

						'Get maximum date for rows that should be deleted.
						Dim DeleteTillDate As Date
						' Finds the newest timestamp among the N oldest rows. The DELETE uses
						' "<=", so rows that share that timestamp go too, and more than N rows can
						' be removed.
						SqlCommand.CommandText = "SELECT MAX(PeriodStartTimeGMT) AS DeleteTillDate " & _
						 String.Format("FROM (SELECT TOP {0} PeriodStartTimeGMT FROM Stats ORDER BY PeriodStartTimeGMT) AS DummyTable", _
						 HowManyRowsToDelete)
						da = New SqlDataAdapter(SqlCommand)
						ds = New DataSet()
						da.Fill(ds)

						DeleteTillDate = CDate(ds.Tables(0).Rows(0)("DeleteTillDate"))

						'Delete first portion of oldest records.
						SqlCommand.CommandText = "DELETE FROM Stats WITH (TABLOCK) WHERE PeriodStartTimeGMT <= @1"
						SqlCommand.Parameters.Clear()
						SqlCommand.Parameters.Add(New SqlParameter("@1", DeleteTillDate))
						SqlCommand.ExecuteNonQuery()

						transaction.Commit()

						' The log entry is written only after a successful commit.
						BWReportsService.Instance.EventLog.WriteEntry(String.Format( _
						 "Old stats records (till {0}) were successfully deleted to free up some space in database.", _
						 DeleteTillDate.ToLocalTime().ToShortDateString()), EventLogEntryType.Information)
					Catch ex As Exception
						transaction.Rollback()
						Throw
					Finally
						transaction.Close()
					End Try
				Catch ex As Exception
					' Failures are logged and reported as False rather than thrown. Save callers
					' then rethrow their original SQL error.
					BWReportsService.Instance.EventLog.WriteEntry( _
					 "Failed to delete old stats records to free up some space in database." & vbNewLine & _
					 ex.ToString(), EventLogEntryType.Error)
					Return False
				End Try

				'Now that some rows in Stats table were deleted fragmentation index is set and we should defrag the index.
				DefragIndexInStatsTable()

				' The throttle clock moves only after a successful deletion.
				LastTimeOldRecordsDeleted = Date.Now
			End If
		End SyncLock

		' Also reached when the hourly throttle skips the body.
		Return True
	End Function

	''' <summary>Defragments index in Stats table if necessary.</summary>
	Public Shared Sub DefragIndexInStatsTable()
		' Runs outside a transaction on its own connection. Any error is logged and never
		' rethrown.
		Try
			Dim mysqlConnection As New MySqlConnection
			Try
				Dim SqlCommand As SqlCommand
				SqlCommand = mysqlConnection.CreateCommand()
				SqlCommand.CommandTimeout = 21600

				' FAST mode still returns LogicalFragmentation, which is a percentage. A result
				' with no rows means there is nothing to check.
				SqlCommand.CommandText = "DBCC SHOWCONTIG (Stats) WITH TABLERESULTS, FAST, NO_INFOMSGS"
				Dim da As SqlDataAdapter = New SqlDataAdapter(SqlCommand)
				Dim ds As DataSet = New DataSet()
				da.Fill(ds)
				If ds.Tables(0).Rows.Count = 0 Then
					Return
				End If

				Dim LogicalFragmentation As Double
				LogicalFragmentation = CDbl(ds.Tables(0).Rows(0)("LogicalFragmentation"))
				' IX_Stats is defragmented only when logical fragmentation is above 10 percent.
				' Database id 0 means the current database.
				If LogicalFragmentation > 10.0 Then
					SqlCommand.CommandText = "DBCC INDEXDEFRAG (0, Stats, IX_Stats) WITH NO_INFOMSGS"
					SqlCommand.ExecuteNonQuery()
				End If
			Finally
				mysqlConnection.Close()
			End Try
		Catch ex As Exception
			BWReportsService.Instance.EventLog.WriteEntry( _
			 "Failed to defragment index in stats table." & vbNewLine & _
			 ex.ToString(), EventLogEntryType.Error)
		End Try
	End Sub

	''' <summary>Returns property's value or Nothing if value was not found.</summary>
	Public Shared Function GetPropValue(ByVal PropName As String) As String
		' Takes no lock. A missing property returns Nothing, and the first row is used if there
		' are several.
		Dim ds As DataSet
		ds = DBProxy.SelectRecords("SELECT PropValue FROM Props WHERE PropName=@1", PropName)
		If ds.Tables(0).Rows.Count <> 0 Then
			Return CStr(DBToNETType(ds.Tables(0).Rows(0)("PropValue")))
		End If
		Return Nothing
	End Function
End Class
