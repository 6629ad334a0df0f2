Imports System.Threading
Imports System.Configuration
Imports MIMENO
Partial Public Class clsQATaskManager
#Region "Events"
    Public Event EventLogged(ByVal dte As DateTime, ByVal str As String)
#End Region
    ''' <summary>
    ''' maTimers and the three arrays are parallel: timer n belongs to slot n, because both are
    ''' filled in the same loop order. OnTimedEvent relies on this when it re-arms maTimers(nIndex).
    ''' </summary>
    Private maTimers As New ArrayList
    Private malTaskID() As Long
    Private mabTaskRunning() As Boolean
    Private manTaskType() As Integer
    Private mImporter As New clsImport(Me)
    Const TASK_CUSTOM = 0
    Const TASK_EMAIL = 1
    Const TASK_ALERT = 2
    Const TASK_UPLOAD = 3
    Const TASK_PCDMIS = 4
    Const TASK_IMPORT = 5
    Const TASK_EXPORT = 6
    Const TASK_REMINDER = 7
    Const TASK_LICENSE = 8
    Const TASK_IMPORT2 = 9
    Const LICENSETASKID = -33
    Dim mstrVersion As String = "1.3 (022)"
    Dim mstrBETA As String = ""
    Dim mnDebug As Integer = 0

    Public Sub StartTasks()
        Dim api As MIMENO.clsQADatabase
        Dim strMessage As String = ""
        Dim strError As String
        Dim nTaskCount As Integer
        Dim strPopulated As String
        Dim strStartUpMessage As String
        Dim nCount As Integer
        Dim nNumTasksRunning As Integer
        Dim lTaskInterval As Long
        Dim lDueTime As Long

        On Error GoTo ErrorHandler

        maTimers.Clear()

        Dim timerDelegate As New TimerCallback(AddressOf OnTimedEvent)
        api = New MIMENO.clsQADatabase(False)

        If api.GetDatabaseFromConfig = False Then
            strMessage = "Unable to Get Database from Config File." & vbCrLf
            Log(strMessage, Nothing, 0)
            Exit Sub
        Else
            strMessage = ""
        End If
        ' On failure, strMessage comes back holding the error description that is logged below.
        If api.CheckDatabaseConnection(strMessage) = True Then
            mnDebug = api.nDebug
            strMessage = "Connection to Database Successful" & vbCrLf
            If (api.nDataSource = QAConstants.vistaDataSource.vMSAccess) Then
                strMessage = strMessage & "MDB: " & api.strAccessDatabase & vbCrLf
            Else
                strMessage = strMessage & "SQLServer: " & api.strSQLServer & vbCrLf
                strMessage = strMessage & "SQLDatabase: " & api.strSQLDatabase & vbCrLf
            End If
            strMessage = strMessage & "Debug: " & mnDebug.ToString & vbCrLf
            Log(("** STARTING SERVICE: Version " & mstrVersion) + IIf(Len(mstrBETA) > 0, " " & mstrBETA, ""), api)
            Log(strMessage, api)

        Else
            strMessage = "Database Connection Error" & vbCrLf & "Description: " & strMessage & vbCrLf
            strMessage = strMessage & "MDB: " & api.strAccessDatabase & vbCrLf
            strMessage = strMessage & "SQLServer: " & api.strSQLServer & vbCrLf
            strMessage = strMessage & "SQLDatabase: " & api.strSQLDatabase & vbCrLf
            strMessage = strMessage & "DataSource: " & api.nDataSource.ToString & vbCrLf
            Log(strMessage)
            Exit Sub
        End If

        ' Any pending restart request is cleared on startup, so the request that caused this start
        ' is not acted on again.
        TurnOFFRestart(api)

        'Check SPC
        CheckSPC()

        'Tic Sundry, so that all the users know that the service is running.
        api.Sundry.SPCServerTic()

        'Add Concurrent User License
        If (api.Users.AddServerLicense = True) Then
            Log("License: SPCService added to Concurrent Users", api, 3)
        Else
            Log("License: Error adding SPCService Concurrent User", api, 0)
        End If

        'Populate Tasks
        strPopulated = api.Tasks.Populate
        ' One slot more than the task count is reserved for the licence timer. ReDim takes an
        ' upper bound, so each array ends up with Count + 2 elements, and the last one keeps its
        ' default 0/False.
        nTaskCount = api.Tasks.Count + 1

        ReDim Preserve malTaskID(nTaskCount)
        ReDim Preserve mabTaskRunning(nTaskCount)
        ReDim Preserve manTaskType(nTaskCount)
        strStartUpMessage = "TASK SCHEDULE: " & nTaskCount.ToString & " (" & strPopulated & ") " & vbCrLf

        nNumTasksRunning = 0
        lTaskInterval = 0
        lDueTime = 0

        Dim task As MIMENO.QATask
        For Each task In api.Tasks
            Dim lTaskID As Long = task.lTaskID
            Dim nTaskType As Integer = task.TaskType

            malTaskID(nNumTasksRunning) = lTaskID
            mabTaskRunning(nNumTasksRunning) = False
            manTaskType(nNumTasksRunning) = nTaskType
            ' Alert, import, export and reminder tasks always poll every 60 s, whatever interval
            ' is configured. Other tasks use their interval in seconds, e.g. lInterval 300 gives
            ' 300000 ms.
            lTaskInterval = IIf(nTaskType = TASK_ALERT Or nTaskType = TASK_IMPORT Or nTaskType = TASK_EXPORT Or nTaskType = TASK_REMINDER, 60000, task.lInterval * 1000)
            ' A zero or negative interval means the task runs at a set time: the first due time
            ' comes from the task and the period is one week.
            If lTaskInterval > 0 Then
                ' The state is the task ID boxed as a Long. OnTimedEvent unboxes it with
                ' DirectCast to Long, so the array element type must stay Long.
                maTimers.Add(New System.Threading.Timer(timerDelegate, malTaskID(nNumTasksRunning), lDueTime, lTaskInterval))
                strStartUpMessage = strStartUpMessage & task.strTaskName & " Task Interval: " & task.lInterval.ToString & " sec; " & vbCrLf
            Else
                ' 7*24*60*60*1000 = 604800000 ms, which still fits in an Integer, so the
                ' multiplication does not overflow.
                lTaskInterval = 7 * 24 * 60 * 60 * 1000
                Dim lTaskDueTime As Long = task.GetTaskDueTime
                maTimers.Add(New System.Threading.Timer(timerDelegate, malTaskID(nNumTasksRunning), lTaskDueTime, lTaskInterval))
                strStartUpMessage = strStartUpMessage & task.strTaskName & " Next Set Time: " & DateAdd(DateInterval.Second, lTaskDueTime / 1000, Now()) & vbCrLf
            End If

            nNumTasksRunning = nNumTasksRunning + 1
            ' Start times are staggered by 5 s (0, 5000, 10000 ms ...) so polling tasks do not all
            ' fire together. The offset also advances for set-time tasks, which do not use it.
            lDueTime = lDueTime + 5000
        Next
        lTaskInterval = 30000
        ' The licence timer takes the last slot and fires at once, then every 30 s. Its sentinel
        ' ID makes OnTimedEvent renew the seat before any task lookup.
        malTaskID(nNumTasksRunning) = LICENSETASKID
        mabTaskRunning(nNumTasksRunning) = False
        manTaskType(nNumTasksRunning) = TASK_LICENSE
        maTimers.Add(New System.Threading.Timer(timerDelegate, malTaskID(nNumTasksRunning), 0, lTaskInterval))
        Log(strStartUpMessage, api)

        ' A new importer is created on every start. StopTasks kills the watchers of the previous
        ' one.
        mImporter = New clsImport(Me)
        ' Each timer callback creates its own database object, so this one is not kept.
        api = Nothing
        Exit Sub
ErrorHandler:
        strError = "Error in clsTaskManager::OnStart..." & Err.Description
        Log(strError)
    End Sub
    Public Sub StopTasks()
        On Error GoTo ErrorHandler
        Dim nCount As Integer
        For nCount = 0 To maTimers.Count - 1
            Dim tmr As System.Threading.Timer
            tmr = CType(maTimers(nCount), System.Threading.Timer)
            ' Change(-1, -1) disables the timer without disposing it. A callback that has already
            ' started still finishes.
            tmr.Change(-1, -1)
        Next
        maTimers.Clear()
        mImporter.KillWatchers()
        Log("** STOPPING SERVICE")
        Dim api As MIMENO.clsQADatabase = New MIMENO.clsQADatabase(True)
        ' The licence seat is released only after all timers are stopped, so a licence tick cannot
        ' renew it afterwards.
        api.Users.ClearServerLicense()
        Exit Sub
ErrorHandler:
    End Sub
    Public Sub Restart()
        On Error GoTo ErrorHandler

        StopTasks()
        ' No run starts once the timers are stopped, and one that has started still finishes.
        Do While AnyTaskRunning()
            Thread.Sleep(1000)
        Loop
        StartTasks()

        Exit Sub
ErrorHandler:
    End Sub
    Public ReadOnly Property LocalDatabase()
        Get
            On Error GoTo ErrorHandler
            Dim api As New MIMENO.clsQADatabase(False)

            If (api.GetDatabaseFromConfig = True) Then
                Return api.GetDBText
            Else
                Return "Database Not Found in Config File"
            End If

            Exit Property
ErrorHandler:
        End Get
    End Property
    Private Sub OnTimedEvent(ByVal state As Object)
        Dim lTaskID As Long
        Dim strPopulated As String
        Dim nTaskCount As Integer
        Dim task As MIMENO.QATask
        Dim nIndex As Integer = -1
        Dim strTaskName As String
        Dim strFullPath As String
        Dim strArguments As String
        Dim nTaskType As Integer
        Dim lInterval As Long

        On Error GoTo ErrorHandler

        lTaskID = DirectCast(state, Long)
        ' Need new API for each call so that each task has its own instance. 
        Dim api As New MIMENO.clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            Log("SPCServer::OnTimedEvent - Error connecting to database")
            Exit Sub
        End If

        ' Licence ticks are handled before Tasks.Populate, so they never look up a task row.
        If lTaskID = LICENSETASKID Then
            Log("SPCServer::License: SPCService Update Concurrent Users", api, 3)
            If (api.Users.UpdateServerLicense = False) Then
                Log("License: Error updating Concurrent User Tic", api, 3)
            End If
            ' A restart request is acted on at this tick. Restart waits for the runs under way.
            If CheckRestart(api) Then Restart()
            Exit Sub
        End If

        strPopulated = ""
        ' The task is reloaded on every tick, so edits to its path, arguments or interval take
        ' effect without a restart. If the row is missing, the tick is only logged and the timer
        ' keeps firing.
        strPopulated = api.Tasks.Populate(lTaskID)
        nTaskCount = api.Tasks.Count
        If nTaskCount <> 1 Then
            Dim strError As String
            strError = "Task not found" & vbCrLf
            strError = strError & "TaskID: " & lTaskID.ToString & vbCrLf
            strError = strError & "nTaskCount: " & nTaskCount.ToString & vbCrLf
            strError = strError & "strError: " & strPopulated & vbCrLf
            strError = strError & api.GetDBText
            Log(strError, api, 1)
            Exit Sub
        End If

        task = api.Tasks.Item(0)
        ' nIndex is -1 for a task that was not loaded when StartTasks ran. The reschedule below is
        ' skipped for it.
        nIndex = GetTaskIndex(task.lTaskID)
        strTaskName = task.strTaskName
        strFullPath = task.strPath
        strArguments = task.strArguments
        nTaskType = task.TaskType
        lInterval = task.lInterval
        Log("SPCServer::OnTimedEvent: " & strTaskName, api, 1)

        ' Threading.Timer callbacks run on pool threads and can overlap when a run outlasts the
        ' interval. The running flag makes such a tick skip instead. PCDMIS and custom-program
        ' tasks never set the flag.
        If mabTaskRunning(nIndex) Then
            Log(task.strTaskName & ": Task Already Running", api, 2)
            Exit Sub
        End If

        If nTaskType = TASK_EMAIL Then
            SendEmails(nIndex)
        ElseIf nTaskType = TASK_ALERT Then
            CheckAlerts(api, nIndex)
        ElseIf nTaskType = TASK_UPLOAD Then
            UploadDatabase(nIndex)
        ElseIf nTaskType = TASK_PCDMIS Then
            ImportPCDMIS(strArguments)
        ElseIf nTaskType = TASK_IMPORT Then
            mImporter.CheckImports()
        ElseIf nTaskType = TASK_IMPORT2 Then
            ImportPartChars(api, nIndex, lTaskID)
        ElseIf nTaskType = TASK_EXPORT Then
            CheckExports(api, nIndex)
        ElseIf nTaskType = TASK_REMINDER Then
            CheckReminders(api, nIndex)
        Else
            If (strFullPath <> "") Then
                StartProcess(strFullPath, strArguments)
            End If
        End If

        ' Set-time tasks are re-armed with a fresh due time after each run. The weekly period only
        ' applies if a run does not re-arm the timer. Alert, import, export and reminder tasks keep
        ' polling every 60 s, as StartTasks set them, whatever their interval.
        If nIndex >= 0 And lInterval <= 0 And Not (nTaskType = TASK_ALERT Or nTaskType = TASK_IMPORT Or nTaskType = TASK_EXPORT Or nTaskType = TASK_REMINDER) Then
            lInterval = 7 * 24 * 60 * 60 * 1000
            Dim lDueTime As Long = task.GetTaskDueTime
            If (api.bDebug()) Then
                Log(task.strTaskName & " Next Set Time in: " & lDueTime.ToString & " milliseconds", api, 2)
            End If
            Dim tmr As System.Threading.Timer = CType(maTimers(nIndex), System.Threading.Timer)
            tmr.Change(lDueTime, lInterval)
        End If

        api.Sundry.SPCServerTic()
        Exit Sub
ErrorHandler:
        If nIndex >= 0 Then mabTaskRunning(nIndex) = False
        Log("SPCServer::OnTimedEvent::Error: " & Err.Description, api)
    End Sub
    ''' <summary>
    ''' cAPI is ByRef. If the caller's variable is Nothing, LogToDatabase stores a newly created
    ''' database object in it.
    ''' </summary>
    Friend Sub Log(ByVal str As String, Optional ByRef cAPI As MIMENO.clsQADatabase = Nothing, Optional ByVal nDebug As Integer = 0)
        ' Lower levels are more important. A message is written only when its level does not
        ' exceed the configured debug level. Before the connection is read, mnDebug is 0, so only
        ' level-0 messages get through.
        If (nDebug <= mnDebug) Then
            LogToDatabase(str, cAPI)
            LogToEventViewer(str)
            RaiseEvent EventLogged(DateTime.Now, str)
        End If
    End Sub
    Private Sub LogToDatabase(ByVal str As String, ByRef cAPI As MIMENO.clsQADatabase)
        Dim evt As MIMENO.EventItem

        On Error GoTo ErrorHandler
        If IsNothing(cAPI) Then
            cAPI = New MIMENO.clsQADatabase(False)
            ' Without a reachable database, the entry is dropped silently. The event log and the
            ' EventLogged event still receive it.
            If cAPI.GetDatabaseFromConfig = False Then Exit Sub
            If cAPI.CheckDatabaseConnection(Nothing) = False Then Exit Sub
        End If

        evt = New MIMENO.EventItem(cAPI.Events)
        evt.dteDateTime = DateTime.Now
        ' The event body is cut to its first 200 characters.
        If str.Length > 200 Then
            evt.strBody = str.Substring(0, 200)
        Else
            evt.strBody = str
        End If
        cAPI.Events.Add(evt)
        Exit Sub
ErrorHandler:
    End Sub
    Private Sub LogToEventViewer(ByVal str As String)
        Dim strEventSource As String = "SPC Server"
        Dim strEventType As EventLogEntryType = EventLogEntryType.Information
        Dim strLogName As String = "SPC Server"
        Dim objEventLog As EventLog = New EventLog()

        str = "SPC Server: " & str

        ' Every exception, including failures to create the source, is swallowed so that logging
        ' never breaks the caller.
        Try
            If Not EventLog.SourceExists(strEventSource) Then
                EventLog.CreateEventSource(strEventSource, strLogName)
            End If
            objEventLog.Source = strEventSource
            objEventLog.WriteEntry(str, strEventType)
        Catch excp As Exception
        End Try
    End Sub
    Private Function CheckRestart(ByRef api As MIMENO.clsQADatabase) As Boolean
        Dim bRestart As Boolean = False
        Try
            Dim nRestart As Integer = api.Sundry.RestartService()
            ' This reads and clears the flag: any nonzero value counts as True and is reset to 0,
            ' so one request causes one restart.
            If nRestart Then
                api.Sundry.RestartService() = 0
            End If
            bRestart = (nRestart)
        Catch ex As Exception
            bRestart = False
        End Try
        Return bRestart
    End Function 'CheckRestart
    Private Sub TurnOFFRestart(ByRef api As MIMENO.clsQADatabase)
        Try
            api.Sundry.Populate()

            ' If SPC Service Restart turn off
            If api.Sundry.RestartService <> 0 Then
                api.Sundry.RestartService() = 0
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Function CheckSPC() As Boolean
        On Error GoTo ErrorHandler

        Return True
ErrorHandler:
    End Function
    Private Sub ExcelExportHandler(ByVal dte As DateTime, ByVal str As String)
        On Error GoTo ErrorHandler

        Log(str)
        Exit Sub
ErrorHandler:
    End Sub
    Private Sub CheckExports(ByRef api As MIMENO.clsQADatabase, ByVal nIndex As Integer)
        Dim strDT As String
        Dim lAnalID As Long
        Dim strPath As String
        Dim exExport As QAExportManager.clsExcel
        Dim strSelect As String

        On Error GoTo ErrorHandler

        ' The flag stays set for the whole export run, so a restart request waits for it
        ' (AnyTaskRunning).
        mabTaskRunning(nIndex) = True

        strDT = Now.ToString
        strDT = api.ModifyRegionalDate(strDT)
        strDT = api.WrapSQLDate(strDT)
        lAnalID = 0
        strPath = ""
        exExport = New QAExportManager.clsExcel
        AddHandler exExport.ExcelExportEvent, AddressOf ExcelExportHandler

        ' The current time is converted to regional format and wrapped as an SQL date literal.
        ' Only analyses with auto-export on whose next export time is null or already past are
        ' selected.
        strSelect = "SELECT * FROM Analysis WHERE Analysis.AutoExportExcel<>0 AND (Analysis.RefreshNextExportExcel IS NULL OR Analysis.RefreshNextExportExcel < " & strDT & ") ORDER BY AnalysisID"
        api.Analysis.PopulateSQL(strSelect)
        Dim anal As MIMENO.QAAnalysis
        For Each anal In api.Analysis
            lAnalID = anal.ID
            strPath = CStr(anal.Value("PathExportExcel"))
            exExport.ExportAnalysis(lAnalID, strPath, Nothing)
            ' Refresh dates are updated after each export, because selection depends on
            ' RefreshNextExportExcel.
            anal.UpdateRefreshDates_Excel()
        Next
        RemoveHandler exExport.ExcelExportEvent, AddressOf ExcelExportHandler

        mabTaskRunning(nIndex) = False
        Exit Sub
ErrorHandler:
        Log("Error in clsTaskManager::CheckExports: " & Err.Description)
        mabTaskRunning(nIndex) = False
    End Sub
    ''' <summary>
    ''' Returns the first matching slot, or -1 when the ID is not found.
    ''' </summary>
    Private Function GetTaskIndex(ByVal lTaskID As Long) As Integer
        Dim nIndex As Integer = -1

        Dim i As Integer
        For i = 0 To malTaskID.Count - 1
            If malTaskID(i) = lTaskID Then
                nIndex = i
                Exit For
            End If
        Next

        Return nIndex
    End Function
    Private Function AnyTaskRunning() As Boolean
        Dim bRunning As Boolean

        bRunning = False
        Dim i As Integer
        For i = 0 To mabTaskRunning.Count - 1
            If mabTaskRunning(i) Then
                bRunning = True
                Exit For
            End If
        Next
        Return bRunning
    End Function
    Private Function COMTaskRunning() As Boolean
        Dim bRunning As Boolean

        bRunning = False
        Dim i As Integer
        For i = 0 To mabTaskRunning.Count - 1
            If mabTaskRunning(i) And IsCOMTask(manTaskType(i)) Then
                bRunning = True
                Exit For
            End If
        Next
        Return bRunning
    End Function
    Private Function IsCOMTask(ByVal nTaskType As Integer) As Boolean
        ' Alerts and Excel exports are the tasks counted as COM tasks by COMTaskRunning.
        Return (nTaskType = TASK_ALERT Or nTaskType = TASK_EXPORT)
    End Function
    Private Function StartProcess(ByVal strEXE As String, ByVal strArgs As String) As Boolean
        Dim bConnection As Boolean
        Dim myProcess As System.Diagnostics.Process

        On Error GoTo ErrorHandler

        StartProcess = False
        Log("StartProcess: " & strEXE & " ARGS: " & strArgs)
        myProcess = New System.Diagnostics.Process
        myProcess.StartInfo.FileName = strEXE
        myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.StartInfo.Arguments = strArgs
        ' Start does not wait for the program to exit, so the task returns at once.
        StartProcess = myProcess.Start
        Exit Function
ErrorHandler:
        Log("Error in SPCService::StartProcess: " & Err.Description)
    End Function
    Private Sub ImportPartChars(ByRef api As MIMENO.clsQADatabase, ByVal nIndex As Integer, ByVal lTaskID As Integer)
        Dim strError As String
        Dim part As QAImportManager.clsPartCharImporter

        On Error GoTo ErrorHandler

        part = New QAImportManager.clsPartCharImporter
        strError = ""
        part.ImportPartChars(lTaskID, strError)
        Log("SPCService::QATaskManager::ImportPartChars: " & strError, api, 1)
        Exit Sub
ErrorHandler:
        Log("Error in SPCService::QATaskManager::ImportPartChars: " & Err.Description)
    End Sub
    Private Sub ImportPCDMIS(ByVal strPath As String)
        Dim strServer As String
        Dim strDatabaseLocation As String
        Dim bShareLogin As Boolean
        Dim bAutoLogin As Boolean
        Dim strDataSource As String
        Dim nDataSource As Integer
        Dim strUser As String
        Dim strPassword As String
        Dim strSQLServer As String
        Dim strSQLDatabase As String
        Dim strSQLUser As String
        Dim strSQLPassword As String
        Dim bWindowsAuthentication As Boolean

        On Error GoTo ErrorHandler

        Log("Importing PCDMIS: " & strPath)

        strServer = GetConfig("DatabaseLocation")
        strDataSource = GetConfig("DataSource")
        strDatabaseLocation = GetConfig("DatabaseLocation")
        strUser = GetConfig("UserName")
        strPassword = GetConfig("Password")
        strSQLServer = GetConfig("SQLServer")
        strSQLDatabase = GetConfig("SQLDatabase")
        strSQLUser = GetConfig("SQLUser")
        strSQLPassword = GetConfig("SQLPassword")
        ' Any value other than the text "True", including a missing key, gives False.
        bShareLogin = IIf(GetConfig("ShareLogin") = "True", True, False)
        bAutoLogin = IIf(GetConfig("AutoLogin") = "True", True, False)
        bWindowsAuthentication = IIf(GetConfig("WindowsAuthentication") = "True", True, False)

        ' DataSource defaults to 1 when it is empty or unrecognised. Here Access is 1, SQLServer
        ' is 2 and the listed SQL editions are 3, which differs from api.nDataSource, where 0 is
        ' shown as MDB.
        nDataSource = 1
        If (strDataSource = "Access") Then
            nDataSource = 1
        ElseIf (strDataSource = "SQLServer") Then
            nDataSource = 2
        ElseIf (strDataSource = "SQLExpress" Or strDataSource = "SQL2005" Or strDataSource = "SQL2008" Or strDataSource = "SQL2010") Then
            nDataSource = 3
        End If

        Dim pcd As New clsPCDMIS(strDatabaseLocation, strSQLServer, strSQLDatabase, bShareLogin, bAutoLogin, strSQLUser, strSQLPassword, bWindowsAuthentication, nDataSource)
        pcd.Import(strPath)
        Exit Sub
ErrorHandler:
        Log("Error in SPCService::ImportPCDMIS: " & Err.Description)
    End Sub
    Private Sub SendEmails(ByVal nIndex As Integer)
        Dim task As clsEmail

        On Error GoTo ErrorHandler

        mabTaskRunning(nIndex) = True
        task = New clsEmail(Me)
        task.SendEmails()
        mabTaskRunning(nIndex) = False
        Exit Sub
ErrorHandler:
        mabTaskRunning(nIndex) = False
        Log("Error in SPCService::SendEmails: " & Err.Description)
    End Sub
    Private Sub UploadDatabase(ByVal nIndex As Integer)
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        mabTaskRunning(nIndex) = True
        task = New clsUpload(Me)
        task.Upload()
        mabTaskRunning(nIndex) = False
        Exit Sub
ErrorHandler:
        mabTaskRunning(nIndex) = False
        Log("Error in SPCService::UploadDatabase: " & Err.Description)
    End Sub

#Region "Custom Upload"
    Public Function UploadPrivileges() As String
        Dim strFinished As String
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        ' The function-name variable holds "", which is returned when the handler runs.
        UploadPrivileges = ""
        task = New clsUpload(Me)
        strFinished = ""
        task.UploadPrivs(strFinished)
        Return strFinished
        Exit Function
ErrorHandler:
        Log("Error in SPCService::UploadPrivileges: " & Err.Description)
        Return UploadPrivileges
    End Function
    Public Function UploadUsers() As String
        Dim strFinished As String
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        UploadUsers = ""
        task = New clsUpload(Me)
        strFinished = ""
        task.UploadUsers(strFinished)
        Return strFinished
        Exit Function
ErrorHandler:
        Log("Error in SPCService::UploadUsers: " & Err.Description)
        Return UploadUsers
    End Function
    Public Function UploadTraces() As String
        Dim strFinished As String
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        UploadTraces = ""
        task = New clsUpload(Me)
        strFinished = ""
        task.UploadTraces(strFinished)
        Return strFinished
        Exit Function
ErrorHandler:
        Log("Error in SPCService::UploadTraces: " & Err.Description)
        Return UploadTraces
    End Function
    Public Function UploadParts() As String
        Dim strFinished As String
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        UploadParts = ""
        task = New clsUpload(Me)
        strFinished = ""
        task.UploadParts(strFinished)
        Return strFinished
        Exit Function
ErrorHandler:
        Log("Error in SPCService::UploadTraces: " & Err.Description)
        Return UploadParts
    End Function
    Public Function UploadChars() As String
        Dim strFinished As String
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        UploadChars = ""
        task = New clsUpload(Me)
        strFinished = ""
        task.UploadChars(strFinished)
        Return strFinished
        Exit Function
ErrorHandler:
        Log("Error in SPCService::UploadTraces: " & Err.Description)
        Return UploadChars
    End Function
    Public Function UploadData(Optional ByVal lCharID As Long = 0) As String
        Dim strFinished As String
        Dim task As clsUpload

        On Error GoTo ErrorHandler

        UploadData = ""
        task = New clsUpload(Me)
        strFinished = ""
        task.UploadData(strFinished, lCharID)
        Return strFinished
        Exit Function
ErrorHandler:
        Log("Error in SPCService::UploadTraces: " & Err.Description)
        Return UploadData
    End Function

#End Region

#Region "Configurations"
    Public Function GetConfig(ByVal strKey As String) As String
        Dim strResult As String = ""
        ' The running executable's .config file is reopened on every call, so a missing key or a
        ' read error returns "".
        Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

        Try
            Dim value As KeyValueConfigurationElement = config.AppSettings.Settings.Item(strKey)
            If Not value Is Nothing Then
                strResult = value.Value
            End If
        Catch ex As Exception
            strResult = ""
        End Try

        Return strResult
    End Function
#End Region
    Private Sub CheckReminders(ByRef api As MIMENO.clsQADatabase, ByVal nIndex As Integer)
        Dim gage As MIMENO.QAGage
        Dim lID As Long
        Dim strName As String
        Dim dteNext As Date
        Dim dteNow As Date
        Dim nReminderInt As Integer
        Dim nReminderUnit As Integer
        Dim dteRemind As Date
        Dim bSend As Boolean
        Dim strFrom As String
        Dim email As MIMENO.QAEmail

        On Error GoTo ErrorHandler
        mabTaskRunning(nIndex) = True
        Log("clsTaskManager::CheckReminders", api, 3)

        dteNow = Date.Now
        strFrom = CStr(api.Sundry.Value("MailFrom") + "")
        api.Gages.PopulateReminders()
        For Each gage In api.Gages
            lID = gage.ID
            strName = gage.Name
            If (gage.NextCalDate.HasValue()) Then
                dteNext = gage.NextCalDate.Value()
                nReminderInt = gage.ReminderInt
                nReminderUnit = gage.ReminderUnit
                ' ReminderUnit 0 counts days, 1 weeks and 2 months before NextCalDate. For
                ' example, ReminderInt 2 with unit 1 reminds 14 days before calibration.
                If (nReminderUnit = 0) Then
                    dteRemind = DateAdd(DateInterval.Day, -nReminderInt, dteNext)
                ElseIf (nReminderUnit = 1) Then
                    dteRemind = DateAdd(DateInterval.Day, -(nReminderInt * 7), dteNext)
                ElseIf (nReminderUnit = 2) Then
                    dteRemind = DateAdd(DateInterval.Month, -nReminderInt, dteNext)
                End If
                Log("CheckReminders: " & strName & " - NextCalDate: " & dteNext.ToString & " - ReminderDate: " & dteRemind.ToString, api, 3)
                If (dteNow >= dteRemind) Then
                    bSend = False
                    ' A reminder is sent once per cycle: when none was sent yet, or when the last
                    ' one predates this cycle's reminder date.
                    If (gage.ReminderSentDate.HasValue() = True) Then
                        bSend = (gage.ReminderSentDate.Value() < dteRemind)
                    Else
                        ' A Nullable with no value boxes to Nothing, and IsDate(Nothing) is False,
                        ' so a gage never reminded always gets one.
                        bSend = IsDate(gage.ReminderSentDate) = False
                    End If
                    If (bSend = True) Then
                        Log("CheckReminders: Send Email Gage Calibration Reminder to " & gage.ReminderTo, api, 3)
                        ' The sent date is stamped before the e-mail is queued.
                        gage.UpdateReminderSentDate()
                        email = New MIMENO.QAEmail(api.Emails)
                        email.strSubject = "Gage Calibration Reminder"
                        email.dteDate = dteNow
                        ' The e-mail is only queued here with nEmailSent 0. The e-mail task sends
                        ' it later.
                        email.nEmailSent = 0
                        email.EmailFrom = strFrom
                        email.EmailTo = gage.ReminderTo
                        email.Body = gage.GetReminderBody
                        api.Emails.Add(email)
                    End If
                End If
            Else
                ' No calibration date set, do not send reminder.
            End If
        Next
        mabTaskRunning(nIndex) = False
        Exit Sub
ErrorHandler:
        Log("Error in clsTaskManager::CheckReminders: " & Err.Description)
        mabTaskRunning(nIndex) = False
    End Sub
End Class
