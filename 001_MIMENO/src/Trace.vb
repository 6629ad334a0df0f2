Imports System.Data
Imports System.Data.OleDb


' The QATrace class for a single record
Public Class QATrace
    Friend mParent As QATraceCollection
    Friend mDB As clsDBSupport
    Friend mTable As New QATable
    Private mCodes As clsTraceCodeCollection

    Const STR_TABLE = "Trace"
    Const STR_FIELD_ID = "TraceID"
    Const STR_FIELD_TRACENAME = "TraceName"

    ''' <summary>
    ''' Without a parent, DB dereferences Nothing inside BuildTable. The error is swallowed, so this
    ''' trace gets no fields and none of the defaults set there.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal cParent As QATraceCollection)
        mParent = cParent
        Init()
    End Sub

    ''' <summary>
    ''' mCodes is created even if BuildTable failed.
    ''' </summary>
    Private Sub Init()
        BuildTable()
        mCodes = New clsTraceCodeCollection(Me)
    End Sub

    Private ReadOnly Property DB() As clsDBSupport
        Get
            Return mParent.DB
        End Get
    End Property

    Default Public Property Value(ByVal strField As String) As Object
        Get
            Return mTable.GetValue(strField)

        End Get
        Set(ByVal value As Object)
            mTable.SetValue(strField, value)
        End Set
    End Property

    Friend Function Load(ByRef reader As QASelect)
        On Error GoTo gornisht
        Load = False
        Return mTable.Load(reader)
gornisht:

    End Function

    ''' <summary>
    ''' Row-based load, used by QATraceCollection.Upload for each incoming DataRow.
    ''' </summary>
    Friend Function Load(ByRef dt As DataTable, ByRef dr As DataRow) As Boolean
        On Error GoTo gornisht
        Load = False
        Return mTable.Load(dt, dr)
gornisht:

    End Function

    'Loads a trace by trace id
    Public Sub Load(ByVal lID As Long)

        On Error GoTo gornisht

        ' Errors are ignored and nothing is returned to the caller.
        DB.SQLSelect(STR_TABLE, STR_FIELD_ID, mTable.FieldArray, lID)

gornisht:

    End Sub

   ''' <summary>
   ''' bAddNew is passed to QATable.Save; Upload passes True for new rows and False for matched
   ''' ones. On any error the message is logged and False is returned.
   ''' </summary>
   Friend Function Save(Optional bAddNew As Boolean = False) As Boolean

      On Error GoTo gornisht

      Save = False

      Return mTable.Save(DB, bAddNew, Nothing)

gornisht:
      DB.Log("MIMENO::clsQATrace::Save(): " & Err.Description, True, 1)
      Return Save

   End Function

    Friend Function UniqueName(ByVal strName As String) As Boolean

        UniqueName = True
        ' Returns the negation of clsDBSupport.UniqueName for this name in the TraceName column.
        UniqueName = Not DB.UniqueName(STR_TABLE, STR_FIELD_TRACENAME, strName, "")

    End Function

    Public ReadOnly Property TraceCodes() As clsTraceCodeCollection
        Get
            Return mCodes
        End Get
    End Property

   Public Property strTraceName() As String
      Get
         Return Me(STR_FIELD_TRACENAME)
      End Get

      Set(ByVal value As String)
         Me(STR_FIELD_TRACENAME) = value
      End Set
   End Property


    Public Property lTraceID() As Integer
        Get
            Return Me(STR_FIELD_ID)
        End Get
        Set(ByVal value As Integer)
            Me(STR_FIELD_ID) = value
        End Set
    End Property

    ' Build the table
   Public Sub BuildTable()

      On Error GoTo gornisht

      mTable.strTable = STR_TABLE
      mTable.strID = STR_FIELD_ID
      DB.GetFieldsFromTable(mTable, STR_TABLE, STR_FIELD_ID)
      ' Defaults are applied after field discovery. LastEditDate is taken when the object is
      ' built, not when it is saved.
      mTable.SetValue(STR_FIELD_ID, 0)
      mTable.SetValue(STR_FIELD_TRACENAME, "")
      mTable.SetValue("ActiveStatus", 0)
      mTable.SetValue("LastEdit", "API")
      mTable.SetValue("LastEditDate", Now)
      mTable.SetValue("IsACCA", 0)
      mTable.SetValue("Persistent", 0)

      mTable.SetValue("GroupID", -1)

      mTable.SetValue("StoreTraceCodes", 0)
      mTable.SetValue("UniqueValues", 0)

gornisht:


   End Sub
End Class

' A single trace code record
Public Class clsTraceCode

   ''' <summary>
   ''' Set directly or by clsTraceCodeCollection.AddToCollection from the owning trace; AddCode
   ''' needs it.
   ''' </summary>
   Friend mDB As clsDBSupport

   Private mlTraceID As Integer
   Private mlTraceCodeID As Integer
   Private mstrCodeName As String
   Private mlLockID As Long
   Dim cmdGetIdentity As OleDbCommand

   Friend Property DB() As clsDBSupport
      Get
         Return mDB
      End Get
      Set(ByVal value As clsDBSupport)
         mDB = value
      End Set
   End Property

   Public Property strCodeName() As String
      Get
         Return mstrCodeName
      End Get
      Set(ByVal value As String)
         mstrCodeName = value
      End Set
   End Property


   Public Property lTraceID() As Integer
      Get
         Return mlTraceID
      End Get
      Set(ByVal value As Integer)
         mlTraceID = value
      End Set
   End Property

   Public Property lTraceCodeID() As Integer
      Get
         Return mlTraceCodeID
      End Get
      Set(ByVal value As Integer)
         mlTraceCodeID = value
      End Set
   End Property

   ''' <summary>
   ''' The inserted name comes from strCodeName. SQL Server sources go to AddCodeSQL. The Access
   ''' path needs lTraceID of at least 1 and an openable connection, otherwise it returns False;
   ''' errors also return False.
   ''' </summary>
   Public Function AddCode(ByVal strTraceCode As String) As Boolean

      On Error GoTo gornisht
      AddCode = False

      If mDB.mDataSource = vistaDataSource.vMSSQL Or _
        mDB.mDataSource = vistaDataSource.vMSSQLEXPRESS Then
         Return AddCodeSQL(strTraceCode)
      End If

      If mlTraceID < 1 Then
         Return False
      End If

      Dim cnn As New OleDbConnection
      If mDB.OpenDatabase(cnn, Nothing) Then

         Dim strSQL As String
         Dim strInsertSQL As String

         ' Fill creates the TraceCodes columns even when no row matches this filter, which gives
         ' NewRow its schema.
         strSQL = "SELECT * FROM TraceCodes WHERE TraceCodeID = 0"
         strInsertSQL = "INSERT INTO [TraceCodes](TraceCodeName,TraceID,ActiveStatus) VALUES(@TraceCodeName,@TraceID,@ActiveStatus)"

         Dim da As New OleDbDataAdapter
         da.SelectCommand = New OleDbCommand(strSQL, cnn)
         da.InsertCommand = New OleDbCommand(strInsertSQL, cnn)

         ' OLE DB binds parameters by position, not by name, so they must be added in the same
         ' order as the VALUES list.
         da.InsertCommand.Parameters.Add("@TraceCodeName", OleDbType.Char, 0, "TraceCodeName")
         da.InsertCommand.Parameters.Add("@TraceID", OleDbType.Integer, 0, "TraceID")
         da.InsertCommand.Parameters.Add("@ActiveStatus", OleDbType.Integer, 0, "ActiveStatus")

         cmdGetIdentity = New OleDbCommand
         cmdGetIdentity.CommandText = "SELECT @@IDENTITY"
         cmdGetIdentity.Connection = cnn

         Dim ds As New DataSet
         da.Fill(ds)

         Dim drowCode As DataRow = ds.Tables(0).NewRow()

         drowCode("TraceCodeName") = strCodeName
         drowCode("TraceID") = lTraceID
         drowCode("ActiveStatus") = 0

         ds.Tables(0).Rows.Add(drowCode)

         ' Update runs InsertCommand once for the single added row.
         da.Update(ds)

         ds.AcceptChanges()

         ds = Nothing

         cnn.Close()

         cnn = Nothing
         Return True

      End If

gornisht:
      If cnn IsNot Nothing Then cnn.Close()

   End Function

   ''' <summary>
   ''' Requires mlTraceID of at least 1. Connects with SQL Server authentication built from mDB's
   ''' server, database and credentials, then inserts the same way as the Access path. Errors return
   ''' False.
   ''' </summary>
   Private Function AddCodeSQL(ByVal strCode As String) As Boolean

      On Error GoTo gornisht
      AddCodeSQL = False

      Dim lTraceID As Long
      Dim lRecID As Integer
      lTraceID = mlTraceID

      If lTraceID < 1 Then
         Return False
      End If

      Dim cnn As New System.Data.SqlClient.SqlConnection
      cnn.ConnectionString = "Data Source=" & mDB.msSQLServer & ";Database=" & mDB.msSQLDatabase & ";UID=" & mDB.strSQLUsername & ";PWD=" & mDB.strSQLPassword
      cnn.Open()

      Dim strSQL As String
      Dim strInsertSQL As String

      strSQL = "SELECT * FROM TraceCodes WHERE TraceCodeID = 0"
      strInsertSQL = "INSERT INTO [TraceCodes](TraceCodeName,TraceID,ActiveStatus) VALUES(@TraceCodeName,@TraceID,@ActiveStatus)"

      Dim da As New System.Data.SqlClient.SqlDataAdapter
      da.SelectCommand = New System.Data.SqlClient.SqlCommand(strSQL, cnn)
      da.InsertCommand = New System.Data.SqlClient.SqlCommand(strInsertSQL, cnn)

      da.InsertCommand.Parameters.Add("@TraceCodeName", Data.SqlDbType.Char, 0, "TraceCodeName")
      da.InsertCommand.Parameters.Add("@TraceID", Data.SqlDbType.Int, 0, "TraceID")
      da.InsertCommand.Parameters.Add("@ActiveStatus", Data.SqlDbType.Int, 0, "ActiveStatus")

      Dim ds As New DataSet
      da.Fill(ds)

      Dim drowCode As DataRow = ds.Tables(0).NewRow()

      drowCode("TraceCodeName") = strCodeName
      drowCode("TraceID") = lTraceID
      drowCode("ActiveStatus") = 0

      ds.Tables(0).Rows.Add(drowCode)

      da.Update(ds)

      ds.AcceptChanges()

      lRecID = CInt(mDB.GetLastRecordSQL("TraceCodes", "TraceCodeID", Nothing))

      ds = Nothing

      cnn.Close()

      cnn = Nothing
      Return True

gornisht:
      If cnn IsNot Nothing Then cnn.Close()

   End Function

End Class

' Collection class for trace codes collection
Public Class clsTraceCodeCollection
   Inherits System.Collections.CollectionBase

   Private mTrace As QATrace

   Const STR_TABLE = "TraceCode"
   Const STR_FIELD_ID = "TraceCodeID"
   Const STR_FIELD_NAME = "TraceCodeName"
   Const STR_SQLALL = "SELECT * FROM [" & STR_TABLE & "];"

   Public Sub New(ByVal trace As QATrace)
      mTrace = trace
   End Sub

   ' Routine to add a variable to the collection. Generally not called by the user
   Friend Sub AddToCollection(ByVal aCode As clsTraceCode)
      ' Codes without their own database take the trace's mDB, which is assigned only when the
      ' trace is added to a QATraceCollection.
      If aCode.mDB Is Nothing Then
         aCode.mDB = mTrace.mDB
      End If
      List.Add(aCode)
   End Sub

   ''' <summary>
   ''' Writes to the database first; if that call throws, the code is not added to the list.
   ''' </summary>
   Public Sub Add(ByVal aCode As clsTraceCode)
      ' Add the code record to the database 
      mTrace.mDB.AddCodeToDatabase(mTrace.lTraceID, aCode)
      ' Add to the collection
      AddToCollection(aCode)
   End Sub

   ' Routine to remove an variable from the collection.
   Public Sub Remove(ByVal index As Integer)

      ' Check to see if there is an item at the supplied index.
      If index > Count - 1 Or index < 0 Then
         ' An out-of-range index only writes to the console. Nothing is removed and no exception
         ' is raised.
         Console.WriteLine("Can't remove this item")
      Else
         'Removes the specific object from the collection using the List object.
         List.RemoveAt(index)
      End If

   End Sub

   ' An item accessor for the collection
   Default Public ReadOnly Property Item(ByVal index As Integer) As clsTraceCode
      Get
         Return CType(List.Item(index), clsTraceCode)
      End Get
   End Property

   ' Populate the code array with code records for a trace
   ' Don't attempt to populate until the trace ID has been set
   ' Optional parameter lTraceCodeID if given will populate only with trace codes 
   ' Return false if the code is not found.
   Public Function Populate(Optional ByVal lTraceCodeID As Integer = 0) As Boolean
      ' Always returns True, whether or not codes were found. The lookup uses the trace's mDB and
      ' lTraceID.
      Me.Clear()
      mTrace.mDB.PopulateCodes(Me, mTrace.lTraceID, lTraceCodeID)
      Return True
   End Function

   Public Function Populate(ByVal strTraceCode As String) As Boolean
      Me.Clear()
      mTrace.mDB.PopulateCodes(Me, mTrace.lTraceID, strTraceCode)
      Return True
   End Function

End Class

'The QATraceCollection class for a collection of QATrace records
Public Class QATraceCollection
   Inherits clsQACollection

   ' Strings required to popluate
   Const STR_SQLALL = "SELECT * FROM [Trace];"
   Const STR_TABLE = "Trace"
   Const STR_FIELD_ID = "TraceID"
   Const STR_FIELD_NAME = "TraceName"


   ' Constructor - set up strings for parent class to use
   Public Sub New()
      ' Stored in base-class fields; the Populate overloads below build their SQL from them.
      mstrTable = STR_TABLE
      mstrFieldID = STR_FIELD_ID
      mstrFieldName = STR_FIELD_NAME
      mstrSQLALL = STR_SQLALL
   End Sub

   ' Routine to add a variable to the collection. 
   ' Will be called either when adding a trace or when 
   ' populating the collection.
   Friend Sub AddToCollection(ByVal aTrace As QATrace)
      ' assign the database
      If aTrace.mDB Is Nothing Then
         ' Traces get the collection's DB only here. A trace never added to a collection keeps mDB
         ' Nothing, and its TraceCodes cannot reach the database.
         aTrace.mDB = DB
      End If
      List.Add(aTrace)
   End Sub

   Public Sub Add(ByVal aTrace As QATrace)
      ' Add the trace record to the database 
      DB.AddTraceToDatabase(aTrace)
      ' Add to the collection
      AddToCollection(aTrace)
   End Sub

   ' Routine to remove an variable from the collection.
   Public Sub Remove(ByVal index As Integer)

      ' Check to see if there is an item at the supplied index.
      If index > Count - 1 Or index < 0 Then
         Console.WriteLine("Can't remove this item")
      Else
         'Removes the specific object from the collection using the List object.
         List.RemoveAt(index)
      End If

   End Sub

   ' An item accessor for the collection
   Default Public ReadOnly Property Item(ByVal index As Integer) As QATrace
      Get
         Return CType(List.Item(index), QATrace)
      End Get
   End Property

   ' Populate the collection with all traces
   Public Function Populate() As Boolean

      Me.Clear()

      Dim strSQL As String
      strSQL = "SELECT * FROM " & mstrTable & ";"

      Populate = PopulateTraces(strSQL, Nothing)

   End Function

   Public Function Populate(ByVal lID As Long) As QATrace

      ' On error go straight to the routine end
      On Error GoTo Routine_Error

      ' Clear out the collection
      Me.Clear()

      Dim aTrace As QATrace = Nothing

      ' Check the trace ID
      If lID < 1 Then
         ' The collection has already been cleared when this returns Nothing.
         Return Nothing
      End If

      Dim strSQL As String
      strSQL = "SELECT * FROM " & mstrTable & " WHERE " & mstrFieldID & "=" & lID.ToString & ";"

      ' Returns the first loaded trace, or Nothing when the query fails or finds none. Any error
      ' also returns Nothing.
      If PopulateTraces(strSQL, Nothing) And Count > 0 Then
         aTrace = Me.List(0)
      End If

      Return aTrace

      ' The routine end - all errors go here
Routine_Error:
      Return Nothing

   End Function

   Public Function Populate(ByVal strName As String) As QATrace

      ' On error go straight to the routine end
      On Error GoTo Routine_Error

      Dim aTrace As QATrace = Nothing

      ' Clear out the collection
      Me.Clear()

      ' First get the trace ID
      Dim lID As Integer
      ' An unknown name (ID below 1) returns Nothing with the collection left empty.
      lID = DB.GetIDFromName(strName, mstrTable, mstrFieldID, mstrFieldName)
      If lID < 1 Then
         Return Nothing
      End If

      Dim strSQL As String
      strSQL = "SELECT * FROM [" & mstrTable & "] WHERE " & mstrFieldID & "=" & lID.ToString & ";"

      If PopulateTraces(strSQL, Nothing) And Count > 0 Then
         aTrace = Me.List(0)
      End If

      Return aTrace

      ' The routine end - all errors go here
Routine_Error:
      Return Nothing

   End Function

   Public Function PopulateSQL(ByVal strSQL As String) As Boolean

      ' Clear out the collection
      Me.Clear()
      Return PopulateTraces(strSQL, Nothing)

   End Function


   ''' <summary>
   ''' Fills ds instead of building QATrace objects, so the collection stays empty afterwards. ds
   ''' must not be Nothing, and its DataSetName is overwritten with the database name.
   ''' </summary>
   Public Overrides Function PopulateDataset(ByVal strSQL As String, ByRef ds As System.Data.DataSet) As System.Data.DataSet

      Me.Clear()
      ds.DataSetName = root.Sundry.DatabaseName
      PopulateTraces(strSQL, ds)
      Return ds

   End Function

   Private Function PopulateTraces(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean

      ' On error go straight to the routine end
      On Error GoTo Routine_Error

      PopulateTraces = False

      Dim reader As New QASelect(DB)

      ' With a dataset, Execute fills it and no rows are read into objects.
      reader.Execute(strSQL, ds)

      ' If we have filled a dataset, we are done
      If ds Is Nothing = False Then
         reader.Close()
         Return True
      End If

      ' Read trace objects into the collection, one by one
      ' This creates a new QATrace object for each trace
      While reader.Read()
         ' Load the record into the class
         Dim aTrace As New QATrace(Me)
         aTrace.Load(reader)
         ' Add this to the collection
         AddToCollection(aTrace)
         ' Get ready for the next record
         aTrace = Nothing
      End While

      reader.Close()

      ' Return Success
      Return True

      ' The routine end - all errors go here
Routine_Error:
      reader.Close()
      ' Return Failure
      Return False

   End Function


   ' Get a dataset that is ready to upload
   Public Function GetUpload(ByRef ds As DataSet) As DataSet

      On Error GoTo gornisht

      ' Only rows with Upload = 0 are returned. MarkUpload sets such rows to -1 so a later
      ' GetUpload skips them, so call it after the returned data has been handled.
      Const STR_SELECT_UPLOAD As String = "SELECT * FROM [Trace] WHERE [Trace].[Upload]=0;"

      Return PopulateDataset(STR_SELECT_UPLOAD, ds)

gornisht:
      DB.dm("clsQATraceCollection::GetUpload::Error: " & Err.Description, True)

   End Function

   ' Use a table to load a trace object - 
   ' only used in upload function
   Public Function Upload(ByVal ds As DataSet) As Integer

      ' Returns the number of rows saved. On any error it logs and returns 0, even if some rows
      ' were already saved.
      On Error GoTo gornisht

      Dim nRetv As Integer = 0

      ' Each row is loaded into a new QATrace.
      Dim aTrace As QATrace

      For Each dt As DataTable In ds.Tables

         For Each dr As DataRow In dt.Rows

            ' Load a trace
            aTrace = New QATrace(Me)
            If aTrace.Load(dt, dr) Then

               Dim lSourceID As Long
               Dim bInsert As Boolean = True

               lSourceID = aTrace.lTraceID

               ' See if the record exists
               Dim strSQL As String
               strSQL = "SELECT TraceID FROM [Trace] WHERE SourceID=" & lSourceID.ToString
               Dim reader As New QASelect(DB)
               reader.Execute(strSQL, Nothing)
               ' Matching is by SourceID. Example: incoming TraceID 42, with a local row whose
               ' SourceID is 42 and TraceID is 7, becomes TraceID 7, SourceID 42, saved as an
               ' update. Without a match, SourceID is set to 42 and the row is saved as an insert.
               If reader.HasRecords Then
                  ' The record exists - use existing dbid
                  reader.Read()
                  ' Change the ID to the existing ID
                  Dim lTraceID As Long
                  lTraceID = lSourceID
                  lSourceID = reader.Value("TraceID")
                  aTrace("TraceID") = lSourceID
                  aTrace("SourceID") = lTraceID
                  DB.dm("Upload: (Edit) TraceID: " & lSourceID.ToString & " SourceID: " & lTraceID.ToString, True)
                  bInsert = False
               Else
                  ' Insert
                  aTrace("SourceID") = lSourceID
                  DB.dm("Upload: (Add) TraceID: " & lSourceID.ToString, True)
               End If
               reader.Close()

               If aTrace.Save(bInsert) Then
                  AddToCollection(aTrace)
                  nRetv += 1
                  DB.Log("clsQATraceCollection::Upload: " & aTrace.strTraceName, True, 1)
               Else
                  DB.Log("clsQATraceCollection::Upload: call to clsQATrace::Save returned FALSE", True, 1)
               End If

            End If

         Next

      Next

      aTrace = Nothing
      Return nRetv

gornisht:
      DB.Log("Error in clsQATraceCollection::Upload: " & Err.Description, True, 1)

   End Function

   ' Mark the Upload table so that no subsequent dataset fill returns the same record
   Public Function MarkUpload() As Boolean

      ' Marks every row with Upload = 0 at the time of this call, including rows added after
      ' GetUpload ran.
      Const STR_MARKUPLOAD As String = "UPDATE [Trace] SET [Trace].[Upload]=-1 WHERE [Trace].[Upload]=0;"
      Return DB.Update(STR_MARKUPLOAD)

   End Function

End Class

Friend Class clsUpdateClient

   Private mroot As clsQADatabase
   Friend Property root() As clsQADatabase
      Get
         Return mroot
      End Get
      Set(ByVal value As clsQADatabase)
         mroot = value
      End Set
   End Property

   ''' <summary>
   ''' Returns the same field as root.
   ''' </summary>
   Friend ReadOnly Property api() As clsQADatabase
      Get
         Return mroot
      End Get
   End Property


   Friend ReadOnly Property DB() As clsDBSupport
      Get
         Return root.DB
      End Get
   End Property

   ''' <summary>
   ''' Counts rows in every table. When str is given, it also appends the first four columns of each
   ''' row; a table with fewer than four columns raises, which is logged and returns Nothing.
   ''' </summary>
   Private Function RecordCount(ByRef ds As DataSet, Optional ByRef str As String = Nothing) As Object

      On Error GoTo gornisht

      Dim nRetv As Integer = 0
      For Each dt As DataTable In ds.Tables
         nRetv += dt.Rows.Count
         If str Is Nothing = False Then
            For Each dr As DataRow In dt.Rows
               For nColumn As Integer = 0 To 3
                  Dim col As DataColumn = dt.Columns(nColumn)
                  Dim obj As Object = dr.Item(nColumn)
                  str &= "  " & col.ColumnName & ": " & obj.ToString
               Next
               str &= vbCrLf
            Next
         End If
      Next
      Return nRetv

gornisht:
      DB.Log("MIMENO::clsUpload::RecordCount::Error: " & Err.Description, True, 1)

   End Function

   Public Function Upload() As Boolean

      On Error GoTo gornisht

      Return True


gornisht:

   End Function

End Class
