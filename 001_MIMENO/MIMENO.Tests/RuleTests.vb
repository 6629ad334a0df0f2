''' <summary>
''' Checks the schedule and parsing helpers. A schedule of a time and a day name gives the analysis
''' its next Excel export time and the task its wait in milliseconds, with 12 am read as hour 0 and
''' 12 pm as hour 12. An interval of 3600 seconds gives an hour from now even with a schedule set.
''' An empty schedule gives now, and "daily" gives Date.MinValue. ModifyRegionalDate rewrites dates
''' year first and leaves other text alone, UpdateUSL stores 10.5 under a comma culture, and a node
''' key splits into type and ID.
''' </summary>
Public Class RuleTests
    ' {0} is replaced by the name of the day dayOffset days from today.
    <Theory>
    <InlineData("7:30 am, {0}", 1, 7, 30)>
    <InlineData("7:30 pm, {0}", 1, 19, 30)>
    <InlineData("12:15 am, {0}", 1, 0, 15)>
    <InlineData("12:15 pm, {0}", 1, 12, 15)>
    <InlineData("12:00 am, {0}", 7, 0, 0)>
    Public Sub ScheduleGivesNextRunTime(strSchedule As String, nDays As Integer, nHour As Integer, nMinute As Integer)
        Dim api As New clsQADatabase(True)
        ' For "12:00 am" with 7 days, the day named is today's weekday and midnight has passed, so
        ' the next run is a week away.
        Dim dtDue As Date = Today.AddDays(nDays).AddHours(nHour).AddMinutes(nMinute)
        strSchedule = String.Format(strSchedule, dtDue.DayOfWeek.ToString)

        Dim anys As New QAAnalysis(api.Analysis)
        anys.Interval = 0
        anys.Schedule = strSchedule
        anys.UpdateRefreshDates_Excel()
        Dim dtNext As Date = anys.ExcelExportNext.Value
        Assert.Equal(dtDue, dtNext.AddSeconds(-dtNext.Second))

        Dim task As New QATask(api.Tasks)
        task.strSchedule = strSchedule
        Dim dtNow As Date = Now
        ' dDue is measured from the start of the current minute, so the range lets the task's
        ' figure fall up to a minute short, for the seconds already gone.
        Dim dDue As Double = (dtDue - dtNow.Date.AddMinutes(Math.Floor(dtNow.TimeOfDay.TotalMinutes))).TotalMilliseconds
        Assert.InRange(task.GetTaskDueTime(), dDue - 60000, dDue)
    End Sub

    <Fact>
    Public Sub IntervalOrBadScheduleGivesNextRunTime()
        Dim api As New clsQADatabase(True)
        Dim anys As New QAAnalysis(api.Analysis)
        anys.Interval = 3600
        anys.Schedule = "7:30 am, monday"
        anys.UpdateRefreshDates_Excel()
        Assert.InRange(anys.ExcelExportNext.Value, Now.AddMinutes(59), Now.AddMinutes(61))
        anys.Interval = 0
        anys.Schedule = ""
        anys.UpdateRefreshDates_Excel()
        Assert.InRange(anys.ExcelExportNext.Value, Now.AddMinutes(-1), Now)
        anys.Schedule = "daily"
        anys.UpdateRefreshDates_Excel()
        Assert.Equal(Date.MinValue, anys.ExcelExportNext.Value)

        Dim task As New QATask(api.Tasks)
        task.strSchedule = "9:30 am, daily"
        ' For a daily schedule the task gives 5 days in milliseconds, that is 432,000,000.
        Assert.Equal(5L * 86400000, task.GetTaskDueTime())
    End Sub

    <Theory>
    <InlineData("2024-03-05 2:07:09 PM", "2024/03/05 14:07:09")>
    <InlineData("2024-12-31", "2024/12/31")>
    <InlineData("not a date", "not a date")>
    Public Sub RegionalDateIsRewrittenYearFirst(strDate As String, strExpected As String)
        Assert.Equal(strExpected, New clsQADatabase(True).ModifyRegionalDate(strDate))
    End Sub

    <Fact>
    Public Sub LimitIsWrittenWithAPointUnderACommaCulture()
        Dim p = DbSetup.NewPart(DbSetup.Api(), "X")
        Dim ci = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            p.Characteristics(0).UpdateUSL(10.5)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ci
        End Try
        Assert.Equal(10.5, p.Characteristics.Populate(CInt(p.Characteristics(0).ID)).dUSL)
    End Sub

    <Theory>
    <InlineData("CHAR-5", "CHAR", -5)>
    <InlineData("ANYS", "ANYS", 0)>
    Public Sub NodeKeySplitsIntoTypeAndID(strNode As String, strType As String, nID As Integer)
        Dim api As New clsQADatabase(True)
        Assert.Equal(strType, api.GetNodeType(strNode))
        Assert.Equal(nID, api.GetNodeID(strNode))
    End Sub
End Class
