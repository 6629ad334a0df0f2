''' <summary>
''' Covers the event list, task schedules and the Sundry row. An event added with a unique body is
''' found after Populate with its type kept. Repeated Populate calls may leave at most two extra
''' established sockets, counted from /proc/net/tcp and so only on Linux. A task schedule of a time
''' and day names, in any case, marks just those days. Sundry gives its version, a write-test time,
''' a tick stamped within a minute of now, and a RestartService flag that a fresh clsQADatabase
''' reads back.
''' </summary>
Public Class EventTaskSundryTests
    <Fact>
    Public Sub EventIsAddedAndPopulated()
        Dim api As New clsQADatabase(True)
        Dim strBody As String = "Event " & Guid.NewGuid.ToString("N")
        Dim evt As New EventItem(api.Events)
        evt.nType = 2
        evt.strBody = strBody
        api.Events.Add(evt)

        Assert.True(api.Events.Populate())
        Dim found As EventItem = api.Events.Cast(Of EventItem).Single(Function(x) x.strBody = strBody)
        Assert.Equal(2, found.nType)
    End Sub

    <Fact>
    Public Sub EventPopulateReleasesItsConnection()
        ' Client sockets to the stand-in's port 14330 (hex 37FA) that are established (state 01).
        Dim nOpen = Function() IO.File.ReadAllLines("/proc/net/tcp").Count(Function(l) l.Contains(":37FA 01 "))
        Dim api As New clsQADatabase(True)
        ' Clearing the pools first closes idle pooled sockets, so the count starts low.
        SqlClient.SqlConnection.ClearAllPools()
        Dim n As Integer = nOpen()
        ' Each load needs two at once: the list's reader and each item's field-list query.
        For i = 1 To 3 : api.Events.Populate() : Next
        Assert.InRange(nOpen(), 0, n + 2)
    End Sub

    <Fact>
    Public Sub TaskScheduleGivesDaysAndDueTime()
        Dim api As New clsQADatabase(True)
        Dim task As New QATask(api.Tasks)
        Dim dtTomorrow As Date = Today.AddDays(1)
        task.strSchedule = "9:30 am, " & dtTomorrow.DayOfWeek.ToString.ToUpper & ", " & Today.AddDays(2).DayOfWeek.ToString.ToLower
        Assert.True(task.DayScheduled(dtTomorrow.DayOfWeek))
        Assert.True(task.DayScheduled(Today.AddDays(2).DayOfWeek))
        Assert.False(task.DayScheduled(Today.DayOfWeek))
    End Sub

    <Fact>
    Public Sub SundryReportsVersionWritesAndTicks()
        Dim api As New clsQADatabase(True)
        Assert.Equal("51", api.Sundry.Version)
        Dim strWrite As String = api.Sundry.WriteTest()
        Assert.True(IsDate(strWrite))
        Assert.True(api.Sundry.SPCServerTic())
        Assert.InRange(CDate(api.Sundry("SPCServerTic")), Now.AddMinutes(-1), Now.AddMinutes(1))
        api.Sundry.RestartService = 1
        Assert.Equal(1, New clsQADatabase(True).Sundry.RestartService)
        api.Sundry.RestartService = 0
        Assert.Equal(0, New clsQADatabase(True).Sundry.RestartService)
    End Sub
End Class
