' Wraps one query result behind a single API for either a SQL Server or an OLE DB (Jet) back end,
' picking the branch on each call from the SQLServer flag of the clsDBSupport given to the
' constructor. Execute, ExecuteScalar and ExecuteNonQuery call Init to create a fresh connection
' and command for the active back end, open it through clsDBSupport.OpenDatabase, and then either
' keep a data reader or fill a DataSet. The typed Value accessors, FieldIndex, GetName, FieldCount
' and Read all work on that kept reader. So Execute must run without a DataSet before them, and
' Close releases the reader and the connection afterwards.
Option Strict On
Option Explicit On

Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Friend Class QASelect
  ''' <summary>
  ''' Shared database helper: its SQLServer flag picks the Sql or Jet set of fields in most methods,
  ''' and it also opens connections and writes the log.
  ''' </summary>
  Private mDB As clsDBSupport

  ''' <summary>
  ''' Jet-side connection, command and reader; Init creates only the set that matches the active
  ''' back end.
  ''' </summary>
  Private cnnJet As OleDbConnection
  Private cmdJet As OleDbCommand
  Private rdrJet As OleDbDataReader

  Private cnnSql As SqlConnection
  Private cmdSql As SqlCommand
  Private rdrSql As SqlDataReader

  Public Sub New(ByVal db As clsDBSupport)
    Me.mDB = db
  End Sub

  ''' <summary>
  ''' Returns the active reader as Object; IIf evaluates both arguments, and either reader is
  ''' Nothing until Execute has created it.
  ''' </summary>
  Friend ReadOnly Property Reader() As Object
    Get
      Return IIf(Me.mDB.SQLServer, Me.rdrSql, Me.rdrJet)
    End Get
  End Property

  ''' <summary>
  ''' Each call replaces the previous connection and command with new ones, so every query method
  ''' calls this before opening.
  ''' </summary>
  Private Sub Init()
    If Me.mDB.SQLServer Then
      Me.cnnSql = New SqlClient.SqlConnection
      Me.cmdSql = New SqlClient.SqlCommand
    Else
      Me.cnnJet = New OleDb.OleDbConnection
      Me.cmdJet = New OleDb.OleDbCommand
    End If
  End Sub

  ''' <summary>
  ''' A null or invalid column makes GetBoolean raise, and the handler then returns False, the
  ''' type's default.
  ''' </summary>
  Public Function ValueBoolean(ByVal nField As Integer) As Boolean
    On Error GoTo ErrorGoTo
    If Me.mDB.SQLServer Then
      Return Me.rdrSql.GetBoolean(nField)
    Else
      Return Me.rdrJet.GetBoolean(nField)
    End If

    Exit Function
ErrorGoTo:
  End Function

  ''' <summary>
  ''' Resolves the name through FieldIndex and returns bDefault when the column is missing, null or
  ''' unreadable; for example, a null column read with bDefault True returns the True preset.
  ''' </summary>
  Public Function ValueBoolean(ByVal strField As String, Optional ByVal bDefault As Boolean = False) As Boolean
    On Error GoTo ErrorHandler

    Dim i As Integer

    ValueBoolean = bDefault

    i = Me.FieldIndex(strField)

    If i >= 0 Then
      If Me.mDB.SQLServer Then
        If Not Me.rdrSql.IsDBNull(i) Then
          Return Me.rdrSql.GetBoolean(i)
        End If
      Else
        If Not rdrJet.IsDBNull(i) Then
          ValueBoolean = Me.rdrJet.GetBoolean(i)
        End If
      End If

    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' On a null or invalid column the handler returns the default Date value.
  ''' </summary>
  Public Function ValueDateTime(ByVal nField As Integer) As Date
    On Error GoTo ErrorGoTo
    If Me.mDB.SQLServer Then
      Return Me.rdrSql.GetDateTime(nField)
    Else
      Return Me.rdrJet.GetDateTime(nField)
    End If

    Exit Function
ErrorGoTo:
  End Function

  Public Function ValueString(ByVal nField As Integer) As String
    On Error GoTo ErrorGoTo

    ValueString = ""

    If Me.mDB.SQLServer Then
      ' GetString raises on a null column, so the handler leaves the preset empty string; the If
      ' fallback covers only a Nothing result.
      Return If(Me.rdrSql.GetString(nField), "")
    Else
      ' The Jet path checks for DBNull before reading, so a null column also yields the empty
      ' string.
      If Not IsDBNull(rdrJet(nField)) Then
        ValueString = Me.rdrJet.GetString(nField)
      End If
    End If

ErrorGoTo:
  End Function

  ''' <summary>
  ''' Works like the positional overload once the name is resolved; an unknown name gives index -1
  ''' and returns the empty string.
  ''' </summary>
  Public Function ValueString(ByVal strField As String) As String
    On Error GoTo ErrorHandler

    Dim nField As Integer

    ValueString = ""

    nField = Me.FieldIndex(strField)

    If nField >= 0 Then
      If Me.mDB.SQLServer Then
        Return If(Me.rdrSql.GetString(nField), "")
      Else
        If Not IsDBNull(Me.rdrJet(nField)) Then
          ValueString = Me.rdrJet.GetString(nField)
        End If
      End If
    End If

ErrorHandler:
  End Function

  Public Function ValueDouble(ByVal nField As Integer) As Double
    On Error GoTo ErrorHandler

    ' Null, invalid or non-double columns return this NULLDOUBLE preset instead of raising.
    ValueDouble = NULLDOUBLE

    If Me.mDB.SQLServer() Then
      If Not Me.rdrSql.IsDBNull(nField) Then
        Return Me.rdrSql.GetDouble(nField)
      End If
    Else
      If Not Me.rdrJet.IsDBNull(nField) Then
        ValueDouble = Me.rdrJet.GetDouble(nField)
      End If
    End If

ErrorHandler:
  End Function

  Public Function ValueDouble(ByVal strField As String) As Double
    On Error GoTo ErrorHandler

    Dim i As Integer

    ValueDouble = NULLDOUBLE

    i = Me.FieldIndex(strField)

    If i >= 0 Then
      If Me.mDB.SQLServer() Then
        If Not Me.rdrSql.IsDBNull(i) Then
          Return Me.rdrSql.GetDouble(i)
        End If
      Else
        If Not Me.rdrJet.IsDBNull(i) Then
          ValueDouble = Me.rdrJet.GetDouble(i)
        End If
      End If
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' There is no null check: a null or non-Int16 column raises, and the handler returns 0.
  ''' </summary>
  Public Function ValueInt16(ByVal nField As Integer) As Integer
    On Error GoTo ErrorGoTo

    If Me.mDB.SQLServer Then
      Return Me.rdrSql.GetInt16(nField)
    Else
      Return Me.rdrJet.GetInt16(nField)
    End If

    Exit Function

ErrorGoTo:
  End Function

  ''' <summary>
  ''' An unknown name returns 0, and so does a null or mistyped column, through the handler.
  ''' </summary>
  Public Function ValueInt16(ByVal strField As String) As Integer
    On Error GoTo ErrorHandler

    Dim i As Integer

    ValueInt16 = 0
    i = Me.FieldIndex(strField)

    If i >= 0 Then
      If Me.mDB.SQLServer Then
        Return Me.rdrSql.GetInt16(i)
      Else
        ValueInt16 = Me.rdrJet.GetInt16(i)
      End If
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' Converts the named column to text and parses it as an integer, so "17" gives 17; a null, empty
  ''' or non-numeric value makes CStr or Parse raise, and the preset 0 is returned.
  ''' </summary>
  Public Function ValueIntFromText(ByVal strField As String) As Integer
    On Error GoTo ErrorHandler

    ValueIntFromText = 0

    If Me.mDB.SQLServer Then
      Return Integer.Parse(CStr(Me.rdrSql.Item(strField)))
    Else
      Return Integer.Parse(CStr(Me.rdrJet.Item(strField)))
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' Returns 0 for an unknown name and, through the handler, for a null or non-Int32 column.
  ''' </summary>
  Public Function ValueInt32(ByVal strField As String) As Integer
    On Error GoTo ErrorHandler

    Dim i As Integer

    ValueInt32 = 0
    i = Me.FieldIndex(strField)

    If i >= 0 Then
      If Me.mDB.SQLServer Then
        Return Me.rdrSql.GetInt32(i)
      Else
        ValueInt32 = Me.rdrJet.GetInt32(i)
      End If
    End If

ErrorHandler:
  End Function

  Public Function ValueInt32(ByVal nField As Integer) As Integer
    On Error GoTo ErrorGoTo
    If Me.mDB.SQLServer Then
      Return Me.rdrSql.GetInt32(nField)
    Else
      Return Me.rdrJet.GetInt32(nField)
    End If

    Exit Function
ErrorGoTo:
  End Function

  ''' <summary>
  ''' Returns the full 64-bit value; a null or unreadable column returns 0.
  ''' </summary>
  Public Function ValueInt64(ByVal nField As Integer) As Long
    On Error GoTo ErrorGoTo
    If Me.mDB.SQLServer Then
      Return Me.rdrSql.GetInt64(nField)
    Else
      Return Me.rdrJet.GetInt64(nField)
    End If

    Exit Function
ErrorGoTo:
  End Function

  ''' <summary>
  ''' Indexes the reader by column name; an unknown name or a missing reader raises, and the handler
  ''' returns Nothing.
  ''' </summary>
  Public Function Value(ByVal strField As String) As Object
    On Error GoTo ErrorGoTo

    If Me.mDB.SQLServer() Then
      Return Me.rdrSql.Item(strField)
    Else
      Return Me.rdrJet.Item(strField)
    End If

    Exit Function
ErrorGoTo:
  End Function

  ''' <summary>
  ''' Scans the columns in order and returns the first one whose name matches, ignoring case, either
  ''' the full input or the field part from FieldOnly, so "Trace.[Body]" finds a column named Body.
  ''' It returns -1 when nothing matches or no reader exists, because the access raises and the
  ''' preset stays.
  ''' </summary>
  Public Function FieldIndex(ByVal strTableField As String) As Integer
    On Error GoTo ErrorHandler

    Dim nField As Integer

    FieldIndex = -1

    Dim strFieldOnly As String
    strFieldOnly = Me.FieldOnly(strTableField)

    Dim strRDField As String

    nField = 0

    If Me.mDB.SQLServer Then
      For nField = 0 To Me.rdrSql.FieldCount - 1
        strRDField = Me.rdrSql.GetName(nField)
        If strRDField.Equals(strTableField, StringComparison.OrdinalIgnoreCase) Or _
           strRDField.Equals(strFieldOnly, StringComparison.OrdinalIgnoreCase) Then
          Return nField
        End If
      Next
    Else
      For nField = 0 To Me.rdrJet.FieldCount - 1
        strRDField = Me.rdrJet.GetName(nField)
        If strRDField.Equals(strTableField, StringComparison.OrdinalIgnoreCase) Or _
           strRDField.Equals(strFieldOnly, StringComparison.OrdinalIgnoreCase) Then
          Return nField
        End If
      Next
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' Removes a table prefix by taking the text after the last dot and then the text inside square
  ''' brackets, if there are any. For example, "dbo.[Trace].[Body]" leaves "[Body]", with j=0 and
  ''' k=5, so Mid$(strTF, 2, 4) gives "Body". A name with no dot, or whose only dot is at index 0,
  ''' comes back unchanged.
  ''' </summary>
  Private Function FieldOnly(ByVal strTableField As String) As String
    On Error GoTo ErrorHandler

    Dim i As Integer

    FieldOnly = strTableField
    i = strTableField.LastIndexOf(".")
    If i > 0 Then
      Dim strTF As String
      Dim j, k As Integer
      strTF = Right$(strTableField, strTableField.Length - i - 1)
      j = strTF.LastIndexOf("[")
      k = strTF.LastIndexOf("]")
      If j >= 0 And k >= 0 Then
        strTF = Mid$(strTF, j + 2, k - j - 1)
      End If

      FieldOnly = strTF
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' HasRows is checked first, so an empty result returns Nothing instead of raising; a null column
  ''' comes back as DBNull.Value.
  ''' </summary>
  Public Function Value(ByVal i As Integer) As Object
    On Error GoTo ErrorHandler

    Value = Nothing
    If Me.mDB.SQLServer Then
      If Me.rdrSql.HasRows Then
        Return Me.rdrSql.GetValue(i)
      End If
    Else
      If Me.rdrJet.HasRows Then
        Value = Me.rdrJet.GetValue(i)
      End If
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' There is no error handler, so a call made before Execute has created a reader raises to the
  ''' caller.
  ''' </summary>
  Public Function GetName(ByVal i As Integer) As String
    If Me.mDB.SQLServer Then
      Return Me.rdrSql.GetName(i)
    Else
      Return Me.rdrJet.GetName(i)
    End If
  End Function

  Public Function FieldCount() As Integer
    If Me.mDB.SQLServer Then
      Return Me.rdrSql.FieldCount
    Else
      Return Me.rdrJet.FieldCount
    End If
  End Function

  ''' <summary>
  ''' Returns False when the matching reader was never created; the Jet branch also needs mDB.Access
  ''' to be set.
  ''' </summary>
  Public Function Read() As Boolean
    Read = False
    
    If Me.mDB.SQLServer And Me.rdrSql IsNot Nothing Then
      Return Me.rdrSql.Read()
    ElseIf Me.mDB.Access And Me.rdrJet IsNot Nothing Then
      Return Me.rdrJet.Read()
    End If
  End Function

  ''' <summary>
  ''' Checks the SQL Server fields before the Jet ones, whatever the mDB flag, and releases only one
  ''' reader and one connection per call. It returns True when it finishes and False if closing
  ''' raised.
  ''' </summary>
  Public Function Close() As Boolean
    On Error GoTo ErrorHandler

    Close = False

    If Me.rdrSql IsNot Nothing Then
      If Not Me.rdrSql.IsClosed Then
        Me.rdrSql.Close()
      End If
      Me.rdrSql = Nothing
    ElseIf Me.rdrJet IsNot Nothing Then
      If Not Me.rdrJet.IsClosed Then
        Me.rdrJet.Close()
      End If
      Me.rdrJet = Nothing
    End If

    If Me.cnnSql IsNot Nothing Then
      If Me.cnnSql.State <> ConnectionState.Closed Then
        Me.cnnSql.Close()
      End If
      Me.cnnSql = Nothing
    ElseIf Me.cnnJet IsNot Nothing Then
      If Me.cnnJet.State <> ConnectionState.Closed Then
        Me.cnnJet.Close()
      End If
      Me.cnnJet.Dispose()
      Me.cnnJet = Nothing
    End If

    Return True

ErrorHandler:
  End Function

  ''' <summary>
  ''' Returns False when there is no reader or when neither back-end flag is set.
  ''' </summary>
  Public Function HasRecords() As Boolean
    On Error GoTo ErrorHandler

    HasRecords = False

    If Me.mDB.SQLServer Then
      If Me.rdrSql IsNot Nothing Then
        Return Me.rdrSql.HasRows
      End If
    ElseIf Me.mDB.Access Then
      If Me.rdrJet IsNot Nothing Then
        HasRecords = Me.rdrJet.HasRows
      End If
    End If

ErrorHandler:
  End Function

  ''' <summary>
  ''' Fills ds through a data adapter on a new connection and returns it, or returns Nothing if the
  ''' connection cannot be opened; with no error handler, a failing query raises to the caller.
  ''' </summary>
  Public Function ExecuteNonQuery(ByVal strSQL As String, ByRef ds As DataSet) As DataSet
    Dim strError As String
    Dim da As DataAdapter

    ExecuteNonQuery = Nothing

    Me.Init()

    If Me.mDB.SQLServer Then
      If Not Me.mDB.OpenDatabase(Me.cnnSql, strError) Then
        Exit Function
      End If
      Me.cmdSql.CommandText = strSQL
      Me.cmdSql.Connection = Me.cnnSql
      da = New SqlDataAdapter(Me.cmdSql)
      da.Fill(ds)
    Else
      If Not Me.mDB.OpenDatabase(Me.cnnJet, strError) Then
        Exit Function
      End If
      Me.cmdJet.CommandText = strSQL
      Me.cmdJet.Connection = Me.cnnJet
      da = New OleDbDataAdapter(Me.cmdJet)
      da.Fill(ds)
    End If

    ExecuteNonQuery = ds
  End Function

  ''' <summary>
  ''' Without a DataSet it keeps a data reader for the Value accessors and Read and returns it; with
  ''' one it fills the DataSet instead. Parameters are added only on the SQL Server path. Failed SQL
  ''' Server opens and any raised error are logged through mDB, and every failure returns Nothing.
  ''' </summary>
  Public Function Execute(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing, Optional ByVal params As SqlParameter() = Nothing) As Object
    On Error GoTo ErrorHandler

    Execute = Nothing

    Me.Init()

    Dim strError As String = ""

    If Me.mDB.SQLServer Then
      If Not Me.mDB.OpenDatabase(Me.cnnSql, strError) Then
        Me.mDB.Log("clsQASelect::Execute: failed to open SQL database: " & strError, True)
        Exit Function
      End If
      Me.cmdSql.CommandText = strSQL
      Me.cmdSql.Connection = Me.cnnSql
      If params IsNot Nothing Then Me.cmdSql.Parameters.AddRange(params)

      If ds Is Nothing Then
        ' The reader needs its connection to stay open, so the connection is left for Close to
        ' release.
        Me.rdrSql = Me.cmdSql.ExecuteReader
      Else
        Dim da As New SqlDataAdapter(Me.cmdSql)
        da.Fill(ds)
      End If
      Execute = Me.rdrSql
    Else
      If Not Me.mDB.OpenDatabase(Me.cnnJet, strError) Then
        Exit Function
      End If
      Me.cmdJet.CommandText = strSQL
      Me.cmdJet.Connection = Me.cnnJet

      If ds Is Nothing Then
        Me.rdrJet = Me.cmdJet.ExecuteReader
      Else
        Dim da As New OleDbDataAdapter(Me.cmdJet)
        da.Fill(ds)
      End If
      Execute = Me.rdrJet
    End If

    Exit Function
ErrorHandler:
    Me.mDB.Log("clsQASelect::Execute::Error: " & Err.Description & " SQL: " & strSQL, True)
  End Function

  ''' <summary>
  ''' Returns the first column of the first row, or Nothing when the open fails or the query raises;
  ''' the connection it opens is left open.
  ''' </summary>
  Public Function ExecuteScalar(ByVal strSQL As String) As Object
    On Error GoTo ErrorHandler

    ExecuteScalar = Nothing

    Me.Init()

    Dim strError As String

    If Me.mDB.SQLServer Then
      If Me.mDB.OpenDatabase(Me.cnnSql, strError) Then
        Me.cmdSql.CommandText = strSQL
        Me.cmdSql.Connection = Me.cnnSql
        ExecuteScalar = Me.cmdSql.ExecuteScalar()
      End If
    Else
      If Me.mDB.OpenDatabase(Me.cnnJet, strError) Then
        Me.cmdJet.CommandText = strSQL
        Me.cmdJet.Connection = Me.cnnJet
        ExecuteScalar = Me.cmdJet.ExecuteScalar()
      End If
    End If

ErrorHandler:
  End Function

End Class
