Imports System.Configuration
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: SQL on the test config's database (values as parameters @p0, @p1 ...), Task rows,
''' and a task manager run that collects the logged lines.
''' </summary>
Module Tm
    Public Const TASK_CUSTOM = 0, TASK_EMAIL = 1, TASK_ALERT = 2, TASK_UPLOAD = 3, TASK_PCDMIS = 4
    Public Const TASK_IMPORT = 5, TASK_EXPORT = 6, TASK_REMINDER = 7, TASK_IMPORT2 = 9

    ''' <summary>
    ''' Runs strSQL and returns its first value, or Nothing.
    ''' </summary>
    Public Function Sql(ByVal strSQL As String, ByVal ParamArray values() As Object) As Object
        Return SqlOn(ConfigurationManager.AppSettings("SQLDatabase"), strSQL, values)
    End Function

    Public Function SqlOn(ByVal strDatabase As String, ByVal strSQL As String, ByVal ParamArray values() As Object) As Object
        Dim s = ConfigurationManager.AppSettings
        Using cnn As New SqlConnection("Data Source=" & s("SQLServer") & ";Initial Catalog=" & strDatabase & ";User ID=" & s("SQLUser") & ";Password=" & s("SQLPassword"))
            cnn.Open()
            Dim cmd As New SqlCommand(strSQL, cnn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim o = cmd.ExecuteScalar()
            Return If(IsDBNull(o), Nothing, o)
        End Using
    End Function

    ''' <summary>
    ''' Inserts a row and returns its new ID.
    ''' </summary>
    Public Function Insert(ByVal strTable As String, ByVal strColumns As String, ByVal ParamArray values() As Object) As Integer
        Dim strParams = String.Join(",", values.Select(Function(v, i) "@p" & i))
        Return Sql("INSERT INTO [" & strTable & "] (" & strColumns & ") VALUES (" & strParams & "); SELECT @@IDENTITY", values)
    End Function

    ''' <summary>
    ''' Empties the Task table and lets every log level through.
    ''' </summary>
    Public Sub Reset()
        Sql("DELETE FROM Task")
        Sql("UPDATE Sundry SET EventDetail=3, MailFrom='spc@example.com'")
    End Sub

    Public Function AddTask(ByVal strName As String, ByVal nType As Integer, ByVal strPath As String, ByVal strArgs As String, ByVal lInterval As Integer, Optional ByVal strSchedule As String = "") As Integer
        Return Insert("Task", "TaskName, TaskType, Path, Arguments, Interval, Schedule", strName, nType, strPath, strArgs, lInterval, strSchedule)
    End Function

    Public Function Logged(ByVal log As List(Of String), ByVal str As String) As Boolean
        Return log.Any(Function(l) l.Contains(str))
    End Function

    ''' <summary>
    ''' Starts a task manager, polls bDone with the lines logged so far until it is True (failing
    ''' after nSeconds), or just runs nSeconds without bDone, then stops it and returns the lines.
    ''' </summary>
    Public Function RunTasks(ByVal bDone As Func(Of List(Of String), Boolean), Optional ByVal nSeconds As Integer = 20) As List(Of String)
        Dim mgr As New clsQATaskManager
        Dim log As New List(Of String)
        AddHandler mgr.EventLogged, Sub(dte As DateTime, str As String)
                                        SyncLock log
                                            log.Add(str)
                                        End SyncLock
                                    End Sub
        mgr.StartTasks()
        Dim sw = Stopwatch.StartNew()
        Dim bOK As Boolean = False
        Do While Not bOK And sw.Elapsed.TotalSeconds < nSeconds
            Threading.Thread.Sleep(200)
            If bDone IsNot Nothing Then bOK = bDone(Snapshot(log))
        Loop
        mgr.StopTasks()
        If bDone IsNot Nothing Then Assert.True(bOK, "timed out; logged:" & vbLf & String.Join(vbLf, Snapshot(log)))
        Return Snapshot(log)
    End Function

    Private Function Snapshot(ByVal log As List(Of String)) As List(Of String)
        SyncLock log
            Return New List(Of String)(log)
        End SyncLock
    End Function

    ''' <summary>
    ''' A new empty folder under the temp folder.
    ''' </summary>
    Public Function NewFolder() As String
        Dim strDir = IO.Path.Combine(IO.Path.GetTempPath(), "QATaskManager.Tests", Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(strDir)
        Return strDir
    End Function
End Module
