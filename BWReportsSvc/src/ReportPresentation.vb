' Builds the HTML page and the graph images for one completed traffic report. It loads an HTML
' template that sits next to the entry executable, reads the report's rows from the table
' "ReportData_" plus the report id, and folds those rows into per-item accumulators
' (SingleItemData holding TrafficBytes). It then fills or strips the template blocks marked by
' "<!-- BEGIN name -->" and "<!-- END name -->" comments. GetReportHtml drives the whole flow:
' BuildReportDataQueryString supplies the ordered SQL, InsertTrafficData writes the totals and
' DrawGraphs renders the sparklines. The sparklines are returned through the Images array, and the
' HTML refers to them by their index. Every block helper locates its text by the marker comments,
' so all template edits must happen before the final pass that deletes those markers, collapses
' blank lines and drops empty class attributes.
Imports System.Net
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Environment
Imports System.Reflection
Imports System.Globalization
Imports System.Data.SqlClient


''' <summary>
''' Holds no instance state: the entry point and helpers are Shared, and the nested classes carry
''' per-call data only.
''' </summary>
Public Class ReportPresentation
    ''' <summary>
    ''' Height in pixels of every sparkline. Values are scaled onto rows 0 to 16, so an item's peak
    ''' reaches the top edge and zero lies on the bottom row.
    ''' </summary>
    Private Const c_GraphImgHeight As Integer = 17
    ''' <summary>
    ''' Passed to each ReportImage. ReportImage.GetDotNetImageFormat turns it into the encoder used
    ''' when the bitmap is saved.
    ''' </summary>
    Private Const c_GraphImgFormat As ReportImageFormat = ReportImageFormat.Png

    ''' <summary>
    ''' Images is filled in the order DrawGraphs appends pictures: the Others row, then the Total
    ''' row, then the item rows. Each "{ImgIndex}" written into the HTML is a position in that
    ''' array.
    ''' </summary>
    Public Shared Function GetReportHtml(ByVal ReportId As Integer, ByRef Images() As ReportImage) As String

        ' The report's settings (grouping, sorting, wanted data bits, period, graph flag) steer
        ' every later branch.
        Dim rpt As Report = Functions.GetCompletedReport(ReportId)

        ' Loading template
        Dim BwRepSvcDir As String = System.IO.Path.GetDirectoryName([Assembly].GetEntryAssembly().Location)
        ' The template path is fixed to the directory of the entry assembly. A missing file raises
        ' MyException before any database work starts.
        Dim templateFilename As String = BwRepSvcDir & "\ReportTemplate.htm"

        If Not File.Exists(templateFilename) Then Throw New MyException("Report template file not found.")

        Dim rdr As New StreamReader(templateFilename)
        Dim tmpl As String = rdr.ReadToEnd()
        rdr.Close()


        ' Preparing variables
        Dim GroupedColumns() As String = New String() {}
        ' GroupedColumns names both the SQL columns that form an item key and the "{Name}"
        ' placeholders filled in item rows. It stays empty for None and for the time groupings,
        ' which key on PeriodChunkIndex instead.
        Select Case rpt.GroupingField
            Case GroupingFieldEnum.ClientIP
                GroupedColumns = New String() {"ClientIP"}

            Case GroupingFieldEnum.ClientUserName
                GroupedColumns = New String() {"ClientUserName"}

            Case GroupingFieldEnum.ClientIP_ClientUserName
                GroupedColumns = New String() {"ClientIP", "ClientUserName"}

            Case GroupingFieldEnum.ShapingRule
                GroupedColumns = New String() {"ShapingRule"}

            Case GroupingFieldEnum.QuotaRule
                GroupedColumns = New String() {"QuotaRule"}
        End Select

        Dim graphWidth As Integer
        ' Only client, user and rule groupings with graphs enabled get one interval slot per
        ' period chunk. For example, a ReportPeriodChunkCount of 96 gives 96 slots per item and
        ' 96-pixel-wide images; every other case uses a single slot.
        If rpt.GroupingField < GroupingFieldEnum.Hour AndAlso rpt.IncludeGraphs Then
            graphWidth = rpt.ReportPeriodChunkCount
        Else
            graphWidth = 1
        End If

        ' Time groupings never draw graphs. Clearing the flag on rpt here also changes the later
        ' template decisions that read it.
        If rpt.GroupingField >= GroupingFieldEnum.Hour Then rpt.IncludeGraphs = False

        ' Each entry is a DictionaryEntry with a MyObjectArray key and a SingleItemData value.
        ' Entries are kept in reader order, which becomes the row order on the page; for time
        ' groupings the missing keys are later inserted in sorted position.
        Dim days As New ArrayList
        ' Created only when an excluded-items row arrives. If it stays Nothing, the "Others" row
        ' is removed from the template.
        Dim othersDataChunk As SingleItemData = Nothing
        ' Receives every row, excluded ones included. It feeds the Total row, the min/max rate
        ' rows and the average rate row.
        Dim sumDataChunk As New SingleItemData(graphWidth)

        Dim cmd As SqlCommand
        Dim conn As New MySqlConnection
        Dim reader As SqlDataReader = Nothing
        ' The Finally closes the reader and the connection even when the query or a conversion
        ' throws partway through.
        Try
            ' Query
            cmd = conn.CreateCommand()
            ' The query's ORDER BY fixes both the grouping below and the final row order.
            cmd.CommandText = BuildReportDataQueryString(rpt, GroupedColumns)

            reader = cmd.ExecuteReader()

            ' Inserting rows from query
            Dim currentDay As Integer
            Dim isExcList As Boolean
            Dim currentDataChunk As SingleItemData

            Dim wBytes As TrafficBytes

            While reader.Read()

                ' For client, user and rule groupings this is the x-position within the graph and
                ' must be below graphWidth, or AddBytes indexes past the slot array. For time
                ' groupings it is the item key itself.
                currentDay = reader("PeriodChunkIndex")
                ' Reset on every row, so a flag from an excluded row does not carry over to the
                ' next row.
                isExcList = False
                ' Client, user and rule groupings (ClientIP to QuotaRule) have a row-number
                ' column. IsExcludedItemsSum is read only when the query selected it, that is,
                ' when sorting by a traffic column with a result limit.
                If GroupingFieldEnum.None < rpt.GroupingField AndAlso rpt.GroupingField < GroupingFieldEnum.Hour Then
                    If rpt.SortingField >= 0 AndAlso rpt.ResultEntriesLimit <> 0 Then
                        isExcList = Utils.DBToNETType(reader("IsExcludedItemsSum"))
                    End If
                End If

                currentDataChunk = Nothing
                If Not isExcList Then
                    ' A fresh key is built for each row and compared by value through
                    ' MyObjectArray.Equals.
                    Dim itemKey As New MyObjectArray()
                    If rpt.GroupingField < GroupingFieldEnum.Hour Then
                        ' One element per grouped column, in GroupedColumns order. With grouping
                        ' None the array is empty, so every row equals the first entry's key and
                        ' all rows fold into a single item.
                        itemKey.objArray = New Object(GroupedColumns.Length - 1) {}
                        For i As Integer = 0 To GroupedColumns.Length - 1 Step 1
                            itemKey.objArray(i) = Utils.DBToNETType(reader(GroupedColumns(i)))
                        Next
                    Else
                        itemKey.objArray = New Object() {currentDay}
                    End If


                    ' Only the last entry is compared. This relies on the query returning all rows
                    ' of one key consecutively; a key that reappeared after a different key would
                    ' start a second entry.
                    If days.Count = 0 OrElse Not (CType(days(days.Count - 1), DictionaryEntry).Key.Equals(itemKey)) Then
                        Dim kvp As New DictionaryEntry()
                        kvp.Key = itemKey
                        kvp.Value = New SingleItemData(graphWidth)
                        days.Add(kvp)
                    End If
                    ' DictionaryEntry is a structure, but its Value refers to the SingleItemData
                    ' object. Adding through currentDataChunk therefore updates the accumulator
                    ' stored in the list.
                    currentDataChunk = CType(days(days.Count - 1), DictionaryEntry).Value

                Else
                    ' All excluded rows merge into one accumulator whatever their key. The
                    ' assertion confirms they only occur for client, user and rule groupings.
                    If othersDataChunk Is Nothing Then
                        Utils.MyAssert(rpt.GroupingField > GroupingFieldEnum.None AndAlso rpt.GroupingField < GroupingFieldEnum.Hour)
                        othersDataChunk = New SingleItemData(graphWidth)
                    End If
                    currentDataChunk = othersDataChunk
                End If


                ' Adding traffic data
                wBytes = New TrafficBytes()

                If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficOut) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficTotal) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficOut) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then

                    wBytes.SumTotalBytesSent = reader("SumTotalBytesSent")
                End If
                If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficIn) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficTotal) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficIn) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonCacheTrafficIn) Then

                    wBytes.SumTotalBytesRecvd = reader("SumTotalBytesRecvd")
                End If
                If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.CacheTrafficIn) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonCacheTrafficIn) Then

                    wBytes.SumCacheBytesRecvd = reader("SumCacheBytesRecvd")
                End If
                If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficOut) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficTotal) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficOut) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then

                    wBytes.SumQuotedBytesSent = reader("SumQuotedBytesSent")
                End If
                If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficIn) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficTotal) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficIn) OrElse _
                   Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then

                    wBytes.SumQuotedBytesRecvd = reader("SumQuotedBytesRecvd")
                End If

                ' For client, user and rule groupings the bytes go to the row's chunk slot; for
                ' example, a row with PeriodChunkIndex 5 adds to IntervalBytes(5) of both the item
                ' and the total. Time groupings have one slot, so everything lands in slot 0.
                If rpt.GroupingField < GroupingFieldEnum.Hour Then
                    currentDataChunk.AddBytes(currentDay, wBytes)
                    sumDataChunk.AddBytes(currentDay, wBytes)
                Else
                    currentDataChunk.AddBytes(0, wBytes)
                    sumDataChunk.AddBytes(0, wBytes)
                End If
            End While
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If
            conn.Close()
        End Try

        If rpt.GroupingField >= GroupingFieldEnum.Hour Then
            ' We have to be sure that returned values are zeroed if there were no data for
            ' such period. This is done by making period fit in weeks/days/hours. Since
            ' ReportGeneration returns valid results on GroupingBy.* query, we only need make our
            ' grouped results list completed.
            Utils.MyAssert(rpt.PeriodFrom.Hour = 0 AndAlso rpt.PeriodFrom.Minute = 0 AndAlso rpt.PeriodFrom.Second = 0 AndAlso rpt.PeriodFrom.Millisecond = 0)
            Utils.MyAssert(rpt.PeriodTo.Hour = 0 AndAlso rpt.PeriodTo.Minute = 0 AndAlso rpt.PeriodTo.Second = 0 AndAlso rpt.PeriodTo.Millisecond = 0)

            ' The range minVal to maxVal lists every key the grouping can produce. Keys absent
            ' from the data are inserted below as zero rows, which needs the list already sorted
            ' by chunk index (see the query's ORDER BY PeriodChunkIndex).
            Dim minVal, maxVal, curVal As Integer
            minVal = 0
            maxVal = -1
            ' Calendar groupings count how many steps from PeriodFrom reach the exclusive
            ' PeriodTo, and maxVal ends at that count minus one. For example, a Day grouping over
            ' a three-day period loops three times and yields keys 0 to 2.
            Dim dttime As DateTime = rpt.PeriodFrom
            Select Case rpt.GroupingField
                Case GroupingFieldEnum.Hour
                    Do While dttime < rpt.PeriodTo
                        maxVal += 1
                        dttime = dttime.AddHours(1)
                    Loop

                Case GroupingFieldEnum.Day
                    Do While dttime < rpt.PeriodTo
                        maxVal += 1
                        dttime = dttime.AddDays(1)
                    Loop

                Case GroupingFieldEnum.Week
                    Do While dttime < rpt.PeriodTo
                        maxVal += 1

                        ' Jumps a week ahead, then steps back to FirstDayOfWeek, so the first
                        ' bucket may be partial. For example, for a period starting on a Wednesday
                        ' with FirstDayOfWeek 1 (Monday), bucket 0 runs Wednesday to Sunday and
                        ' later buckets start on Mondays.
                        dttime = dttime.AddDays(7)
                        Do While CType(dttime.DayOfWeek, Integer) <> rpt.FirstDayOfWeek
                            dttime = dttime.AddDays(-1)
                        Loop
                    Loop


                Case GroupingFieldEnum.Month
                    Do While dttime < rpt.PeriodTo
                        maxVal += 1

                        ' Snaps to the first of the next month, so a period starting mid-month
                        ' still counts its first partial month as one bucket.
                        dttime = dttime.AddMonths(1)
                        dttime = New DateTime(dttime.Year, dttime.Month, 1)
                    Loop

                Case GroupingFieldEnum.Year
                    Do While dttime < rpt.PeriodTo
                        maxVal += 1

                        dttime = dttime.AddYears(1)
                        ' Same snapping for years: the first step from a mid-year start lands on
                        ' the first day of the following year.
                        dttime = New DateTime(dttime.Year, 1, 1)
                    Loop


                ' Cyclic groupings use fixed key ranges, whatever the period length: hours 0 to
                ' 23, weekday offsets 0 to 6, month days 1 to 31 and months 1 to 12.
                Case GroupingFieldEnum.DaytimeHour
                    minVal = 0
                    maxVal = 23

                Case GroupingFieldEnum.WeekDay
                    minVal = 0
                    maxVal = 6

                Case GroupingFieldEnum.MonthDay
                    minVal = 1
                    maxVal = 31

                Case GroupingFieldEnum.YearMonth
                    minVal = 1
                    maxVal = 12

                Case Else
                    Throw New MyException("Unknown grouping field.")
            End Select

            ' Pre-sizing the capacity avoids repeated reallocation while the missing keys are
            ' inserted.
            Dim newItemsCount As Integer = maxVal - minVal + 1
            If days.Capacity < newItemsCount Then
                days.Capacity = newItemsCount
            End If
            Dim comparator As New myTimeKeyComparerClass()

            Dim kvp As DictionaryEntry

            ' kvp is a reusable probe. It gets new key and value objects only when empty, and it
            ' is emptied after being inserted, so each inserted entry owns its own objects. A
            ' probe that found an existing key is simply reused with the next value.
            For curVal = minVal To maxVal Step 1
                If kvp.Key Is Nothing Then
                    Dim keyTmp As New MyObjectArray()
                    keyTmp.objArray = New Object() {Nothing}
                    kvp.Key = keyTmp
                    ' One slot matches graphWidth, which is 1 for every time grouping.
                    kvp.Value = New SingleItemData(1)
                End If
                CType(kvp.Key, MyObjectArray).objArray(0) = curVal

                ' A negative result is the bitwise complement of the insertion point, and Xor -1
                ' recovers it. For example, with keys {0, 2} and probe 1, BinarySearch returns -2,
                ' and -2 Xor -1 = 1, so the probe goes between them.
                Dim idx As Integer = days.BinarySearch(kvp, comparator)
                If idx < 0 Then
                    days.Insert((idx Xor -1), kvp)
                    kvp = Nothing
                End If
            Next
        End If

        ' Adding general data
        tmpl = tmpl.Replace("{ReportId}", rpt.ReportId)
        tmpl = tmpl.Replace("{ReportJobId}", rpt.ReportJobId)

        tmpl = tmpl.Replace("{GenerationStarted}", rpt.GenerationStarted.ToString())
        tmpl = tmpl.Replace("{GenerationFinished}", rpt.GenerationFinished.ToString())
        Dim genTime As TimeSpan = rpt.GenerationFinished.Subtract(rpt.GenerationStarted)
        ' Hours come from TotalHours truncated by Int, so long runs do not wrap at a day. For
        ' example, 1 day 2 h 3 min 5.12 s prints "26:03:05.120".
        tmpl = tmpl.Replace("{GenerationDuration}", _
                            String.Format("{0:00}:{1:00}:{2:00}.{3:000}", _
                                          CInt(Int(genTime.TotalHours)), _
                                          genTime.Minutes, _
                                          genTime.Seconds, _
                                          genTime.Milliseconds))
        ' Encoded so that characters such as < and & in the job name display as text instead of
        ' markup.
        tmpl = tmpl.Replace("{ReportJobName}", System.Web.HttpUtility.HtmlEncode(rpt.ReportJobName))

        tmpl = tmpl.Replace("{PeriodFrom}", rpt.PeriodFrom.ToShortDateString())
        ' PeriodTo is exclusive (all loops use < PeriodTo), so the page shows the day before it as
        ' the last included day.
        tmpl = tmpl.Replace("{PeriodTo}", rpt.PeriodTo.AddDays(-1).ToShortDateString())
        tmpl = tmpl.Replace("{PeriodDuration}", CInt(rpt.PeriodTo.Subtract(rpt.PeriodFrom).TotalDays))


        ' Bandwidth rate notice
        If rpt.IncludeGraphs Then
            ' Computing period interval which single pixel in graph images represent
            Dim timeIntervalPerPixel As TimeSpan = TimeSpan.FromDays(rpt.PeriodTo.Subtract(rpt.PeriodFrom).TotalDays / graphWidth)

            ' Records whether an earlier unit was written, so the later units get a ", " prefix.
            Dim nCount As Boolean = False
            Dim valStr As String

            ' ReplaceOrRemove with True fills the first "{Days}" found inside the
            ' BandwidthRateNotice block. If the value is zero, the Days sub-block is deleted
            ' instead.
            If timeIntervalPerPixel.Days <> 0 Then
                valStr = timeIntervalPerPixel.Days
                tmpl = ReplaceOrRemove(tmpl, "BandwidthRateNotice", "{Days}", valStr, True)
                nCount = True
            Else
                tmpl = RemoveSubBlock(tmpl, "BandwidthRateNotice", "Days")
            End If

            ' Hours is also written when it is zero but sits between a non-zero larger and a
            ' non-zero smaller unit. For example, 1 day 0 h 30 min produces "1", ", 0", ", 30",
            ' and the Seconds block is removed.
            If timeIntervalPerPixel.Hours <> 0 OrElse (timeIntervalPerPixel.Days <> 0 AndAlso _
                                                       (timeIntervalPerPixel.Minutes <> 0 OrElse timeIntervalPerPixel.Seconds <> 0)) Then
                valStr = timeIntervalPerPixel.Hours
                If nCount Then valStr = ", " & valStr
                tmpl = ReplaceOrRemove(tmpl, "BandwidthRateNotice", "{Hours}", valStr, True)
                nCount = True
            Else
                tmpl = RemoveSubBlock(tmpl, "BandwidthRateNotice", "Hours")
            End If

            If timeIntervalPerPixel.Minutes <> 0 OrElse ((timeIntervalPerPixel.Hours <> 0 OrElse timeIntervalPerPixel.Days <> 0) AndAlso _
                                                         timeIntervalPerPixel.Seconds <> 0) Then
                valStr = timeIntervalPerPixel.Minutes
                If nCount Then valStr = ", " & valStr
                tmpl = ReplaceOrRemove(tmpl, "BandwidthRateNotice", "{Minutes}", valStr, True)
                nCount = True
            Else
                tmpl = RemoveSubBlock(tmpl, "BandwidthRateNotice", "Minutes")
            End If

            If timeIntervalPerPixel.Seconds <> 0 Then
                valStr = timeIntervalPerPixel.Seconds
                If nCount Then valStr = ", " & valStr
                tmpl = ReplaceOrRemove(tmpl, "BandwidthRateNotice", "{Seconds}", valStr, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "BandwidthRateNotice", "Seconds")
            End If
        Else
            ' Without graphs there is no per-pixel interval, so the whole notice disappears.
            tmpl = RemoveTemplateBlock(tmpl, "BandwidthRateNotice")
        End If


        ' Conditionally removing template blocks
        tmpl = RemoveTemplateBlockIf(tmpl, "OverallColumn", rpt.GroupingField <> GroupingFieldEnum.None)
        tmpl = RemoveTemplateBlockIf(tmpl, "NoColumn", rpt.GroupingField = GroupingFieldEnum.None OrElse rpt.GroupingField >= GroupingFieldEnum.Hour)
        tmpl = RemoveTemplateBlockIf(tmpl, "ClientIPColumn", rpt.GroupingField <> GroupingFieldEnum.ClientIP AndAlso rpt.GroupingField <> GroupingFieldEnum.ClientIP_ClientUserName)
        tmpl = RemoveTemplateBlockIf(tmpl, "UserNameColumn", rpt.GroupingField <> GroupingFieldEnum.ClientUserName AndAlso rpt.GroupingField <> GroupingFieldEnum.ClientIP_ClientUserName)
        tmpl = RemoveTemplateBlockIf(tmpl, "ShapingRuleColumn", rpt.GroupingField <> GroupingFieldEnum.ShapingRule)
        tmpl = RemoveTemplateBlockIf(tmpl, "QuotaRuleColumn", rpt.GroupingField <> GroupingFieldEnum.QuotaRule)
        tmpl = RemoveTemplateBlockIf(tmpl, "TimeIntervalColumn", rpt.GroupingField < GroupingFieldEnum.Hour)

        ' Each traffic column stays only if its bit is set in WantedData. The same bits decide
        ' which database columns were read and which graphs are drawn.
        tmpl = RemoveTemplateBlockIf(tmpl, "GeneralTrafficInColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficIn))
        tmpl = RemoveTemplateBlockIf(tmpl, "GeneralTrafficOutColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficOut))
        tmpl = RemoveTemplateBlockIf(tmpl, "GeneralTrafficTotalColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficTotal))
        tmpl = RemoveTemplateBlockIf(tmpl, "QuotaTrafficInColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficIn))
        tmpl = RemoveTemplateBlockIf(tmpl, "QuotaTrafficOutColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficOut))
        tmpl = RemoveTemplateBlockIf(tmpl, "QuotaTrafficTotalColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficTotal))
        tmpl = RemoveTemplateBlockIf(tmpl, "NonQuotaTrafficInColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficIn))
        tmpl = RemoveTemplateBlockIf(tmpl, "NonQuotaTrafficOutColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficOut))
        tmpl = RemoveTemplateBlockIf(tmpl, "NonQuotaTrafficTotalColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal))
        tmpl = RemoveTemplateBlockIf(tmpl, "CacheTrafficInColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.CacheTrafficIn))
        tmpl = RemoveTemplateBlockIf(tmpl, "NonCacheTrafficInColumn", Not Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonCacheTrafficIn))


        ' Inserting description of max. graph size (which can not be defined by CSS3 at the moment)
        If rpt.IncludeGraphs Then
            ' Fills the image size attributes. Without graphs, every GraphImage block is removed,
            ' so the later RemoveSubBlock calls in DrawGraphs find nothing left to remove.
            tmpl = tmpl.Replace("{GraphWidth}", graphWidth)
            tmpl = tmpl.Replace("{GraphHeight}", c_GraphImgHeight)
        Else
            tmpl = ReplaceTemplateBlock(tmpl, "GraphImage", "")
        End If

        ' Inserting sorting image to column headers
        Dim tmplText As String

        ' The header row is edited as a separate slice and then spliced back. ReplaceOrRemove acts
        ' on the first block with a given name, and working on the slice keeps that first match
        ' inside the header.
        tmplText = GetTemplateBlock(tmpl, "DataTableHeaderRow")
        If tmplText IsNot Nothing Then
            ' Draws a small triangle from nested divs 7, 5, 3 and 1 pixels wide, each with a
            ' bottom border. The Asc variant below uses top borders instead.
            Dim sortImgDesc As String = "<div style='height: 4px; width: 7px; border-bottom:1px solid #848284;margin:0px 2px 1px 4px' align='center'>" & _
                 " <div style='height: 3px; width: 5px; border-bottom:1px solid #848284'>" & _
                 "   <div style='height: 2px; width: 3px; border-bottom:1px solid #848284'>" & _
                 "    <div style='height: 1px; width: 1px; border-bottom:1px solid #848284'>" & _
                 "    </div>" & _
                 "   </div>" & _
                 " </div>" & _
                "</div>"
            Dim sortImgAsc As String = "<div style='height: 4px; width: 7px; border-top:1px solid #848284;margin:1px 2px 0px 4px' align='center'>" & _
                 " <div style='height: 3px; width: 5px; border-top:1px solid #848284'>" & _
                 "   <div style='height: 2px; width: 3px; border-top:1px solid #848284'>" & _
                 "    <div style='height: 1px; width: 1px; border-top:1px solid #848284'>" & _
                 "    </div>" & _
                 "   </div>" & _
                 " </div>" & _
                "</div>"

            ' Every column's "{SortImg}" is either replaced by the marker or deleted, and only the
            ' sorted column gets the marker. Key columns use the Desc markup and traffic columns
            ' the Asc markup; the time column is marked for every time grouping.
            tmplText = ReplaceOrRemove(tmplText, "ClientIPColumn", "{SortImg}", sortImgDesc, rpt.SortingField = SortingFieldEnum.ClientIP)
            tmplText = ReplaceOrRemove(tmplText, "UserNameColumn", "{SortImg}", sortImgDesc, rpt.SortingField = SortingFieldEnum.ClientUserName)
            tmplText = ReplaceOrRemove(tmplText, "ShapingRuleColumn", "{SortImg}", sortImgDesc, rpt.SortingField = SortingFieldEnum.ShapingRule)
            tmplText = ReplaceOrRemove(tmplText, "QuotaRuleColumn", "{SortImg}", sortImgDesc, rpt.SortingField = SortingFieldEnum.QuotaRule)
            tmplText = ReplaceOrRemove(tmplText, "TimeIntervalColumn", "{SortImg}", sortImgDesc, rpt.GroupingField >= GroupingFieldEnum.Hour)

            tmplText = ReplaceOrRemove(tmplText, "GeneralTrafficInColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.GeneralTrafficIn)
            tmplText = ReplaceOrRemove(tmplText, "GeneralTrafficOutColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.GeneralTrafficOut)
            tmplText = ReplaceOrRemove(tmplText, "GeneralTrafficTotalColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.GeneralTrafficTotal)
            tmplText = ReplaceOrRemove(tmplText, "QuotaTrafficInColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.QuotaTrafficIn)
            tmplText = ReplaceOrRemove(tmplText, "QuotaTrafficOutColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.QuotaTrafficOut)
            tmplText = ReplaceOrRemove(tmplText, "QuotaTrafficTotalColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.QuotaTrafficTotal)
            tmplText = ReplaceOrRemove(tmplText, "NonQuotaTrafficInColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.NonQuotaTrafficIn)
            tmplText = ReplaceOrRemove(tmplText, "NonQuotaTrafficOutColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.NonQuotaTrafficOut)
            tmplText = ReplaceOrRemove(tmplText, "NonQuotaTrafficTotalColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.NonQuotaTrafficTotal)
            tmplText = ReplaceOrRemove(tmplText, "CacheTrafficInColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.CacheTrafficIn)
            tmplText = ReplaceOrRemove(tmplText, "NonCacheTrafficInColumn", "{SortImg}", sortImgAsc, rpt.SortingField = SortingFieldEnum.NonCacheTrafficIn)

            tmpl = ReplaceTemplateBlock(tmpl, "DataTableHeaderRow", tmplText)
        End If


        ' Adding graphs and traffic data into data table tmplText
        Dim imagesList As New ArrayList()

        ' Adding data table "Others" row
        If othersDataChunk IsNot Nothing Then
            tmplText = GetTemplateBlock(tmpl, "DataTableOthersRow")
            If tmplText IsNot Nothing Then
                ' The extra column is the row-number column, present only for groupings ClientIP to
                ' QuotaRule.
                Dim ocColSpan As Integer = GroupedColumns.Length
                If rpt.GroupingField > GroupingFieldEnum.None AndAlso rpt.GroupingField < GroupingFieldEnum.Hour Then
                    ocColSpan += 1
                End If
                ' For example, ClientIP_ClientUserName spans its 2 key columns plus the row-number
                ' column, giving 3.
                tmplText = tmplText.Replace("{OthersColumnColSpan}", ocColSpan)

                ' InsertTrafficData writes the item's overall sums, and DrawGraphs plots its
                ' per-chunk slots.
                InsertTrafficData(othersDataChunk, tmplText)
                DrawGraphs(rpt, othersDataChunk, tmplText, imagesList)

                tmpl = ReplaceTemplateBlock(tmpl, "DataTableOthersRow", tmplText)
            End If
        Else
            tmpl = RemoveTemplateBlock(tmpl, "DataTableOthersRow")
        End If


        ' Adding data table "Total" row
        ' (we first have to obtain column span)
        Dim totalsColSpan As Integer = GroupedColumns.Length
        If totalsColSpan = 0 Then totalsColSpan = 1
        If rpt.GroupingField > GroupingFieldEnum.None AndAlso rpt.GroupingField < GroupingFieldEnum.Hour Then totalsColSpan += 1

        ' Now finally adding the total row
        tmplText = GetTemplateBlock(tmpl, "DataTableTotalRow")
        If tmplText IsNot Nothing Then
            tmplText = tmplText.Replace("{TotalColumnColSpan}", totalsColSpan)

            InsertTrafficData(sumDataChunk, tmplText)
            DrawGraphs(rpt, sumDataChunk, tmplText, imagesList)

            tmpl = ReplaceTemplateBlock(tmpl, "DataTableTotalRow", tmplText)
        End If


        ' Min and max rates come from the per-chunk slots of the total accumulator, so they exist
        ' only when graphs keep more than one slot. oneIntervalTime is the length of one chunk in
        ' seconds.
        If rpt.IncludeGraphs Then
            Dim oneIntervalTime As Double = rpt.PeriodTo.Subtract(rpt.PeriodFrom).TotalSeconds / graphWidth

            ' Minimums start at Double.MaxValue so the first value replaces them. Maximums start
            ' at 0, which is also the lowest value they can report.
            Dim sumTotBytesRecv_min As Double = Double.MaxValue, sumTotBytesRecv_max As Double = 0.0R
            Dim sumTotBytesSent_min As Double = Double.MaxValue, sumTotBytesSent_max As Double = 0.0R
            Dim sumTotBytesTot_min As Double = Double.MaxValue, sumTotBytesTot_max As Double = 0.0R
            Dim sumQuotBytesRecv_min As Double = Double.MaxValue, sumQuotBytesRecv_max As Double = 0.0R
            Dim sumQuotBytesSent_min As Double = Double.MaxValue, sumQuotBytesSent_max As Double = 0.0R
            Dim sumQuotBytesTot_min As Double = Double.MaxValue, sumQuotBytesTot_max As Double = 0.0R
            Dim sumNQuotBytesRecv_min As Double = Double.MaxValue, sumNQuotBytesRecv_max As Double = 0.0R
            Dim sumNQuotBytesSent_min As Double = Double.MaxValue, sumNQuotBytesSent_max As Double = 0.0R
            Dim sumNQuotBytesTot_min As Double = Double.MaxValue, sumNQuotBytesTot_max As Double = 0.0R
            Dim sumCacheBytesRecv_min As Double = Double.MaxValue, sumCacheBytesRecv_max As Double = 0.0R
            Dim sumNCacheBytesRecv_min As Double = Double.MaxValue, sumNCacheBytesRecv_max As Double = 0.0R

            Dim ib As TrafficBytes
            For Each ib In sumDataChunk.IntervalBytes
                CheckMinAndMaxValues(sumTotBytesRecv_min, sumTotBytesRecv_max, ib.SumTotalBytesRecvd)
                CheckMinAndMaxValues(sumTotBytesSent_min, sumTotBytesSent_max, ib.SumTotalBytesSent)
                CheckMinAndMaxValues(sumTotBytesTot_min, sumTotBytesTot_max, ib.SumTotalBytesRecvd + ib.SumTotalBytesSent)

                CheckMinAndMaxValues(sumQuotBytesRecv_min, sumQuotBytesRecv_max, ib.SumQuotedBytesRecvd)
                CheckMinAndMaxValues(sumQuotBytesSent_min, sumQuotBytesSent_max, ib.SumQuotedBytesSent)
                CheckMinAndMaxValues(sumQuotBytesTot_min, sumQuotBytesTot_max, ib.SumQuotedBytesRecvd + ib.SumQuotedBytesSent)

                ' The non-quota and non-cache values are derived by subtraction.
                ' InsertTrafficData, DrawSmallGraphImage and the SQL sort expressions use the same
                ' formulas, so all four must change together.
                CheckMinAndMaxValues(sumNQuotBytesRecv_min, sumNQuotBytesRecv_max, ib.SumTotalBytesRecvd - ib.SumQuotedBytesRecvd)
                CheckMinAndMaxValues(sumNQuotBytesSent_min, sumNQuotBytesSent_max, ib.SumTotalBytesSent - ib.SumQuotedBytesSent)
                CheckMinAndMaxValues(sumNQuotBytesTot_min, sumNQuotBytesTot_max, ib.SumTotalBytesRecvd + ib.SumTotalBytesSent - ib.SumQuotedBytesRecvd - ib.SumQuotedBytesSent)

                CheckMinAndMaxValues(sumCacheBytesRecv_min, sumCacheBytesRecv_max, ib.SumCacheBytesRecvd)
                CheckMinAndMaxValues(sumNCacheBytesRecv_min, sumNCacheBytesRecv_max, ib.SumTotalBytesRecvd - ib.SumCacheBytesRecvd)
            Next

            ' Adding data table "Min. total rate" row
            tmplText = GetTemplateBlock(tmpl, "DataTableMinTotalRateRow")
            If tmplText IsNot Nothing Then

                tmplText = tmplText.Replace("{TotalColumnColSpan}", totalsColSpan)

                ' Each rate is bytes divided by 128 and by the chunk length in seconds. For
                ' example, 460800 bytes in a 3600-second chunk gives 460800 / 128 / 3600 = 1.
                tmplText = tmplText.Replace("{GeneralTrafficIn}", Utils.FormatLong(sumTotBytesRecv_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{GeneralTrafficOut}", Utils.FormatLong(sumTotBytesSent_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{GeneralTrafficTotal}", Utils.FormatLong(sumTotBytesTot_min / 128 / oneIntervalTime))

                tmplText = tmplText.Replace("{QuotaTrafficIn}", Utils.FormatLong(sumQuotBytesRecv_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{QuotaTrafficOut}", Utils.FormatLong(sumQuotBytesSent_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{QuotaTrafficTotal}", Utils.FormatLong(sumQuotBytesTot_min / 128 / oneIntervalTime))

                tmplText = tmplText.Replace("{NonQuotaTrafficIn}", Utils.FormatLong(sumNQuotBytesRecv_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{NonQuotaTrafficOut}", Utils.FormatLong(sumNQuotBytesSent_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{NonQuotaTrafficTotal}", Utils.FormatLong(sumNQuotBytesTot_min / 128 / oneIntervalTime))

                tmplText = tmplText.Replace("{CacheTrafficIn}", Utils.FormatLong(sumCacheBytesRecv_min / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{NonCacheTrafficIn}", Utils.FormatLong(sumNCacheBytesRecv_min / 128 / oneIntervalTime))

                tmpl = ReplaceTemplateBlock(tmpl, "DataTableMinTotalRateRow", tmplText)
            End If

            ' Adding data table "Max. total rate" row
            tmplText = GetTemplateBlock(tmpl, "DataTableMaxTotalRateRow")
            If tmplText IsNot Nothing Then

                tmplText = tmplText.Replace("{TotalColumnColSpan}", totalsColSpan)

                tmplText = tmplText.Replace("{GeneralTrafficIn}", Utils.FormatLong(sumTotBytesRecv_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{GeneralTrafficOut}", Utils.FormatLong(sumTotBytesSent_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{GeneralTrafficTotal}", Utils.FormatLong(sumTotBytesTot_max / 128 / oneIntervalTime))

                tmplText = tmplText.Replace("{QuotaTrafficIn}", Utils.FormatLong(sumQuotBytesRecv_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{QuotaTrafficOut}", Utils.FormatLong(sumQuotBytesSent_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{QuotaTrafficTotal}", Utils.FormatLong(sumQuotBytesTot_max / 128 / oneIntervalTime))

                tmplText = tmplText.Replace("{NonQuotaTrafficIn}", Utils.FormatLong(sumNQuotBytesRecv_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{NonQuotaTrafficOut}", Utils.FormatLong(sumNQuotBytesSent_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{NonQuotaTrafficTotal}", Utils.FormatLong(sumNQuotBytesTot_max / 128 / oneIntervalTime))

                tmplText = tmplText.Replace("{CacheTrafficIn}", Utils.FormatLong(sumCacheBytesRecv_max / 128 / oneIntervalTime))
                tmplText = tmplText.Replace("{NonCacheTrafficIn}", Utils.FormatLong(sumNCacheBytesRecv_max / 128 / oneIntervalTime))

                tmpl = ReplaceTemplateBlock(tmpl, "DataTableMaxTotalRateRow", tmplText)
            End If
        Else
            tmpl = RemoveTemplateBlock(tmpl, "DataTableMinTotalRateRow")
            tmpl = RemoveTemplateBlock(tmpl, "DataTableMaxTotalRateRow")
        End If

        ' Adding data table "Avg. total rate" row
        tmplText = GetTemplateBlock(tmpl, "DataTableAvgTotalRateRow")
        If tmplText IsNot Nothing Then

            tmplText = tmplText.Replace("{TotalColumnColSpan}", totalsColSpan)

            ' The average uses the whole period and is computed with or without graphs. For
            ' example, 11059200 bytes received over one day (86400 s) gives 11059200 / 128 / 86400
            ' = 1.
            Dim totalTime As Double = rpt.PeriodTo.Subtract(rpt.PeriodFrom).TotalSeconds

            tmplText = tmplText.Replace("{GeneralTrafficIn}", Utils.FormatLong(sumDataChunk.SumBytes.SumTotalBytesRecvd / 128 / totalTime))
            tmplText = tmplText.Replace("{GeneralTrafficOut}", Utils.FormatLong(sumDataChunk.SumBytes.SumTotalBytesSent / 128 / totalTime))
            tmplText = tmplText.Replace("{GeneralTrafficTotal}", Utils.FormatLong((sumDataChunk.SumBytes.SumTotalBytesRecvd + sumDataChunk.SumBytes.SumTotalBytesSent) / 128 / totalTime))

            tmplText = tmplText.Replace("{QuotaTrafficIn}", Utils.FormatLong(sumDataChunk.SumBytes.SumQuotedBytesRecvd / 128 / totalTime))
            tmplText = tmplText.Replace("{QuotaTrafficOut}", Utils.FormatLong(sumDataChunk.SumBytes.SumQuotedBytesSent / 128 / totalTime))
            tmplText = tmplText.Replace("{QuotaTrafficTotal}", Utils.FormatLong((sumDataChunk.SumBytes.SumQuotedBytesRecvd + sumDataChunk.SumBytes.SumQuotedBytesSent) / 128 / totalTime))

            tmplText = tmplText.Replace("{NonQuotaTrafficIn}", Utils.FormatLong((sumDataChunk.SumBytes.SumTotalBytesRecvd - sumDataChunk.SumBytes.SumQuotedBytesRecvd) / 128 / totalTime))
            tmplText = tmplText.Replace("{NonQuotaTrafficOut}", Utils.FormatLong((sumDataChunk.SumBytes.SumTotalBytesSent - sumDataChunk.SumBytes.SumQuotedBytesSent) / 128 / totalTime))
            tmplText = tmplText.Replace("{NonQuotaTrafficTotal}", Utils.FormatLong((sumDataChunk.SumBytes.SumTotalBytesRecvd + sumDataChunk.SumBytes.SumTotalBytesSent - sumDataChunk.SumBytes.SumQuotedBytesRecvd - sumDataChunk.SumBytes.SumQuotedBytesSent) / 128 / totalTime))

            tmplText = tmplText.Replace("{CacheTrafficIn}", Utils.FormatLong(sumDataChunk.SumBytes.SumCacheBytesRecvd / 128 / totalTime))
            tmplText = tmplText.Replace("{NonCacheTrafficIn}", Utils.FormatLong((sumDataChunk.SumBytes.SumTotalBytesRecvd - sumDataChunk.SumBytes.SumCacheBytesRecvd) / 128 / totalTime))

            tmpl = ReplaceTemplateBlock(tmpl, "DataTableAvgTotalRateRow", tmplText)
        End If

        ' Iterating through days and inserting rows
        tmplText = GetTemplateBlock(tmpl, "DataTableItemRow")
        If tmplText IsNot Nothing Then
            Dim sb As New StringBuilder()
            Dim itemRowNum As Integer = 1

            If rpt.GroupingField <> GroupingFieldEnum.None Then
                Dim kvp As DictionaryEntry
                Dim itemKey As MyObjectArray
                Dim currentDataChunk As SingleItemData

                For Each kvp In days
                    itemKey = CType(kvp.Key, MyObjectArray)
                    currentDataChunk = CType(kvp.Value, SingleItemData)
                    Dim currentTmpl As String = tmplText

                    ' CSS rows background
                    If (itemRowNum Mod 2) = 1 Then
                        currentTmpl = currentTmpl.Replace("{RowClass}", "row1")
                    Else
                        currentTmpl = currentTmpl.Replace("{RowClass}", "row2")
                    End If

                    ' Inserting row "No." number
                    If GroupingFieldEnum.None < rpt.GroupingField AndAlso rpt.GroupingField < GroupingFieldEnum.Hour Then
                        currentTmpl = currentTmpl.Replace("{No}", itemRowNum)
                    End If
                    itemRowNum += 1


                    ' Adding sorting columns
                    currentTmpl = ReplaceOrRemove(currentTmpl, "ClientIPColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.ClientIP)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "UserNameColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.ClientUserName)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "ShapingRuleColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.ShapingRule)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "QuotaRuleColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.QuotaRule)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "TimeIntervalColumn", "{TDClass}", "sort", rpt.GroupingField >= GroupingFieldEnum.Hour)

                    currentTmpl = ReplaceOrRemove(currentTmpl, "GeneralTrafficInColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.GeneralTrafficIn)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "GeneralTrafficOutColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.GeneralTrafficOut)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "GeneralTrafficTotalColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.GeneralTrafficTotal)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "QuotaTrafficInColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.QuotaTrafficIn)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "QuotaTrafficOutColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.QuotaTrafficOut)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "QuotaTrafficTotalColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.QuotaTrafficTotal)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "NonQuotaTrafficInColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.NonQuotaTrafficIn)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "NonQuotaTrafficOutColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.NonQuotaTrafficOut)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "NonQuotaTrafficTotalColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.NonQuotaTrafficTotal)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "CacheTrafficInColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.CacheTrafficIn)
                    currentTmpl = ReplaceOrRemove(currentTmpl, "NonCacheTrafficInColumn", "{TDClass}", "sort", rpt.SortingField = SortingFieldEnum.NonCacheTrafficIn)

                    ' Inserting grouped columns into row
                    Select Case rpt.GroupingField
                        Case GroupingFieldEnum.None
                            'nothing to do
                        Case GroupingFieldEnum.ClientIP, GroupingFieldEnum.ClientUserName, _
                             GroupingFieldEnum.ClientIP_ClientUserName, _
                             GroupingFieldEnum.ShapingRule, GroupingFieldEnum.QuotaRule
                            ' A ClientIP key is converted with IPAddress.HostToNetworkOrder and
                            ' Utils.IntegerIPAddressToLong before IPAddress renders it as text.
                            ' Other key values become strings implicitly, and every value is
                            ' HTML-encoded before it replaces its "{Column}" placeholder.
                            Dim colIdx As Integer
                            For colIdx = 0 To GroupedColumns.Length - 1 Step 1
                                Dim tmpStr As String

                                If GroupedColumns(colIdx) = "ClientIP" Then
                                    tmpStr = (New IPAddress(Utils.IntegerIPAddressToLong(IPAddress.HostToNetworkOrder(CInt(itemKey.objArray(colIdx)))))).ToString()
                                Else
                                    tmpStr = itemKey.objArray(colIdx)
                                End If

                                currentTmpl = currentTmpl.Replace("{" & GroupedColumns(colIdx) & "}", System.Web.HttpUtility.HtmlEncode(tmpStr))
                            Next

                        Case GroupingFieldEnum.Hour
                            ' Each time label is PeriodFrom plus the key's offset, formatted with
                            ' the current culture's standard patterns: "g" here, "d" for days, "y"
                            ' for months, "yyyy" for years and "t" for hours of the day.
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", rpt.PeriodFrom.AddHours(CInt(itemKey.objArray(0))).ToString("g"))

                        Case GroupingFieldEnum.Day
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", rpt.PeriodFrom.AddDays(CInt(itemKey.objArray(0))).ToString("d"))

                        Case GroupingFieldEnum.Week
                            ' The week start goes key × 7 days ahead, then steps back to
                            ' FirstDayOfWeek but not below PeriodFrom. The end is the next week
                            ' start, capped at PeriodTo and shown one day earlier. This matches
                            ' the counting loop above: for a Wednesday start with Monday first,
                            ' key 0 is Wednesday to Sunday and key 1 is Monday to Sunday.
                            Dim wdt As DateTime = rpt.PeriodFrom.AddDays(CInt(itemKey.objArray(0)) * 7)
                            Do While wdt > rpt.PeriodFrom AndAlso CType(wdt.DayOfWeek, Integer) <> rpt.FirstDayOfWeek
                                wdt = wdt.AddDays(-1)
                            Loop

                            Dim ntdt As DateTime = wdt.AddDays(7)
                            Do While ntdt > rpt.PeriodFrom AndAlso CType(ntdt.DayOfWeek, Integer) <> rpt.FirstDayOfWeek
                                ntdt = ntdt.AddDays(-1)
                            Loop

                            If ntdt > rpt.PeriodTo Then
                                ntdt = rpt.PeriodTo
                            End If

                            currentTmpl = currentTmpl.Replace("{TimeInterval}", wdt.ToString("d") & " - " & ntdt.AddDays(-1).ToString("d"))

                        Case GroupingFieldEnum.Month
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", rpt.PeriodFrom.AddMonths(CInt(itemKey.objArray(0))).ToString("y"))

                        Case GroupingFieldEnum.Year
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", rpt.PeriodFrom.AddYears(CInt(itemKey.objArray(0))).ToString("yyyy"))

                        Case GroupingFieldEnum.DaytimeHour
                            ' Today's midnight is only a carrier for formatting an hour of the day
                            ' in the culture's time pattern.
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", DateTime.Today.AddHours(CInt(itemKey.objArray(0))).ToString("t"))

                        Case GroupingFieldEnum.WeekDay
                            ' The key is an offset from FirstDayOfWeek, wrapped by Mod 7. For
                            ' example, FirstDayOfWeek 1 (Monday) with key 6 gives 7 Mod 7 = 0,
                            ' which is Sunday.
                            Dim wd As DayOfWeek = (rpt.FirstDayOfWeek + CInt(itemKey.objArray(0))) Mod 7
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", Utils.CapFirstLetter(DateTimeFormatInfo.CurrentInfo.GetDayName(wd)))

                        Case GroupingFieldEnum.MonthDay
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", CInt(itemKey.objArray(0)))

                        Case GroupingFieldEnum.YearMonth
                            ' GetMonthName takes 1 to 12, matching the YearMonth key range filled
                            ' above.
                            currentTmpl = currentTmpl.Replace("{TimeInterval}", Utils.CapFirstLetter(DateTimeFormatInfo.CurrentInfo.GetMonthName(CInt(itemKey.objArray(0)))))

                        Case Else
                            Throw New MyException("Unknown grouping field.")
                    End Select

                    ' Inserting data into row
                    InsertTrafficData(currentDataChunk, currentTmpl)
                    DrawGraphs(rpt, currentDataChunk, currentTmpl, imagesList)
                    sb.Append(currentTmpl)
                Next
            End If

            tmpl = ReplaceTemplateBlock(tmpl, "DataTableItemRow", sb.ToString())
        End If


        ' The typed array keeps the append order, so the "{ImgIndex}" values written during row
        ' generation stay valid.
        Images = imagesList.ToArray(GetType(ReportImage))


        ' Remove comments inserted into template by main template editor
        Dim outStr As New StringBuilder()

        ' A single forward scan that jumps to the nearest of four patterns and copies the text
        ' before it. Marker comments are dropped through their closing " -->". Runs of blank lines
        ' shrink to a single line break, and each ` class=""` is deleted.
        Dim tmplIdx As Integer = 0
        Do While tmplIdx < tmpl.Length
            Dim nextCommentBegin As Integer = tmpl.IndexOf("<!-- BEGIN ", tmplIdx)
            Dim nextCommentEnd As Integer = tmpl.IndexOf("<!-- END ", tmplIdx)
            Dim nextNL As Integer = tmpl.IndexOf(ControlChars.NewLine & ControlChars.NewLine, tmplIdx)
            Dim nextEmptyClass As Integer = tmpl.IndexOf(" class=""""", tmplIdx)
            ' If no pattern remains, this stays at tmpl.Length, and the final branch copies the
            ' rest and ends the loop.
            Dim nextInterestingPos As Integer = tmpl.Length

            If nextCommentBegin <> -1 AndAlso nextCommentBegin < nextInterestingPos Then
                nextInterestingPos = nextCommentBegin
            End If
            If nextCommentEnd <> -1 AndAlso nextCommentEnd < nextInterestingPos Then
                nextInterestingPos = nextCommentEnd
            End If
            If nextNL <> -1 AndAlso nextNL < nextInterestingPos Then
                nextInterestingPos = nextNL
            End If
            If nextEmptyClass <> -1 AndAlso nextEmptyClass < nextInterestingPos Then
                nextInterestingPos = nextEmptyClass
            End If

            ' A pattern that was not found has index -1, which can never equal nextInterestingPos,
            ' so only a found pattern can select a branch.
            If nextInterestingPos = nextCommentBegin Then
                Dim nextCommentBeginEnd As Integer = tmpl.IndexOf(" -->", nextCommentBegin)
                If nextCommentBeginEnd <> -1 Then
                    outStr.Append(tmpl, tmplIdx, nextCommentBegin - tmplIdx)
                    tmplIdx = nextCommentBeginEnd + " -->".Length
                    ' If the copied text ends with CRLF and the marker is followed by CRLF, one
                    ' CRLF is dropped, so a marker that stood on its own line leaves no empty line
                    ' behind.
                    If outStr.Length >= ControlChars.NewLine.Length AndAlso outStr(outStr.Length - 2) = ControlChars.Cr AndAlso outStr(outStr.Length - 1) = ControlChars.Lf Then
                        If tmplIdx + ControlChars.NewLine.Length <= tmpl.Length AndAlso _
                           tmpl.Substring(tmplIdx, ControlChars.NewLine.Length) = ControlChars.NewLine Then
                            outStr.Remove(outStr.Length - ControlChars.NewLine.Length, ControlChars.NewLine.Length)
                        End If
                    End If
                Else
                    ' A marker with no closing " -->" is copied through its opening text, so the
                    ' scan still advances and the loop ends.
                    Dim newTmplIdx As Integer = nextCommentBegin + "<!-- BEGIN ".Length
                    outStr.Append(tmpl, tmplIdx, newTmplIdx - tmplIdx)
                    tmplIdx = newTmplIdx
                End If
            ElseIf nextInterestingPos = nextCommentEnd Then
                Dim nextCommentEndEnd As Integer = tmpl.IndexOf(" -->", nextCommentEnd)
                If nextCommentEndEnd <> -1 Then
                    outStr.Append(tmpl, tmplIdx, nextCommentEnd - tmplIdx)
                    tmplIdx = nextCommentEndEnd + " -->".Length
                    If outStr.Length >= ControlChars.NewLine.Length AndAlso outStr(outStr.Length - 2) = ControlChars.Cr AndAlso outStr(outStr.Length - 1) = ControlChars.Lf Then
                        If tmplIdx + ControlChars.NewLine.Length <= tmpl.Length AndAlso _
                           tmpl.Substring(tmplIdx, ControlChars.NewLine.Length) = ControlChars.NewLine Then
                            outStr.Remove(outStr.Length - ControlChars.NewLine.Length, ControlChars.NewLine.Length)
                        End If
                    End If
                Else
                    Dim newTmplIdx As Integer = nextCommentEnd + "<!-- END ".Length
                    outStr.Append(tmpl, tmplIdx, newTmplIdx - tmplIdx)
                    tmplIdx = newTmplIdx
                End If
            ElseIf nextInterestingPos = nextNL Then
                ' Keeps the first CRLF of the pair and skips the second and any that follow. For
                ' example, three CRLFs in a row become one.
                outStr.Append(tmpl, tmplIdx, (nextNL + ControlChars.NewLine.Length) - tmplIdx)
                tmplIdx = nextNL + ControlChars.NewLine.Length * 2
                Do While tmplIdx + ControlChars.NewLine.Length <= tmpl.Length AndAlso _
                             tmpl.Substring(tmplIdx, ControlChars.NewLine.Length) = ControlChars.NewLine
                    tmplIdx += ControlChars.NewLine.Length
                Loop
            ElseIf nextInterestingPos = nextEmptyClass Then
                outStr.Append(tmpl, tmplIdx, nextEmptyClass - tmplIdx)
                tmplIdx = nextEmptyClass + " class=""""".Length
            Else
                outStr.Append(tmpl, tmplIdx, tmpl.Length - tmplIdx)
                tmplIdx = tmpl.Length
            End If
        Loop

        Return outStr.ToString()
    End Function


    ' Helper methods

    Private Class MyObjectArray
        ''' <summary>
        ''' One value per key part. It is empty after construction and replaced by GetReportHtml
        ''' when a key is built.
        ''' </summary>
        Public objArray() As Object
        Public Sub New()
            objArray = New Object() {}
        End Sub

        ''' <summary>
        ''' Compares by value, element by element, after a reference shortcut. The argument must be
        ''' a MyObjectArray, or the cast throws. Elements use their own Equals, so a boxed Integer 5
        ''' equals another boxed Integer 5 but not a boxed Long 5.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If MyBase.Equals(obj) Then Return True

            Dim obj2 As MyObjectArray = CType(obj, MyObjectArray)

            If objArray.Length <> obj2.objArray.Length Then Return False

            For i As Integer = 0 To objArray.Length - 1 Step 1
                ' A Nothing element matches only another Nothing element.
                If objArray(i) Is Nothing Then
                    If obj2.objArray(i) IsNot Nothing Then Return False
                Else
                    If Not objArray(i).Equals(obj2.objArray(i)) Then Return False
                End If
            Next

            Return True
        End Function
    End Class

    ''' <summary>
    ''' The five byte counters of one row, one chunk or one item, held as Double. Add sums them
    ''' field by field.
    ''' </summary>
    Private Class TrafficBytes
        Public SumTotalBytesSent As Double
        Public SumTotalBytesRecvd As Double
        Public SumCacheBytesRecvd As Double
        Public SumQuotedBytesSent As Double
        Public SumQuotedBytesRecvd As Double


        Public Sub Add(ByVal bytes As TrafficBytes)
            SumTotalBytesSent += bytes.SumTotalBytesSent
            SumTotalBytesRecvd += bytes.SumTotalBytesRecvd
            SumCacheBytesRecvd += bytes.SumCacheBytesRecvd
            SumQuotedBytesSent += bytes.SumQuotedBytesSent
            SumQuotedBytesRecvd += bytes.SumQuotedBytesRecvd
        End Sub
    End Class

    ''' <summary>
    ''' IntervalBytes holds one slot per graph pixel and SumBytes the running total. AddBytes
    ''' updates both, so SumBytes always equals the sum of the slots.
    ''' </summary>
    Private Class SingleItemData
        Public IntervalBytes() As TrafficBytes
        Public SumBytes As TrafficBytes

        Public Sub New(ByVal arraySize As Integer)
            ' arraySize is a count, so ReDim gets the upper bound arraySize - 1. Every slot then
            ' gets its own zeroed TrafficBytes.
            ReDim IntervalBytes(arraySize - 1)
            For i As Integer = 0 To arraySize - 1 Step 1
                IntervalBytes(i) = New TrafficBytes()
            Next
            SumBytes = New TrafficBytes()
        End Sub

        Public Sub AddBytes(ByVal index As Integer, ByVal bytes As TrafficBytes)
            IntervalBytes(index).Add(bytes)
            SumBytes.Add(bytes)
        End Sub
    End Class

    ''' <summary>
    ''' Used only by the binary search that fills in missing time keys. It orders entries by their
    ''' single Integer key and asserts that each key has exactly one element.
    ''' </summary>
    Public Class myTimeKeyComparerClass
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim kvp As DictionaryEntry
            kvp = CType(x, DictionaryEntry)
            Dim obj1 As MyObjectArray = CType(kvp.Key, MyObjectArray)

            kvp = CType(y, DictionaryEntry)
            Dim obj2 As MyObjectArray = CType(kvp.Key, MyObjectArray)
            Utils.MyAssert(obj1.objArray.Length = 1 AndAlso obj2.objArray.Length = 1)

            ' Both keys are Integer chunk indexes, either from PeriodChunkIndex or from the fill
            ' loop.
            Return CInt(obj1.objArray(0)).CompareTo(CInt(obj2.objArray(0)))
        End Function
    End Class

    ''' <summary>
    ''' Widens the running range in place through ByRef. A value equal to the current bound leaves
    ''' it unchanged.
    ''' </summary>
    Private Shared Sub CheckMinAndMaxValues(ByRef curMinVal As Double, ByRef curMaxVal As Double, ByVal testedVal As Double)
        If curMinVal > testedVal Then curMinVal = testedVal
        If curMaxVal < testedVal Then curMaxVal = testedVal
    End Sub

    ''' <summary>
    ''' Fills every traffic placeholder of the given row text with the item's overall sums.
    ''' Placeholders of columns removed earlier are simply not found.
    ''' </summary>
    Private Shared Sub InsertTrafficData(ByVal siData As SingleItemData, ByRef tmpl As String)
        tmpl = tmpl.Replace("{GeneralTrafficIn}", Utils.FormatLong(siData.SumBytes.SumTotalBytesRecvd))
        tmpl = tmpl.Replace("{GeneralTrafficOut}", Utils.FormatLong(siData.SumBytes.SumTotalBytesSent))
        tmpl = tmpl.Replace("{GeneralTrafficTotal}", Utils.FormatLong(siData.SumBytes.SumTotalBytesRecvd + siData.SumBytes.SumTotalBytesSent))
        tmpl = tmpl.Replace("{QuotaTrafficIn}", Utils.FormatLong(siData.SumBytes.SumQuotedBytesRecvd))
        tmpl = tmpl.Replace("{QuotaTrafficOut}", Utils.FormatLong(siData.SumBytes.SumQuotedBytesSent))
        tmpl = tmpl.Replace("{QuotaTrafficTotal}", Utils.FormatLong(siData.SumBytes.SumQuotedBytesRecvd + siData.SumBytes.SumQuotedBytesSent))
        tmpl = tmpl.Replace("{NonQuotaTrafficIn}", Utils.FormatLong(siData.SumBytes.SumTotalBytesRecvd - siData.SumBytes.SumQuotedBytesRecvd))
        tmpl = tmpl.Replace("{NonQuotaTrafficOut}", Utils.FormatLong(siData.SumBytes.SumTotalBytesSent - siData.SumBytes.SumQuotedBytesSent))
        tmpl = tmpl.Replace("{NonQuotaTrafficTotal}", Utils.FormatLong(siData.SumBytes.SumTotalBytesRecvd + siData.SumBytes.SumTotalBytesSent - siData.SumBytes.SumQuotedBytesRecvd - siData.SumBytes.SumQuotedBytesSent))
        tmpl = tmpl.Replace("{CacheTrafficIn}", Utils.FormatLong(siData.SumBytes.SumCacheBytesRecvd))
        tmpl = tmpl.Replace("{NonCacheTrafficIn}", Utils.FormatLong(siData.SumBytes.SumTotalBytesRecvd - siData.SumBytes.SumCacheBytesRecvd))
    End Sub

    ''' <summary>
    ''' For each wanted column with graphs on, draws an image, appends it and writes its index into
    ''' the first "{ImgIndex}" of that column's block. With graphs off it removes the column's
    ''' GraphImage sub-block. The check order fixes the image order within a row.
    ''' </summary>
    Private Shared Sub DrawGraphs(ByVal rpt As Report, ByVal siData As SingleItemData, ByRef tmpl As String, ByRef arImages As ArrayList)
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficIn) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.GeneralTrafficIn, Color.FromArgb(&H0, &H80, &H0)))
                tmpl = ReplaceOrRemove(tmpl, "GeneralTrafficInColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "GeneralTrafficInColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficOut) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.GeneralTrafficOut, Color.FromArgb(&H80, &H0, &H0)))
                tmpl = ReplaceOrRemove(tmpl, "GeneralTrafficOutColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "GeneralTrafficOutColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.GeneralTrafficTotal) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.GeneralTrafficTotal, Color.FromArgb(&H0, &H0, &H80)))
                tmpl = ReplaceOrRemove(tmpl, "GeneralTrafficTotalColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "GeneralTrafficTotalColumn", "GraphImage")
            End If
        End If

        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficIn) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.QuotaTrafficIn, Color.LightSeaGreen))
                tmpl = ReplaceOrRemove(tmpl, "QuotaTrafficInColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "QuotaTrafficInColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficOut) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.QuotaTrafficOut, Color.Coral))
                tmpl = ReplaceOrRemove(tmpl, "QuotaTrafficOutColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "QuotaTrafficOutColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.QuotaTrafficTotal) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.QuotaTrafficTotal, Color.CornflowerBlue))
                tmpl = ReplaceOrRemove(tmpl, "QuotaTrafficTotalColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "QuotaTrafficTotalColumn", "GraphImage")
            End If
        End If

        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficIn) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.NonQuotaTrafficIn, Color.DarkSeaGreen))
                tmpl = ReplaceOrRemove(tmpl, "NonQuotaTrafficInColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "NonQuotaTrafficInColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficOut) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.NonQuotaTrafficOut, Color.DarkSalmon))
                tmpl = ReplaceOrRemove(tmpl, "NonQuotaTrafficOutColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "NonQuotaTrafficOutColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonQuotaTrafficTotal) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.NonQuotaTrafficTotal, Color.CadetBlue))
                tmpl = ReplaceOrRemove(tmpl, "NonQuotaTrafficTotalColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "NonQuotaTrafficTotalColumn", "GraphImage")
            End If
        End If

        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.CacheTrafficIn) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.CacheTrafficIn, Color.Goldenrod))
                tmpl = ReplaceOrRemove(tmpl, "CacheTrafficInColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "CacheTrafficInColumn", "GraphImage")
            End If
        End If
        If Utils.IsBitSetInLong(rpt.WantedData, WantedDataBitNumbers.NonCacheTrafficIn) Then
            If rpt.IncludeGraphs Then
                arImages.Add(DrawSmallGraphImage(siData.IntervalBytes, WantedDataBitNumbers.NonCacheTrafficIn, Color.Olive))
                tmpl = ReplaceOrRemove(tmpl, "NonCacheTrafficInColumn", "{ImgIndex}", arImages.Count - 1, True)
            Else
                tmpl = RemoveSubBlock(tmpl, "NonCacheTrafficInColumn", "GraphImage")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the text between the first BEGIN and END markers of blockName, or the markers too
    ''' when getOuter is set. Returns Nothing if either marker is missing, and callers take that as
    ''' a missing block and skip the work.
    ''' </summary>
    Private Shared Function GetTemplateBlock(ByVal tmpl As String, ByVal blockName As String, Optional ByVal getOuter As Boolean = False) As String
        Dim BeginSign As String = "<!-- BEGIN " & blockName & " -->"
        Dim EndSign As String = "<!-- END " & blockName & " -->"

        Dim slicefrom As Integer = tmpl.IndexOf(BeginSign)

        If slicefrom <> -1 Then
            slicefrom += BeginSign.Length

            Dim sliceto As Integer = tmpl.IndexOf(EndSign, slicefrom)
            If sliceto <> -1 Then
                If getOuter Then
                    slicefrom -= BeginSign.Length
                    sliceto += EndSign.Length
                End If

                Return tmpl.Substring(slicefrom, sliceto - slicefrom)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Within the first blockName block, removes the first SoughtSign and inserts Substitute in its
    ''' place if Condition is True. For example, "{SortImg}" in a column that is not sorted is
    ''' simply deleted. If the block or the placeholder is absent, tmpl comes back unchanged.
    ''' </summary>
    Private Shared Function ReplaceOrRemove(ByVal tmpl As String, ByVal blockName As String, ByVal SoughtSign As String, ByVal Substitute As String, ByVal Condition As Boolean) As String
        Dim BeginSign As String = "<!-- BEGIN " & blockName & " -->"
        Dim EndSign As String = "<!-- END " & blockName & " -->"

        Dim slicefrom As Integer = tmpl.IndexOf(BeginSign)

        If slicefrom <> -1 Then
            Dim sliceto As Integer = tmpl.IndexOf(EndSign, slicefrom)
            If sliceto <> -1 Then
                Dim index As Integer = tmpl.IndexOf(SoughtSign, slicefrom, sliceto - slicefrom)
                If index <> -1 Then
                    Dim ret As String = tmpl.Remove(index, SoughtSign.Length)
                    If Condition Then
                        ret = ret.Insert(index, Substitute)
                    End If

                    Return ret
                End If
            End If
        End If

        Return tmpl
    End Function

    ''' <summary>
    ''' Deletes every occurrence of the block, its marker comments included.
    ''' </summary>
    Private Shared Function RemoveTemplateBlock(ByVal tmpl As String, ByVal blockName As String) As String
        Return ReplaceTemplateBlock(tmpl, blockName, "")
    End Function

    ''' <summary>
    ''' Leaves tmpl untouched when Condition is False; this is how columns are kept or dropped
    ''' above.
    ''' </summary>
    Private Shared Function RemoveTemplateBlockIf(ByVal tmpl As String, ByVal blockName As String, ByVal Condition As Boolean) As String
        If Condition Then
            Return ReplaceTemplateBlock(tmpl, blockName, "")
        End If

        Return tmpl
    End Function

    ''' <summary>
    ''' Replaces every occurrence of the block, markers included, with newValue. The search resumes
    ''' after the inserted text, so a newValue containing the same markers is not processed again. A
    ''' BEGIN marker without a matching END ends the loop.
    ''' </summary>
    Private Shared Function ReplaceTemplateBlock(ByVal tmpl As String, ByVal blockName As String, ByVal newValue As String) As String
        Dim ret As String = tmpl

        Dim BeginSign As String = "<!-- BEGIN " & blockName & " -->"
        Dim EndSign As String = "<!-- END " & blockName & " -->"

        Dim start_from As Integer = 0
        While True
            Dim slicefrom As Integer = ret.IndexOf(BeginSign, start_from)

            If slicefrom = -1 Then Exit While

            Dim sliceto As Integer = ret.IndexOf(EndSign, slicefrom)
            If sliceto <> -1 Then
                ret = ret.Remove(slicefrom, sliceto + EndSign.Length - slicefrom)
                ret = ret.Insert(slicefrom, newValue)

                ' For example, with two NoColumn blocks (header and item row) and an empty
                ' newValue, the second search starts where the first block began.
                start_from = slicefrom + newValue.Length
            Else
                Exit While
            End If
        End While

        Return ret
    End Function

    ''' <summary>
    ''' Within the first outerBlockName block, removes the first subBlockName block, markers
    ''' included. Both inner markers must begin before the outer END marker; otherwise nothing
    ''' changes.
    ''' </summary>
    Private Shared Function RemoveSubBlock(ByVal tmpl As String, ByVal outerBlockName As String, ByVal subBlockName As String) As String
        Dim outerBeginSign As String = "<!-- BEGIN " & outerBlockName & " -->"
        Dim outerEndSign As String = "<!-- END " & outerBlockName & " -->"

        Dim slicefrom As Integer = tmpl.IndexOf(outerBeginSign)
        If slicefrom <> -1 Then
            Dim sliceto As Integer = tmpl.IndexOf(outerEndSign, slicefrom)

            If sliceto <> -1 Then
                Dim innerBeginSign As String = "<!-- BEGIN " & subBlockName & " -->"
                Dim innerEndSign As String = "<!-- END " & subBlockName & " -->"

                slicefrom = tmpl.IndexOf(innerBeginSign, slicefrom, sliceto - slicefrom)

                If slicefrom <> -1 Then
                    sliceto = tmpl.IndexOf(innerEndSign, slicefrom, sliceto - slicefrom)

                    If sliceto <> -1 Then
                        Return tmpl.Remove(slicefrom, sliceto + innerEndSign.Length - slicefrom)
                    End If
                End If
            End If
        End If

        Return tmpl
    End Function

    ''' <summary>
    ''' Returns the SQL for the report's data table, named from the numeric ReportId. Rows of one
    ''' item must come out consecutively and in display order, because GetReportHtml groups only
    ''' adjacent equal keys.
    ''' </summary>
    Private Shared Function BuildReportDataQueryString(ByVal rpt As Report, ByVal groupedColumns() As String) As String
        ' Create query string
        Dim tableName As String = "ReportData_" & rpt.ReportId
        Dim queryStr As String

        ' Determining whether or not we have to order output by sorting column
        If GroupingFieldEnum.None < rpt.GroupingField AndAlso rpt.GroupingField < GroupingFieldEnum.Hour Then
            ' Client, user and rule groupings require a sorting choice to be set.
            Utils.MyAssert(rpt.SortingField <> Integer.MinValue)

            ' A negative SortingField orders by key columns, with PeriodChunkIndex last so each
            ' item's chunks arrive together and in ascending order.
            If rpt.SortingField < 0 Then
                queryStr = String.Format("SELECT * FROM {0} ORDER BY ", tableName)

                ' A negative SortingField means sorting by a key column rather than a traffic
                ' column. Only ClientIP, ClientUserName, ShapingRule and QuotaRule are accepted.
                Select Case rpt.SortingField
                    Case SortingFieldEnum.ClientIP
                        ' Widening to bigint and masking the low 32 bits sorts the stored integer
                        ' as unsigned. For example, -1 sorts as 4294967295, after every
                        ' non-negative value.
                        queryStr &= "CAST(ClientIP AS bigint) & 0x00000000FFFFFFFF"
                        If rpt.GroupingField = GroupingFieldEnum.ClientIP_ClientUserName Then
                            queryStr &= ", ClientUserName"
                        End If
                    Case SortingFieldEnum.ClientUserName
                        queryStr &= "ClientUserName"
                        If rpt.GroupingField = GroupingFieldEnum.ClientIP_ClientUserName Then
                            queryStr &= ", CAST(ClientIP AS bigint) & 0x00000000FFFFFFFF"
                        End If
                    Case SortingFieldEnum.ShapingRule
                        queryStr &= "ShapingRule"
                    Case SortingFieldEnum.QuotaRule
                        queryStr &= "QuotaRule"
                    Case Else
                        Throw New MyException("Unknow sorting column.")
                End Select

                queryStr &= ", PeriodChunkIndex"
            Else
                ' The sort expression uses the same formulas as the page's columns, so an item's
                ' ranking matches the values shown for it.
                Dim sortingVariableName As String
                Select Case rpt.SortingField
                    Case SortingFieldEnum.GeneralTrafficIn
                        sortingVariableName = "SumTotalBytesRecvd"
                    Case SortingFieldEnum.GeneralTrafficOut
                        sortingVariableName = "SumTotalBytesSent"
                    Case SortingFieldEnum.GeneralTrafficTotal
                        sortingVariableName = "SumTotalBytesRecvd + SumTotalBytesSent"
                    Case SortingFieldEnum.QuotaTrafficIn
                        sortingVariableName = "SumQuotedBytesRecvd"
                    Case SortingFieldEnum.QuotaTrafficOut
                        sortingVariableName = "SumQuotedBytesSent"
                    Case SortingFieldEnum.QuotaTrafficTotal
                        sortingVariableName = "SumQuotedBytesRecvd + SumQuotedBytesSent"
                    Case SortingFieldEnum.NonQuotaTrafficIn
                        sortingVariableName = "SumTotalBytesRecvd - SumQuotedBytesRecvd"
                    Case SortingFieldEnum.NonQuotaTrafficOut
                        sortingVariableName = "SumTotalBytesSent - SumQuotedBytesSent"
                    Case SortingFieldEnum.NonQuotaTrafficTotal
                        sortingVariableName = "SumTotalBytesRecvd + SumTotalBytesSent - SumQuotedBytesRecvd - SumQuotedBytesSent"
                    Case SortingFieldEnum.CacheTrafficIn
                        sortingVariableName = "SumCacheBytesRecvd"
                    Case SortingFieldEnum.NonCacheTrafficIn
                        sortingVariableName = "SumTotalBytesRecvd - SumCacheBytesRecvd"
                    Case Else
                        Throw New MyException("Unknown sorting column.")
                End Select

                ' T2 sums the sort expression per item over all its chunks, and the join gives
                ' that sum to every T1 row. Ordering by the sum descending, then the key, then the
                ' chunk index puts the largest item first with its rows together.
                queryStr = String.Format("SELECT T1.* FROM {0} AS T1 INNER JOIN (SELECT {1}", tableName, String.Join(", ", groupedColumns))
                ' With a result limit, IsExcludedItemsSum joins the grouping, the join and the
                ' first sort key. Excluded and included rows sharing a key therefore form separate
                ' groups, ordered by the flag's value first.
                If rpt.ResultEntriesLimit <> 0 Then
                    queryStr &= ", IsExcludedItemsSum"
                End If
                queryStr &= String.Format(", SUM({0}) As SortedColumnSum FROM {1} GROUP BY {2}", _
                                          sortingVariableName, tableName, String.Join(", ", groupedColumns))
                If rpt.ResultEntriesLimit <> 0 Then
                    queryStr &= ", IsExcludedItemsSum"
                End If
                queryStr &= ") AS T2"
                Dim condList As New ArrayList()
                Dim thisColName As String
                For Each thisColName In groupedColumns
                    ' ISNULL lets rows whose key column is NULL join their own group, since NULL =
                    ' NULL is not true in SQL.
                    condList.Add(String.Format("(ISNULL(T1.{0}, '') = ISNULL(T2.{0}, ''))", thisColName))
                Next
                If rpt.ResultEntriesLimit <> 0 Then
                    condList.Add(String.Format("(ISNULL(T1.{0}, 0) = ISNULL(T2.{0}, 0))", "IsExcludedItemsSum"))
                End If
                queryStr &= " ON " & String.Join(" AND ", CType(condList.ToArray(GetType(String)), String()))

                queryStr &= " ORDER BY "
                If rpt.ResultEntriesLimit <> 0 Then
                    queryStr &= "T1.IsExcludedItemsSum, "
                End If
                queryStr &= "T2.SortedColumnSum DESC"
                For Each thisColName In groupedColumns
                    queryStr &= String.Format(", T1.{0}", thisColName)
                Next
                queryStr &= ", T1.PeriodChunkIndex"
            End If
        Else
            ' Grouping None and the time groupings need only ascending chunk order, which the
            ' binary-search fill of missing time keys depends on.
            queryStr = String.Format("SELECT * FROM {0} ORDER BY PeriodChunkIndex", tableName)
        End If

        Return queryStr
    End Function

    ''' <summary>
    ''' The image is one pixel wide per interval slot and c_GraphImgHeight pixels tall, plotting the
    ''' chosen column's per-slot value as a line.
    ''' </summary>
    Private Shared Function DrawSmallGraphImage(ByVal intervalBytes() As TrafficBytes, ByVal wantedData As WantedDataBitNumbers, ByVal graphColor As Color) As ReportImage
        ' Input values
        Dim pointsY(intervalBytes.Length - 1) As Double
        Dim maxValue As Double = 0.0R
        For i As Integer = 0 To intervalBytes.Length - 1 Step 1
            Select Case wantedData
                Case WantedDataBitNumbers.GeneralTrafficIn
                    pointsY(i) = intervalBytes(i).SumTotalBytesRecvd
                Case WantedDataBitNumbers.GeneralTrafficOut
                    pointsY(i) = intervalBytes(i).SumTotalBytesSent
                Case WantedDataBitNumbers.GeneralTrafficTotal
                    pointsY(i) = intervalBytes(i).SumTotalBytesRecvd + intervalBytes(i).SumTotalBytesSent

                Case WantedDataBitNumbers.QuotaTrafficIn
                    pointsY(i) = intervalBytes(i).SumQuotedBytesRecvd
                Case WantedDataBitNumbers.QuotaTrafficOut
                    pointsY(i) = intervalBytes(i).SumQuotedBytesSent
                Case WantedDataBitNumbers.QuotaTrafficTotal
                    pointsY(i) = intervalBytes(i).SumQuotedBytesRecvd + intervalBytes(i).SumQuotedBytesSent

                Case WantedDataBitNumbers.NonQuotaTrafficIn
                    pointsY(i) = intervalBytes(i).SumTotalBytesRecvd - intervalBytes(i).SumQuotedBytesRecvd
                Case WantedDataBitNumbers.NonQuotaTrafficOut
                    pointsY(i) = intervalBytes(i).SumTotalBytesSent - intervalBytes(i).SumQuotedBytesSent
                Case WantedDataBitNumbers.NonQuotaTrafficTotal
                    pointsY(i) = intervalBytes(i).SumTotalBytesRecvd + intervalBytes(i).SumTotalBytesSent - intervalBytes(i).SumQuotedBytesRecvd - intervalBytes(i).SumQuotedBytesSent

                Case WantedDataBitNumbers.CacheTrafficIn
                    pointsY(i) = intervalBytes(i).SumCacheBytesRecvd
                Case WantedDataBitNumbers.NonCacheTrafficIn
                    pointsY(i) = intervalBytes(i).SumTotalBytesRecvd - intervalBytes(i).SumCacheBytesRecvd
            End Select

            ' Derived differences can turn negative, so they are clamped to 0 before scaling.
            If pointsY(i) < 0.0R Then pointsY(i) = 0.0R
            If maxValue < pointsY(i) Then maxValue = pointsY(i)
        Next

        ' With all values zero, a divisor of 1 keeps the line flat on the bottom row instead of
        ' dividing by zero.
        If maxValue = 0 Then maxValue = 1

        ' Compute auxiliary values
        Dim bmp As New Bitmap(intervalBytes.Length, c_GraphImgHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim gp As New Pen(graphColor, 1)

        ' Draw graph
        Dim lastVal As Double = -1
        For i As Integer = 0 To pointsY.Length - 1 Step 1
            ' For example, with height 17, the maximum maps to 16 and y = 0 (top edge), half the
            ' maximum to 8 and y = 8, and zero to 0 and y = 16.
            Dim val As Double = (pointsY(i) / maxValue) * (c_GraphImgHeight - 1)
            ' The first segment runs from x = -1 to 0 at a single height, so the first column gets
            ' a flat stub.
            If lastVal = -1 Then lastVal = val
            g.DrawLine(gp, CSng(i - 1), CSng(c_GraphImgHeight - 1 - lastVal), CSng(i), CSng(c_GraphImgHeight - 1 - val))
            lastVal = val
        Next

        If pointsY.Length > 0 Then
            ' Extends the last value one pixel to the right so the final column is fully drawn.
            g.DrawLine(gp, CSng(pointsY.Length - 1), CSng(c_GraphImgHeight - 1 - lastVal), CSng(pointsY.Length), CSng(c_GraphImgHeight - 1 - lastVal))
        End If


        ' Create output image structure
        Dim ret As New ReportImage()
        ret.ImgFormat = c_GraphImgFormat

        ' Save image into memory stream and load data from stream into image structure
        Dim ms As New MemoryStream()
        ' The bitmap is encoded into memory in ReportImage's format, and ImgBuffer keeps the
        ' encoded bytes after the stream and the drawing objects are disposed.
        bmp.Save(ms, ret.GetDotNetImageFormat)
        ret.ImgBuffer = ms.ToArray()
        ms.Close()
        gp.Dispose()
        g.Dispose()
        bmp.Dispose()

        ' Done
        Return ret
    End Function
End Class
