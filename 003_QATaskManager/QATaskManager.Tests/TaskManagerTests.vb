Imports System.Configuration

''' <summary>
''' Each job run by clsQATaskManager from a Task row through its timer, then the rules they rest on.
''' </summary>
Public Class TaskManagerTests
    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so Reset runs before every test.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub StartTasksTakesTheSeatAndStopTasksReleasesIt()
        ' Two Task rows are added, yet the schedule line below reports 3 entries.
        AddTask("Program", TASK_CUSTOM, "", "", 3600)
        AddTask("Reminders", TASK_REMINDER, "", "", 3600)
        ' The restart flag is set and the tick cleared, so the test can see that starting the
        ' service resets RestartService to 0 and stamps a new SPCServerTic.
        Sql("UPDATE Sundry SET RestartService=1, SPCServerTic=NULL")
        Dim seat = "SELECT COUNT(*) FROM [User] WHERE Service<>0 AND Running<>0"
        ' RunTasks runs the service until the predicate over the log lines holds. Here that means
        ' a Service row with Running set exists and the schedule has been logged.
        Dim log = RunTasks(Function(l) Sql(seat) = 1 And Logged(l, "TASK SCHEDULE"))
        Assert.Contains("** STARTING SERVICE: Version 1.3 (022)", log)
        Dim schedule = log.First(Function(l) l.StartsWith("TASK SCHEDULE: 3 (True)"))
        Assert.Contains("Program Task Interval: 3600 sec;", schedule)
        Assert.Contains("Reminders Task Interval: 3600 sec;", schedule)
        Assert.Equal(0, CInt(Sql("SELECT RestartService FROM Sundry")))
        Assert.NotNull(Sql("SELECT SPCServerTic FROM Sundry"))
        Assert.Contains("** STOPPING SERVICE", log)
        ' Once RunTasks has stopped the service, no seat is marked as running.
        Assert.Equal(0, CInt(Sql(seat)))
    End Sub

    <Fact>
    Public Sub LocalDatabaseNamesTheConfiguredServer()
        Dim s = ConfigurationManager.AppSettings
        ' Two lines, each ending in CRLF, built from the SQLServer and SQLDatabase app settings.
        Assert.Equal("SQLServer: " & s("SQLServer") & vbCrLf & "SQLDatabase: " & s("SQLDatabase") & vbCrLf, New clsQATaskManager().LocalDatabase)
    End Sub

    <Fact>
    Public Sub EmailTaskSendsQueuedMailToThePickupFolder()
        ' The folder whose files are searched for the sent message.
        Dim strDir = "/tmp/QATaskManager.Tests.mail"
        IO.Directory.CreateDirectory(strDir)
        ' A unique subject tells this message apart from files and log lines left by other runs.
        Dim strSubject = "Test " & Guid.NewGuid.ToString("N")
        ' EmailSent 0 leaves the row queued. The task must set it to 1 and stamp DateTimeSent.
        Dim lID = Insert("EmailTrail", "DateTime, EmailSent, Subject, EmailTo, EmailFrom, Body", Now, 0, strSubject, "qa@example.com", "spc@example.com", "Body text")
        AddTask("Mail", TASK_EMAIL, "", "", 3600)
        RunTasks(Function(l) Logged(l, "SendEmails: " & strSubject & " sent to qa@example.com"))
        Assert.Equal(1, CInt(Sql("SELECT EmailSent FROM EmailTrail WHERE EmailTrailID=@p0", lID)))
        Assert.NotNull(Sql("SELECT DateTimeSent FROM EmailTrail WHERE EmailTrailID=@p0", lID))
        Assert.Contains(IO.Directory.GetFiles(strDir), Function(f) IO.File.ReadAllText(f).Contains(strSubject))
    End Sub

    ''' <summary>
    ''' A part with one alerting characteristic (limits 0 .. 10) and its data at t1, t2, t3.
    ''' </summary>
    Private Function AddAlertChar(ByVal strPart As String, ByVal strChar As String, ByVal nDefinition As Integer, ByVal dUSL As Double, ByVal dLSL As Double, ByVal dteAck As Date, ByVal ParamArray values() As Double) As Integer
        ' Data rows are timed one minute apart from 10:00 on a fixed day, so value i lands at
        ' minute i.
        Dim lPartID = Insert("Part", "PartName", strPart)
        Dim lCharID = Insert("Characteristic", "CharName, PartID, USL, LSL, AlertDefinitionID, AcknowledgeDate", strChar, lPartID, dUSL, dLSL, nDefinition, dteAck)
        For i = 0 To values.Length - 1
            Insert("Data", "CharID, DateTime, Value", lCharID, New Date(2026, 1, 1, 10, i, 0), values(i))
        Next
        Return lCharID
    End Function

    <Fact>
    Public Sub AlertTaskLogsValuesOutsideTheLimitsAndAcknowledgesThem()
        ' Values 5, 12 and -1 fall at 10:00, 10:01 and 10:02, with USL 10, LSL 0 and an
        ' acknowledgement before all of them. 12 is above the USL and -1 is below the LSL, so two
        ' alerts are expected.
        Dim lCharID = AddAlertChar("AlertPart", "Width", 1, 10, 0, New Date(1970, 1, 1), 5, 12, -1)
        AddTask("Alerts", TASK_ALERT, "", "", 60)
        Dim ack = "SELECT AcknowledgeDate FROM Characteristic WHERE CharID=@p0"
        ' The run ends when AcknowledgeDate reaches the time of the last value, 10:02.
        Dim log = RunTasks(Function(l) Sql(ack, lCharID) = New Date(2026, 1, 1, 10, 2, 0))
        Dim alerts = log.Where(Function(l) l.StartsWith("ALERT: AlertPart - Width: ")).ToList
        Assert.Equal(2, alerts.Count)
        ' Alerts are logged in time order, so 12 at 10:01 comes first.
        Assert.StartsWith("ALERT: AlertPart - Width: 12 at " & New Date(2026, 1, 1, 10, 1, 0).ToString, alerts(0))
        Assert.StartsWith("ALERT: AlertPart - Width: -1 at ", alerts(1))
    End Sub

    <Fact>
    Public Sub AlertsSkipAcknowledgedValuesUnsetLimitsAndCharsWithoutDefinition()
        ' Value 50 at 10:00 is already acknowledged; 1e6 at 10:01 meets no limit, as both are unset.
        Dim lCharID = AddAlertChar("QuietPart", "B Unset", 1, MIMENO.NULLDOUBLE, MIMENO.NULLDOUBLE, New Date(2026, 1, 1, 10, 0, 0), 50, 1000000.0)
        Dim lPartID = Sql("SELECT PartID FROM Characteristic WHERE CharID=@p0", lCharID)
        ' A second characteristic with limits 0 to 10 and definition 0. Its value 99 at 11:00 is
        ' out of range, yet it must neither alert nor be acknowledged.
        Dim lOther = Insert("Characteristic", "CharName, PartID, USL, LSL, AlertDefinitionID", "A None", lPartID, 10, 0, 0)
        Insert("Data", "CharID, DateTime, Value", lOther, New Date(2026, 1, 1, 11, 0, 0), 99)
        AddTask("Alerts", TASK_ALERT, "", "", 60)
        Dim ack = "SELECT AcknowledgeDate FROM Characteristic WHERE CharID=@p0"
        ' Acknowledgement still moves to 10:01, the first characteristic's latest value, even
        ' though nothing is logged for it.
        Dim log = RunTasks(Function(l) Sql(ack, lCharID) = New Date(2026, 1, 1, 10, 1, 0))
        Assert.DoesNotContain(log, Function(l) l.StartsWith("ALERT: QuietPart"))
        ' The characteristic without a definition keeps its initial AcknowledgeDate, so the task
        ' skipped it.
        Assert.Equal(New Date(1970, 1, 1), CDate(Sql(ack, lOther)))
    End Sub

    <Fact>
    Public Sub UploadTaskSendsPendingRowsToTheSiteAndMarksThem()
        Dim strName = "Priv " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim lID = Insert("Privilege", "PrivName", strName)
        AddTask("Upload", TASK_UPLOAD, "", "", 3600)
        ' The run also stops on any error line, so a failing upload ends early instead of running
        ' on.
        Dim log = RunTasks(Function(l) Logged(l, "Upload End:") Or Logged(l, "::Error"))
        Assert.Contains(log, Function(l) l.StartsWith("Upload End:"))
        Assert.Equal(1, CInt(Sql("SELECT Upload FROM Privilege WHERE PrivID=@p0", lID)))
        ' SqlOn queries the QAServer connection. Exactly one row with the unique name must arrive
        ' there.
        Assert.Equal(1, CInt(SqlOn("QAServer", "SELECT COUNT(*) FROM Privilege WHERE PrivName=@p0", strName)))
    End Sub

    <Fact>
    Public Sub UploadFunctionsSendEachKind()
        Dim strTag = Guid.NewGuid.ToString("N").Substring(0, 8)
        Insert("Privilege", "PrivName", "Priv " & strTag)
        Insert("Trace", "TraceName", "Trace " & strTag)
        Dim lUserID = Insert("User", "UserName", "User " & strTag)
        Dim lPartID = Insert("Part", "PartName, MarkUpload", "Part " & strTag, 1)
        Dim lCharID = Insert("Characteristic", "CharName, PartID", "Char " & strTag, lPartID)
        Insert("Data", "CharID, DateTime, Value, UserID", lCharID, New Date(2026, 2, 1), 4.5, lUserID)
        ' The upload functions are called directly, without timers, and each returns a report
        ' text.
        Dim mgr As New clsQATaskManager
        Assert.Contains("Priv Upload successful", mgr.UploadPrivileges())
        Assert.Contains("User Upload successful", mgr.UploadUsers())
        Assert.Contains("Trace Upload successful", mgr.UploadTraces())
        Assert.Contains("Part Upload successful", mgr.UploadParts())
        Assert.Contains("Char Upload successful", mgr.UploadChars())
        ' Data is sent for the characteristic ID given.
        Assert.Contains("Data Upload successful", mgr.UploadData(lCharID))
        For Each q In {"Privilege WHERE PrivName", "Trace WHERE TraceName", "[User] WHERE UserName", "Part WHERE PartName", "Characteristic WHERE CharName"}
            ' LIKE '% ' followed by the tag matches names that end in a space and the tag, such as
            ' 'Trace ab12cd34'.
            Assert.Equal(1, CInt(SqlOn("QAServer", "SELECT COUNT(*) FROM " & q & " LIKE @p0", "% " & strTag)))
        Next
        Assert.Equal(4.5, CDbl(SqlOn("QAServer", "SELECT Value FROM Data INNER JOIN Characteristic ON Data.CharID=Characteristic.CharID WHERE CharName=@p0", "Char " & strTag)))
    End Sub

    <Fact>
    Public Sub PcdmisTaskImportsTheReportAndRenamesIt()
        Dim strFile = IO.Path.Combine(NewFolder(), "report.txt")
        ' The assertions expect a USL of 10.0 + 0.05 = 10.05 and a stored value of 10.02 for part
        ' PCDPART and characteristic D1.
        IO.File.WriteAllLines(strFile, {"FILE: PCDPART x 2026-03-01 08:30:00", "DIM2: D1 10.0 0.05 0.05 10.02"})
        AddTask("PCDMIS", TASK_PCDMIS, "", strFile, 3600)
        ' The import counts as done once the report has been renamed to the extension .1.
        RunTasks(Function(l) IO.File.Exists(IO.Path.ChangeExtension(strFile, ".1")))
        Dim lCharID = Sql("SELECT CharID FROM Characteristic INNER JOIN Part ON Characteristic.PartID=Part.PartID WHERE PartName='PCDPART' AND CharName='D1'")
        ' Compared to 6 decimal places, since 10.0 + 0.05 is not exact in binary.
        Assert.Equal(10.05, CDbl(Sql("SELECT USL FROM Characteristic WHERE CharID=@p0", lCharID)), 6)
        Assert.Equal(10.02, CDbl(Sql("SELECT Value FROM Data WHERE CharID=@p0", lCharID)), 6)
    End Sub

    <Fact>
    Public Sub PartCharImportTaskAddsThePartsAndCharacteristicsOfItsFile()
        Dim strFile = IO.Path.Combine(NewFolder(), "parts.xml")
        Dim strPart = "XmlPart " & Guid.NewGuid.ToString("N")
        ' One part holding one characteristic named Bore, with a unique part name so that counts
        ' by name see only this file's rows.
        IO.File.WriteAllText(strFile, "<PARTS><Part><ID>7</ID><Name>" & strPart & "</Name><Characteristics><Characteristic><ID>3</ID><Name>Bore</Name></Characteristic></Characteristics></Part></PARTS>")
        Dim lTaskID = AddTask("Part import", TASK_IMPORT2, strFile, "", 3600)
        RunTasks(Function(l) Logged(l, "ImportPartChars: 1 parts imported from " & strFile))
        Dim strCount = "SELECT COUNT(*) FROM Characteristic INNER JOIN Part ON Characteristic.PartID=Part.PartID WHERE PartName=@p0 AND CharName='Bore'"
        Assert.Equal(1, CInt(Sql(strCount, strPart)))
        ' A second import finds the part and characteristic by name and adds nothing.
        Dim strReport = ""
        ' The importer is run directly with the task ID. It returns True and adds nothing, so the
        ' part and characteristic are matched by name.
        Assert.True(New QAImportManager.clsPartCharImporter().ImportPartChars(lTaskID, strReport))
        Assert.Equal(1, CInt(Sql(strCount, strPart)))
        ' An ID with no Task row returns False and leaves the message shown in strReport.
        Assert.False(New QAImportManager.clsPartCharImporter().ImportPartChars(lTaskID + 1, strReport))
        Assert.Equal("Task not found: " & (lTaskID + 1), strReport)
    End Sub

    <Fact>
    Public Sub ImportTaskRunsDueImportsAndWatchedFolders()
        Dim strDir = NewFolder()
        Dim strFile = IO.Path.Combine(strDir, "new.csv")
        ' Other imports are removed so that only the two added here can run.
        Sql("DELETE FROM ODBCImports")
        ' DueImport watches strDir with FSWDelete set and has no NextRefresh. LaterImport has a
        ' NextRefresh an hour ahead.
        Insert("ODBCImports", "ImportName, AutoImport, FSWPath, FSWDelete", "DueImport", 1, strDir, 1)
        Insert("ODBCImports", "ImportName, AutoImport, NextRefresh", "LaterImport", 1, Now.AddHours(1))
        AddTask("Imports", TASK_IMPORT, "", "", 60)
        Dim log = RunTasks(Function(l)
                               ' Once the due import has logged its run, the file is written once
                               ' to trigger the watch. The run stops when its arrival is logged
                               ' and the file is gone.
                               If Logged(l, "clsImport::CheckImports: DueImport") And Not Logged(l, "arrived") And Not IO.File.Exists(strFile) Then IO.File.WriteAllText(strFile, "1")
                               Return Logged(l, "arrived") And Not IO.File.Exists(strFile)
                           End Function)
        ' No characteristic takes this import's data, so ImportData stops with -3 (part not found).
        Assert.Contains("clsImport::CheckImports: DueImport imported -3", log)
        Assert.Contains("clsImport: " & strFile & " arrived, DueImport imported -3", log)
        ' LaterImport's NextRefresh is an hour away, so it never runs during the test.
        Assert.False(Logged(log, "LaterImport imported"))
    End Sub

    <Fact>
    Public Sub ExportTaskWritesTheAnalysisCsvAndMovesItsRefreshDates()
        Dim strDir = NewFolder()
        Dim lPartID = Insert("Part", "PartName", "ExportPart")
        Dim lCharID = Insert("Characteristic", "CharName, PartID", "Len", lPartID)
        Insert("Data", "CharID, DateTime, Value", lCharID, New Date(2026, 4, 1, 9, 0, 0), 1.5)
        Insert("Data", "CharID, DateTime, Value", lCharID, New Date(2026, 4, 1, 9, 5, 0), 2.25)
        ' An IntervalExportExcel of 3600 s should move RefreshNextExportExcel about an hour ahead,
        ' which is checked as 59 to 61 minutes.
        Dim lAnalID = Insert("Analysis", "AnalysisName, AutoExportExcel, PathExportExcel, IntervalExportExcel", "Weekly", 1, strDir, 3600)
        Insert("AnalysisChars", "AnalysisID, CharID", lAnalID, lCharID)
        AddTask("Exports", TASK_EXPORT, "", "", 60)
        Dim nextExport = "SELECT RefreshNextExportExcel FROM Analysis WHERE AnalysisID=@p0"
        Dim log = RunTasks(Function(l) Sql(nextExport, lAnalID) IsNot Nothing)
        ' The file has a header of DateTime and the characteristic name, then one row per data
        ' time in order, with times written as yyyy-MM-dd HH:mm:ss.
        Assert.Equal({"DateTime,Len", "2026-04-01 09:00:00,1.5", "2026-04-01 09:05:00,2.25"}, IO.File.ReadAllLines(IO.Path.Combine(strDir, "Weekly.csv")))
        Assert.Contains(log, Function(l) l.StartsWith("ExportAnalysis: Weekly: 2 rows, 1 characteristics written to "))
        Assert.InRange(CDate(Sql(nextExport, lAnalID)), Now.AddMinutes(59), Now.AddMinutes(61))
        Assert.NotNull(Sql("SELECT RefreshLastExportExcel FROM Analysis WHERE AnalysisID=@p0", lAnalID))
    End Sub

    <Fact>
    Public Sub ReminderTaskQueuesTheCalibrationEmail()
        Dim strTo = Guid.NewGuid.ToString("N") & "@example.com"
        ' The next calibration is three days away, with a reminder to a unique address. The task
        ' must queue one unsent mail and stamp ReminderSentDate.
        Dim lGageID = Insert("Gage", "UserGageID, NextCalDate, Reminder, ReminderTo, ReminderInt, ReminderUnit", "G-1", Today.AddDays(3), 1, strTo, 1, 1)
        AddTask("Reminders", TASK_REMINDER, "", "", 60)
        RunTasks(Function(l) Sql("SELECT COUNT(*) FROM EmailTrail WHERE EmailTo=@p0", strTo) = 1)
        Assert.Equal("Gage Calibration Reminder", Sql("SELECT Subject FROM EmailTrail WHERE EmailTo=@p0 AND EmailSent=0 AND EmailFrom='spc@example.com'", strTo))
        Assert.NotNull(Sql("SELECT ReminderSentDate FROM Gage WHERE GageID=@p0", lGageID))
    End Sub

    <Fact>
    Public Sub LicenceTickRenewsTheSeat()
        ' No Task rows are added, and the licence tick still runs.
        Dim log = RunTasks(Function(l) Logged(l, "SPCServer::License: SPCService Update Concurrent Users"))
        Assert.False(Logged(log, "License: Error"))
    End Sub

    <Fact>
    Public Sub LicenceTickRestartsTheServiceOnRequest()
        ' The restart request makes the service stop, which is logged, and start again.
        Dim log = RunUntilRestarted()
        Assert.Contains("** STOPPING SERVICE", log)
        Assert.Equal(0, CInt(Sql("SELECT RestartService FROM Sundry")))
    End Sub

    <Fact>
    Public Sub RestartRequestIsActedOnWhileAnUploadStartsWithEveryLicenceTick()
        ' The upload runs at 0, 15 and 30 s; the licence ticks at 0 and 30 s.
        AddTask("Upload", TASK_UPLOAD, "", "", 15)
        ' A restart is requested while uploads keep starting every 15 s.
        Dim log = RunUntilRestarted()
        Assert.Equal(0, CInt(Sql("SELECT RestartService FROM Sundry")))
        ' Every upload started before the restart ended before it.
        Dim before = log.Take(log.FindLastIndex(Function(s) s.StartsWith("** STARTING SERVICE")))
        ' FindLastIndex finds the second start, and Take keeps the lines before it. Matching
        ' counts mean no upload was cut off by the restart.
        Assert.Equal(before.Count(Function(s) s.StartsWith("Upload Start: FROM")), before.Count(Function(s) s.StartsWith("Upload End:")))
    End Sub

    ''' <summary>
    ''' Asks for a restart once the service has started and runs until it has started again, its
    ''' timers set, so that stopping it at the end stops them all.
    ''' </summary>
    Private Function RunUntilRestarted() As List(Of String)
        ' bAsked limits the restart request to a single UPDATE.
        Dim bAsked = False
        Return RunTasks(Function(l)
                            If Not bAsked And Logged(l, "TASK SCHEDULE") Then Sql("UPDATE Sundry SET RestartService=1") : bAsked = True
                            ' Two schedule lines mean the service has started twice. The 45 is
                            ' passed to RunTasks as its second argument.
                            Return l.Where(Function(s) s.StartsWith("TASK SCHEDULE")).Count = 2
                        End Function, 45)
    End Function

    <Fact>
    Public Sub CustomTaskStartsTheProgram()
        Dim strFile = IO.Path.Combine(NewFolder(), "ran")
        ' The program is /bin/sh, and the argument text makes it touch a file. The file appearing
        ' proves the process was started.
        AddTask("Program", TASK_CUSTOM, "/bin/sh", "-c ""touch '" & strFile & "'""", 3600)
        Dim log = RunTasks(Function(l) IO.File.Exists(strFile))
        Assert.Contains(log, Function(l) l.StartsWith("StartProcess: /bin/sh ARGS: -c"))
    End Sub

    <Fact>
    Public Sub AlertImportExportAndReminderTasksPollEvery60Seconds()
        ' Both ask for 1 s; the first timer starts at once, the second 5 s later.
        AddTask("A Reminders", TASK_REMINDER, "", "", 1)
        AddTask("B Program", TASK_CUSTOM, "", "", 1)
        ' B Program must fire at least twice while A Reminders fires only once, even though both
        ' asked for 1 s.
        Dim log = RunTasks(Function(l) l.Where(Function(s) s.EndsWith("OnTimedEvent: B Program")).Count >= 2)
        Assert.Single(log, Function(l) l.EndsWith("OnTimedEvent: A Reminders"))
    End Sub

    <Fact>
    Public Sub PollingTaskWithZeroIntervalIsNotReArmedForASetTime()
        ' The reminders tick at once and the program 5 s later; the reminders keep their 60 s period.
        AddTask("A Reminders", TASK_REMINDER, "", "", 0, "9:00 am, Monday")
        AddTask("B Program", TASK_CUSTOM, "", "", 1)
        Dim log = RunTasks(Function(l) Logged(l, "OnTimedEvent: B Program"))
        ' With interval 0 and a set time, the reminders still fire by polling, and no set-time due
        ' line is logged for them.
        Assert.True(Logged(log, "OnTimedEvent: A Reminders"))
        Assert.False(Logged(log, "A Reminders Next Set Time in:"))
    End Sub

    <Fact>
    Public Sub SetTimeTaskIsDueAtItsScheduledTime()
        Dim dte = Now.AddMinutes(3)
        ' Truncated to the minute, since the schedule text has minutes only.
        dte = dte.Date.AddHours(dte.Hour).AddMinutes(dte.Minute)
        ' The schedule uses a 12-hour clock: 14:05 on a Tuesday gives "2:05 pm, Tuesday", and hour
        ' 12 gives "0:05 pm".
        Dim strSchedule = IIf(dte.Hour < 12, dte.Hour, dte.Hour - 12) & ":" & dte.Minute.ToString("00") & IIf(dte.Hour < 12, " am, ", " pm, ") & dte.DayOfWeek.ToString
        AddTask("At", TASK_CUSTOM, "", "", 0, strSchedule)
        Dim log = RunTasks(Function(l) Logged(l, "TASK SCHEDULE"))
        Dim schedule = log.First(Function(l) l.StartsWith("TASK SCHEDULE"))
        ' The due time follows "At Next Set Time: " (18 characters) and runs up to the next CR.
        Dim strDue = schedule.Substring(schedule.IndexOf("At Next Set Time: ") + 18).Split(vbCr)(0)
        ' Due times count from the start of the current minute.
        Assert.InRange(CDate(strDue), dte, dte.AddSeconds(61))
    End Sub

    <Fact>
    Public Sub TaskRowThatVanishedIsLoggedAsNotFound()
        Dim lID = AddTask("Gone", TASK_CUSTOM, "", "", 1)
        Dim log = RunTasks(Function(l)
                               ' The row is deleted after its first firing, so the next firing
                               ' finds no Task row.
                               If Logged(l, "OnTimedEvent: Gone") Then Sql("DELETE FROM Task WHERE TaskID=@p0", lID)
                               Return Logged(l, "Task not found")
                           End Function)
        ' The logged block gives the task ID and a task count of 0.
        Assert.Contains(log, Function(l) l.StartsWith("Task not found" & vbCrLf & "TaskID: " & lID & vbCrLf & "nTaskCount: 0"))
    End Sub
End Class
