' Holds Task records for scheduling. QATask keeps one row's fields in a QATable and reads or
' writes them by column name. QATaskCollection builds a SELECT, walks the rows with QASelect and
' loads one QATask per row. Each task reaches the database through its parent collection's root,
' so that root must be set before any task is built. GetTaskDueTime reads the free-text schedule
' with the help of DayScheduled and returns the milliseconds until the next run.
Imports System.Data.OleDb

' The QATask class for a single record
Public Class QATask
   Friend mParent As QATaskCollection
   Private mTable As New QATable

   Const STR_TABLE = "Task"
   Const STR_FIELD_ID = "TaskID"
   Const STR_FIELD_NAME = "TaskName"

   Public Sub New(ByVal cParent As QATaskCollection)
      mParent = cParent
      Init()
   End Sub

   Private Sub Init()
      BuildTable()
   End Sub

   ''' <summary>
   ''' Every typed property below goes through this indexer, so each field name must match a column
   ''' that BuildTable fetched into mTable.
   ''' </summary>
   Public Default Property Value(ByVal strField As String) As Object
      Get
         Return mTable.GetValue(strField)
      End Get
      Set(ByVal value As Object)
         mTable.SetValue(strField, value)
      End Set
   End Property

   ''' <summary>
   ''' Returns the result of QATable.Load; on an error, the preset False falls through the label and
   ''' is returned.
   ''' </summary>
   Friend Function Load(ByRef reader As QASelect)
      On Error GoTo gornisht
      Load = False
      Return mTable.Load(reader)
gornisht:

   End Function

   ''' <summary>
   ''' This chain goes through mParent, so a task built with a collection that has no root cannot
   ''' reach the database.
   ''' </summary>
   Private ReadOnly Property root() As clsQADatabase
      Get
         Return mParent.root
      End Get
   End Property

   Private ReadOnly Property DB() As clsDBSupport
      Get
         Return root.DB
      End Get
   End Property

   Public Property lTaskID() As Integer
      Get
         Return Me(STR_FIELD_ID)
      End Get
      Set(ByVal value As Integer)
         Me(STR_FIELD_ID) = value
      End Set
   End Property

   Public Property strTaskName() As String
      Get
         Return Me(STR_FIELD_NAME)
      End Get

      Set(ByVal value As String)
         Me(STR_FIELD_NAME) = value
      End Set
   End Property

   Public Property strPath() As String
      Get
         Return Me("Path")
      End Get

      Set(ByVal value As String)
         Me("Path") = value
      End Set
   End Property

   Public Property TaskType() As Integer
      Get
         Return Me("TaskType")
      End Get

      Set(ByVal value As Integer)
         Me("TaskType") = value
      End Set
   End Property

   Public Property strArguments() As String
      Get
         Return Me("Arguments")
      End Get

      Set(ByVal value As String)
         Me("Arguments") = value
      End Set
   End Property

   Public Property lInterval() As Long
      Get
         Return Me("Interval")
      End Get

      Set(ByVal value As Long)
         Me("Interval") = value
      End Set
   End Property

   Public Property strSchedule() As String
      Get
         Return Me("Schedule")
      End Get

      Set(ByVal value As String)
         Me("Schedule") = value
      End Set
   End Property

   ''' <summary>
   ''' Matches the weekday name anywhere in the lowercased schedule, for example "9:30 PM, Monday
   ''' Friday" with Friday gives True; a weekday that is not named gives False.
   ''' </summary>
   Public Function DayScheduled(ByVal dow As DayOfWeek) As Boolean

      If dow = DayOfWeek.Monday And InStr(1, LCase(strSchedule), "monday", CompareMethod.Binary) > 0 Then
         Return True
      ElseIf dow = DayOfWeek.Tuesday And InStr(1, LCase(strSchedule), "tuesday", CompareMethod.Binary) > 0 Then
         Return True
      ElseIf dow = DayOfWeek.Wednesday And InStr(1, LCase(strSchedule), "wednesday", CompareMethod.Binary) > 0 Then
         Return True
      ElseIf dow = DayOfWeek.Thursday And InStr(1, LCase(strSchedule), "thursday", CompareMethod.Binary) > 0 Then
         Return True
      ElseIf dow = DayOfWeek.Friday And InStr(1, LCase(strSchedule), "friday", CompareMethod.Binary) > 0 Then
         Return True
      ElseIf dow = DayOfWeek.Saturday And InStr(1, LCase(strSchedule), "saturday", CompareMethod.Binary) > 0 Then
         Return True
      ElseIf dow = DayOfWeek.Sunday And InStr(1, LCase(strSchedule), "sunday", CompareMethod.Binary) > 0 Then
         Return True
      End If

      Return False

   End Function

   Public Function GetTaskDueTime() As Long

      Dim str As String

      Dim nHour As Integer, nMinute As Integer
      Dim strHour As String, strMinute As String
      Dim nLength As String

      Dim nDay As Integer

      Dim nStartPostion As Integer

      Dim nHourOffset As Integer
      Dim timeNow As TimeSpan
      Dim timeDue As TimeSpan
      Dim timeScheduled As TimeSpan

      str = strSchedule

      ' The hour is the text before the first colon, and the minutes run from the colon to the
      ' next space; without both, the string calls or Integer.Parse throw, and nothing here
      ' catches that.
      nStartPostion = InStr(1, str, ":", CompareMethod.Binary)
      strHour = Left(str, nStartPostion - 1)
      nLength = InStr(nStartPostion + 1, str, " ", CompareMethod.Binary)
      strMinute = Mid(str, nStartPostion + 1, nLength - nStartPostion - 1)


      ' Only the text " am," marks morning; anything else counts as afternoon, so "9:30 PM,
      ' Monday" gives 21:30 and "12:15 am, Monday" gives 0:15.
      nHourOffset = (IIf(InStr(1, LCase(str), " am,", CompareMethod.Binary) > 0, 0, 1))

      nHour = Integer.Parse(strHour) Mod 12 + (IIf(nHourOffset = 1, 12, 0))
      nMinute = Integer.Parse(strMinute)

      ' calculate when the wait period should be
      nDay = Now.DayOfWeek
      ' Measures time from the start of the week: the day index (Sunday is 0) stands for whole
      ' days, so a scheduled slot can be subtracted directly.
      timeNow = New TimeSpan(nDay, DatePart(DateInterval.Hour, Now), DatePart(DateInterval.Minute, Now), 0)
      timeDue = timeNow - timeNow

      ' Looks for the first scheduled day from today through Saturday whose slot is still later
      ' than now.
      For x As Int32 = nDay To 6
         If DayScheduled(CType(x, DayOfWeek)) Then
            timeScheduled = New TimeSpan(x, nHour, nMinute, 0)
            timeDue = timeScheduled - timeNow
            If timeDue.TotalSeconds > 0 Then
               Return CType(timeDue.TotalMilliseconds, Long)
            End If
         End If
      Next

      ' Wraps into next week from Sunday. Today is included, so a slot already passed today lands
      ' seven days later. With now at Wednesday 10:00 and a schedule of Monday 9:00, this gives
      ' 1d9h + (7d - 3d10h) = 4d23h = 428,400,000 ms.
      Dim tsWeek As New TimeSpan(7, 0, 0, 0, 0)
      For x As Int32 = 0 To nDay
         If DayScheduled(CType(x, DayOfWeek)) Then
            timeScheduled = New TimeSpan(x, nHour, nMinute, 0)
            timeDue = timeScheduled + (tsWeek - timeNow)
            Return CType(timeDue.TotalMilliseconds, Long)
         End If
      Next

      'If we weren't able to find a day 'here'
      'that means something wrong with the schedule or a logic bug, return 5 days
      Return CType(5, Long) * 86400000

   End Function

   Private Sub BuildTable()

      On Error GoTo gornisht

      ' The table name and ID field must be set before GetFieldsFromTable fills the field list; if
      ' that fails, the error is swallowed and the task has no fields.
      mTable.strTable = STR_TABLE
      mTable.strID = STR_FIELD_ID
      DB.GetFieldsFromTable(mTable, STR_TABLE, STR_FIELD_ID)

gornisht:


   End Sub

End Class

'The QATaskCollection class for a collection of QATask records
Public Class QATaskCollection
   Inherits System.Collections.CollectionBase

   Const STR_SQL_POPULATE_ALL = "SELECT * FROM Task ORDER BY TaskName"

   ' Root API database
   Private mroot As clsQADatabase

   ''' <summary>
   ''' Must be set before any Populate, because DB and every loaded task reach the database through
   ''' it.
   ''' </summary>
   Friend Property root() As clsQADatabase
      Get
         Return mroot
      End Get
      Set(ByVal value As clsQADatabase)
         mroot = value
      End Set
   End Property

   Friend ReadOnly Property DB() As clsDBSupport
      Get
         Return root.DB
      End Get
   End Property


   ' An item accessor for the collection
   Default Public ReadOnly Property Item(ByVal index As Integer) As QATask
      Get
         Return CType(List.Item(index), QATask)
      End Get
   End Property

   ' Routine to add a variable to the collection.
   ' Generally not called by the user
   Friend Sub AddToCollection(ByVal tsk As QATask)
      List.Add(tsk)
   End Sub


   ' Populate the collection with all tasks
   Public Function Populate() As String
      Me.Clear()
      ' A task ID of 0 selects every task, ordered by name.
      Return PopulateTasks(0)
   End Function

   'Populate one task with given task id
   Public Function Populate(ByVal lTaskID As Long) As String
      Me.Clear()
      Return PopulateTasks(lTaskID)
   End Function

   Public Function PopulateType(ByVal nType As Integer) As String
      Me.Clear()
      Return PopulateSQL("SELECT * FROM Task WHERE TaskType = " & nType.ToString() & " ORDER BY TaskName")
   End Function

   Private Function PopulateTasks(Optional ByVal lTaskID As Integer = 0) As String

      On Error GoTo L_Error

      ' Callers get "True" on success or the error text on failure, never a Boolean.
      PopulateTasks = "False"
      Dim strSQL As String
      If (lTaskID > 0) Then
         strSQL = "SELECT * FROM Task WHERE TaskID = " & lTaskID.ToString() & " ORDER BY TaskName"
      Else
         strSQL = STR_SQL_POPULATE_ALL
      End If
      Return PopulateSQL(strSQL)

L_Error:
      Return Err.Description

   End Function

   Private Function PopulateSQL(ByVal strSQL As String) As String

      On Error GoTo L_Error

      PopulateSQL = "False"
      ' If this constructor fails, reader stays Nothing, which is why the error path checks it
      ' before closing.
      Dim reader As New QASelect(DB)
      reader.Execute(strSQL, Nothing)
      While reader.Read()

         Dim aTask As New QATask(Me)
         ' A row that fails to load is skipped silently rather than ending the read.
         If aTask.Load(reader) Then
            AddToCollection(aTask)
            aTask = Nothing
         End If

      End While
      reader.Close()

      Return "True"

L_Error:
      If reader IsNot Nothing Then reader.Close()
      Return Err.Description

   End Function


End Class
