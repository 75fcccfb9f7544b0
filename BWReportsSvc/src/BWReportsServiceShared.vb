Imports System.Drawing.Imaging
Imports System.Runtime.Serialization

' Types that cross the remoting wire between the service and the web front.
Namespace BWReportsServiceShared

    ''' <summary>
    ''' Each value is stored as an integer in the GroupingField columns, and Fill reads NULL as None
    ''' (0). SortingFieldEnum reuses ClientIP (1), ClientUserName (2), ShapingRule (4) and QuotaRule
    ''' (5) negated, so renumbering these breaks stored sort choices. The combined field (3) and the
    ''' time groupings (6 to 14) have no sorting counterpart.
    ''' </summary>
    Public Enum GroupingFieldEnum
        None = 0
        ClientIP = 1
        ClientUserName = 2
        ClientIP_ClientUserName = 3
        ShapingRule = 4
        QuotaRule = 5
        Hour = 6
        Day = 7
        Week = 8
        Month = 9
        Year = 10
        DaytimeHour = 11
        WeekDay = 12
        MonthDay = 13
        YearMonth = 14
    End Enum

    ''' <summary>
    ''' Fill casts the stored integer straight to this enum without checking its range, so a stored
    ''' 3 would come through as an unnamed value.
    ''' </summary>
    Public Enum ReportStatus
        Running = 0
        Succeeded = 1
        Failed = 2
    End Enum

    ''' <summary>
    ''' This serves both DynamicPeriodTimeUnit and AutoGeneratePeriodTimeUnit, and Fill reads a NULL
    ''' in either column as 0, which is Day.
    ''' </summary>
    Public Enum TimeUnitEnum
        Day = 0
        Week = 1
        Month = 2
    End Enum

    ''' <summary>
    ''' A job row has columns for both kinds of period. Fill reads them all whatever this value is,
    ''' giving Nothing for NULL dates and 0 for NULL durations.
    ''' </summary>
    Public Enum PeriodTypeEnum
        StaticPeriod = 0
        DynamicPeriod = 1
    End Enum

    ''' <summary>Bit numbers of Report.WantedData, in the order of the web's check boxes.</summary>
    Public Enum WantedDataBitNumbers
        ''' <summary>
        ''' These are shift counts for IsBitSetInLong and SetBitInLong. For example,
        ''' GeneralTrafficTotal (2) plus CacheTrafficIn (9) gives WantedData = 4 + 512 = 516. The
        ''' numbers match the traffic values of SortingFieldEnum.
        ''' </summary>
        GeneralTrafficIn = 0
        GeneralTrafficOut = 1
        GeneralTrafficTotal = 2
        QuotaTrafficIn = 3
        QuotaTrafficOut = 4
        QuotaTrafficTotal = 5
        NonQuotaTrafficIn = 6
        NonQuotaTrafficOut = 7
        NonQuotaTrafficTotal = 8
        CacheTrafficIn = 9
        NonCacheTrafficIn = 10
        ''' <summary>
        ''' This equals 10, the highest bit. A figure added after NonCacheTrafficIn must also become
        ''' LastItem to keep that true.
        ''' </summary>
        LastItem = NonCacheTrafficIn
    End Enum

    ''' <summary>Traffic figures sort by their bit number, key columns by the negated grouping field.</summary>
    Public Enum SortingFieldEnum
        ''' <summary>
        ''' Values 0 to 10 equal the WantedDataBitNumbers values, so a non-negative SortingField is
        ''' itself a WantedData bit number.
        ''' </summary>
        GeneralTrafficIn = 0
        GeneralTrafficOut = 1
        GeneralTrafficTotal = 2
        QuotaTrafficIn = 3
        QuotaTrafficOut = 4
        QuotaTrafficTotal = 5
        NonQuotaTrafficIn = 6
        NonQuotaTrafficOut = 7
        NonQuotaTrafficTotal = 8
        CacheTrafficIn = 9
        NonCacheTrafficIn = 10
        ''' <summary>
        ''' These are the GroupingFieldEnum values negated. Sorting by ClientUserName is stored as
        ''' -2 because GroupingFieldEnum.ClientUserName is 2.
        ''' </summary>
        ClientIP = -1
        ClientUserName = -2
        ShapingRule = -4
        QuotaRule = -5
    End Enum

    ''' <summary>
    ''' Png is the only member, which matches ReportImage's methods returning PNG values whatever
    ''' ImgFormat holds.
    ''' </summary>
    Public Enum ReportImageFormat
        Png
    End Enum

    <Serializable()> Public Class MyException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' The binary formatter rebuilds an ISerializable exception through this constructor. A
        ''' MyException thrown inside the service therefore reaches the remoting caller as a
        ''' MyException.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    ''' <summary>
    ''' ImgBuffer holds the encoded image bytes. The three methods return fixed PNG values and do
    ''' not look at ImgFormat.
    ''' </summary>
    <Serializable()> Public Class ReportImage
        Public ImgFormat As ReportImageFormat
        Public ImgBuffer As Byte()

        Public Function GetFileExtension() As String
            Return ".png"
        End Function

        Public Function GetDotNetImageFormat() As ImageFormat
            Return ImageFormat.Png
        End Function

        Public Function GetMimeType() As String
            Return "image/png"
        End Function
    End Class

    ''' <summary>One row of the ReportJobs table.</summary>
    <Serializable()> Public Class ReportJob
        Public Id As Integer
        Public Name As String
        Public PeriodType As PeriodTypeEnum
        Public StaticPeriodFrom As Date
        Public StaticPeriodTo As Date
        Public DynamicPeriodDuration As Integer
        Public DynamicPeriodTimeUnit As TimeUnitEnum
        Public WantedData As Long
        Public GroupingField As GroupingFieldEnum
        Public IncludeGraphs As Boolean
        Public ResultEntriesLimit As Integer
        ''' <summary>
        ''' Integer.MinValue is neither a traffic bit (0 to 10) nor a negated grouping field, so it
        ''' marks "no sorting". Fill keeps it when the column is NULL.
        ''' </summary>
        Public SortingField As Integer = Integer.MinValue
        Public AutoGenerate As Boolean
        Public NextPlannedGenerationDateTime As Date
        Public AutoGeneratePeriodDuration As Integer
        Public AutoGeneratePeriodTimeUnit As TimeUnitEnum
        Public MaximumStoredReportsCount As Integer
        Public SendReportsToEmail As String

        ''' <summary>
        ''' Id, Name, PeriodType, WantedData, IncludeGraphs and AutoGenerate are not wrapped in
        ''' IfNull, so a NULL in any of them makes the conversion throw. A NULL date becomes Date's
        ''' default value through CDate(Nothing), and NETToDBType turns that value back into NULL on
        ''' save.
        ''' </summary>
        Public Sub Fill(ByVal dr As DataRow)
            Id = CInt(dr("Id"))
            Name = CStr(dr("Name"))
            PeriodType = CType(CInt(dr("PeriodType")), PeriodTypeEnum)
            StaticPeriodFrom = CDate(IfNull(dr("StaticPeriodFrom"), Nothing))
            StaticPeriodTo = CDate(IfNull(dr("StaticPeriodTo"), Nothing))
            DynamicPeriodDuration = CInt(IfNull(dr("DynamicPeriodDuration"), 0))
            DynamicPeriodTimeUnit = CType(CInt(IfNull(dr("DynamicPeriodTimeUnit"), 0)), TimeUnitEnum)
            WantedData = CLng(dr("WantedData"))
            GroupingField = CType(CInt(IfNull(dr("GroupingField"), GroupingFieldEnum.None)), GroupingFieldEnum)
            IncludeGraphs = CBool(dr("IncludeGraphs"))
            ResultEntriesLimit = CInt(IfNull(dr("ResultEntriesLimit"), 0))
            SortingField = CInt(IfNull(dr("SortingField"), Integer.MinValue))
            AutoGenerate = CBool(dr("AutoGenerate"))
            NextPlannedGenerationDateTime = CDate(IfNull(dr("NextPlannedGenerationDateTime"), Nothing))
            AutoGeneratePeriodDuration = CInt(IfNull(dr("AutoGeneratePeriodDuration"), 0))
            AutoGeneratePeriodTimeUnit = CType(CInt(IfNull(dr("AutoGeneratePeriodTimeUnit"), 0)), TimeUnitEnum)
            MaximumStoredReportsCount = CInt(IfNull(dr("MaximumStoredReportsCount"), 0))
            ' DBToNETType turns NULL into Nothing, so CStr yields Nothing, not an empty string.
            SendReportsToEmail = CStr(Utils.DBToNETType(dr("SendReportsToEmail")))
        End Sub
    End Class

    ''' <summary>One row of the Reports table.</summary>
    <Serializable()> Public Class Report
        Public ReportId As Integer
        Public Status As ReportStatus
        Public GenerationStarted As Date
        Public GenerationFinished As Date
        Public GenerationErrorMsg As String
        Public ReportJobId As Integer
        Public ReportJobName As String
        Public PeriodFrom As Date
        Public PeriodTo As Date
        Public WantedData As Long
        Public GroupingField As GroupingFieldEnum
        Public IncludeGraphs As Boolean
        Public ResultEntriesLimit As Integer
        Public SortingField As Integer = Integer.MinValue
        Public FirstDayOfWeek As Integer
        Public ScheduledRun As Boolean
        Public ReportPeriodChunkCount As Integer

        ''' <summary>
        ''' Status, the job id and name, both period ends, FirstDayOfWeek and ScheduledRun must be
        ''' non-NULL. The remaining columns fall back to Date's default, Nothing, None, 0 or
        ''' Integer.MinValue as in ReportJob.Fill.
        ''' </summary>
        Public Sub Fill(ByVal dr As DataRow)
            ReportId = CInt(dr("ReportId"))
            Status = CType(CInt(dr("Status")), ReportStatus)
            GenerationStarted = CDate(IfNull(dr("GenerationStarted"), Nothing))
            GenerationFinished = CDate(IfNull(dr("GenerationFinished"), Nothing))
            GenerationErrorMsg = CStr(Utils.DBToNETType(dr("GenerationErrorMsg")))
            ReportJobId = CInt(dr("ReportJobId"))
            ReportJobName = CStr(dr("ReportJobName"))
            PeriodFrom = CDate(dr("PeriodFrom"))
            PeriodTo = CDate(dr("PeriodTo"))
            WantedData = CLng(dr("WantedData"))
            GroupingField = CType(CInt(IfNull(dr("GroupingField"), GroupingFieldEnum.None)), GroupingFieldEnum)
            IncludeGraphs = CBool(dr("IncludeGraphs"))
            ResultEntriesLimit = CInt(IfNull(dr("ResultEntriesLimit"), 0))
            SortingField = CInt(IfNull(dr("SortingField"), Integer.MinValue))
            FirstDayOfWeek = CInt(dr("FirstDayOfWeek"))
            ScheduledRun = CBool(dr("ScheduledRun"))
            ReportPeriodChunkCount = CInt(IfNull(dr("ReportPeriodChunkCount"), 0))
        End Sub
    End Class

    Public Module Utils

        ''' <summary>Nothing (an unset date or string) goes to the database as NULL.</summary>
        Public Function NETToDBType(ByVal Value As Object) As Object
            ' Only Nothing and the default Date become NULL. Zero, an empty string and any other
            ' value are stored unchanged.
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date AndAlso CDate(Value) = Nothing Then Return DBNull.Value
            Return Value
        End Function

        ''' <summary>
        ''' Fill uses this for string columns, so NULL becomes Nothing instead of reaching CStr as
        ''' DBNull, which would throw.
        ''' </summary>
        Public Function DBToNETType(ByVal Value As Object) As Object
            If Value Is DBNull.Value Then Return Nothing
            Return Value
        End Function

        ''' <summary>
        ''' The default is returned untouched, so the caller's conversion decides its meaning.
        ''' CDate(Nothing), for example, gives Date's default value.
        ''' </summary>
        Friend Function IfNull(ByVal Value As Object, ByVal DefaultValue As Object) As Object
            If Value Is DBNull.Value Then Return DefaultValue
            Return Value
        End Function

        Public Sub MyAssert(ByVal Condition As Boolean)
            ' The exception is MyException, so an assertion failing inside a remote call reaches
            ' the web front as that type.
            If Not Condition Then Throw New MyException("Internal error: assertion failed.")
        End Sub

        Public Function DateOnly(ByVal Value As Date) As Date
            ' The time of day is dropped: 14:30 on a day gives 00:00 of the same day.
            Return Value.Date
        End Function

        Public Function IsBitSetInLong(ByVal Value As Long, ByVal BitNumber As Integer) As Boolean
            ' 1L makes the shift 64-bit, so bits 0 to 63 work. For Value 516, bit 9 gives 516 And
            ' 512 = 512, which is True, and bit 3 gives 516 And 8 = 0, which is False.
            Return (Value And (1L << BitNumber)) <> 0
        End Function

        Public Sub SetBitInLong(ByRef Value As Long, ByVal BitNumber As Integer)
            ' The bit is ORed into the caller's variable. Setting bit 9 on 4 gives 516, and
            ' setting a bit that is already set leaves Value unchanged.
            Value = Value Or (1L << BitNumber)
        End Sub

        ''' <summary>Rounds to a whole number with thousands separators, e.g. 1234567.6 gives "1,234,568".</summary>
        Public Function FormatLong(ByVal Value As Double) As String
            ' Math.Round rounds halves to even by default, so 2.5 gives "2" and 3.5 gives "4". The
            ' separator follows the current culture.
            Return Math.Round(Value).ToString("#,0")
        End Function

        ''' <summary>Reads a signed 32-bit IP address as its unsigned value.</summary>
        Public Function IntegerIPAddressToLong(ByVal Value As Integer) As Long
            ' CLng sign-extends a negative Integer, and the mask keeps only the low 32 bits. So -1
            ' gives 4294967295, -2 gives 4294967294, and positive values pass unchanged.
            Return CLng(Value) And &HFFFFFFFFL
        End Function

        Public Function CapFirstLetter(ByVal Value As String) As String
            If String.IsNullOrEmpty(Value) Then Return Value
            ' Only the first character is upper-cased, using the current culture, so "client ip"
            ' becomes "Client ip".
            Return Char.ToUpper(Value.Chars(0)) & Value.Substring(1)
        End Function
    End Module

End Namespace
