' Holds one record as a list of QAField name/value pairs, together with a table name and the name
' of the identity column. The Load overloads copy values in from a QASelect reader, a DataRow or
' the first rows of a DataSet. SetValue updates only fields already in the list, so the owner must
' build the list first, and unknown columns are silently dropped. Save passes the list to
' clsDBSupport Update or Insert keyed on the identity field, and Serialize writes the fields as
' XML elements.
Option Strict On

Imports System.Xml
Imports System.Text

Friend Class QATable
  Private mstrTable As String
  Private mstrID As String

  ''' <summary>
  ''' The owner fills this list (QATemplate.BuildFieldList, for example); every lookup matches names
  ''' ignoring case.
  ''' </summary>
  Private maFieldArray As New List(Of QAField)

  Friend ReadOnly Property FieldArray() As List(Of QAField)
    Get
      Return Me.maFieldArray
    End Get
  End Property

  Friend Property strTable() As String
    Get
      Return Me.mstrTable
    End Get
    Set(ByVal value As String)
      Me.mstrTable = value
    End Set
  End Property

  Friend Property strID() As String
    Get
      Return Me.mstrID
    End Get
    Set(ByVal value As String)
      Me.mstrID = value
    End Set
  End Property

  ''' <summary>
  ''' Copies each column at the reader's current position into the field with the same name; if a
  ''' read raises partway, it returns False and the fields already set keep their new values.
  ''' </summary>
  Friend Function Load(ByRef reader As QASelect) As Boolean
    On Error GoTo ErrorHandler

    Load = False

    Dim nFieldCount, nCol As Integer
    Dim vFieldname As String
    Dim v As Object

    nFieldCount = reader.FieldCount

    For nCol = 0 To nFieldCount - 1
      vFieldname = reader.GetName(nCol)
      v = reader.Value(nCol)
      Me.SetValue(vFieldname, v)
    Next

    Return True

ErrorHandler:
  End Function

  ''' <summary>
  ''' Copies one DataRow by column position; a column marked AutoIncrement becomes the identity name
  ''' that Save uses.
  ''' </summary>
  Friend Function Load(ByRef dt As DataTable, ByRef dr As DataRow) As Boolean
    On Error GoTo ErrorHandler

    Dim dc As DataColumn
    Dim strName As String
    Dim xtype As Type
    Dim v As Object = VariantType.Empty
    Dim nField As Integer

    Load = False

    For nField = 0 To dt.Columns.Count - 1
      dc = dt.Columns(nField)
      strName = dc.ColumnName
      xtype = dc.DataType

      v = dr.Item(nField)
      Me.SetValue(strName, v)

      If dc.AutoIncrement Then ' An identity value
        Me.mstrTable = Me.strTable
        Me.mstrID = strName
      End If

    Next

    Return True

ErrorHandler:
  End Function

  Friend Function Load(ByRef db As clsDBSupport, _
                     ByVal strTable As String, _
                     ByVal strID As String, _
                     Optional ByVal lID As Long = 0) As Boolean
    On Error GoTo ErrorHandler

    Dim strSQL As String

    ' For example, ("QATableTrail", "QATableTrailID", 7) gives SELECT * FROM [QATableTrail] WHERE
    ' QATableTrailID=7.
    strSQL = "SELECT * FROM [" & strTable & "] WHERE " & strID & "=" & lID.ToString

    Dim s As New QASelect(db)

    s.Execute(strSQL)

    Return Me.Load(s)

ErrorHandler:
  End Function

  ''' <summary>
  ''' Stores each column's first-row value as a string, across every table in the DataSet. A table
  ''' with no rows stores the VariantType.Empty enum value, and a column name found in several
  ''' tables ends up with the last table's value. The last AutoIncrement column seen sets the table
  ''' and identity names.
  ''' </summary>
  Friend Function LoadFirstRows(ByRef ds As DataSet) As Boolean
    On Error GoTo ErrorHandler

    LoadFirstRows = False

    Dim nTable, nTables As Integer
    Dim nCol, nColumns As Integer
    Dim dc As DataColumn
    Dim dt As DataTable
    Dim strTableName As String
    Dim strName As String
    Dim xtype As Type
    Dim v As Object

    nTables = ds.Tables.Count

    For nTable = 0 To ds.Tables.Count - 1
      dt = ds.Tables(nTable)

      strTableName = dt.TableName
      nColumns = dt.Columns.Count
      Dim nRows As Integer = dt.Rows.Count

      For nCol = 0 To nColumns - 1
        dc = dt.Columns(nCol)
        strName = dc.ColumnName
        xtype = dc.DataType

        v = VariantType.Empty
        If nRows > 0 Then
          v = dt.Rows(0).Item(nCol).ToString
        End If

        Me.SetValue(strName, v)

        If dc.AutoIncrement Then ' An identity value
          Me.mstrTable = strTableName
          Me.mstrID = strName
        End If
      Next
    Next

    Return True

ErrorHandler:
  End Function

  ''' <summary>
  ''' Updates when the identity value is positive and bAddNew is False, returning that id (42 stays
  ''' 42) or 0 if Update fails. It inserts when bAddNew is True and returns the id from Insert. A
  ''' zero id with bAddNew False writes nothing and returns 0.
  ''' </summary>
  Friend Function Save(ByRef db As clsDBSupport, _
                     Optional ByVal bAddNew As Boolean = False, _
                     Optional ByRef strError As String = Nothing) As Integer
    
    Dim lID As Long

    On Error GoTo ErrorHandler

    Save = 0

    ' Error text is appended only when the caller passed a string, so passing Nothing skips it.
    If strError IsNot Nothing Then
      strError &= "IN clsQATable::Save" & vbCrLf
    End If

    lID = CLng(Me.GetValue(mstrID))

    If lID > 0 And bAddNew = False Then
      If db.Update(mstrTable, mstrID, Me.FieldArray, lID) Then
      Else
        Return 0
      End If
    Else
      If bAddNew Then
        lID = db.Insert(mstrTable, mstrID, Me.FieldArray, strError)
      End If
    End If

    ' CInt raises for ids above Integer.MaxValue; the handler then logs and returns 0.
    Return CInt(lID)

ErrorHandler:
    If (strError IsNot Nothing) Then
      strError &= "Error in clsQATable::Save: " & Err.Description & vbCrLf
    End If
    db.Log("Error in MIMENO::clsQATable::Save: " & Err.Description, True)
    Return 0
  End Function

  ''' <summary>
  ''' Sets only the first field whose name matches ignoring case and returns the value; when no
  ''' field matches, nothing changes and Nothing is returned.
  ''' </summary>
  Friend Function SetValue(ByVal strField As String, ByVal val As Object) As Object
    On Error GoTo ErrorGoTo

    SetValue = Nothing

    Dim qaf As QAField

    For Each qaf In Me.maFieldArray
      If LCase(qaf.strField) = LCase(strField) Then
        qaf.vValue = val
        SetValue = val
        Exit For
      End If
    Next qaf

ErrorGoTo:
  End Function

  Friend Function GetValue(ByVal strField As String) As Object
    On Error GoTo ErrorGoTo

    GetValue = Nothing

    Dim qaf As QAField

    For Each qaf In Me.maFieldArray

      If LCase(qaf.strField) = LCase(strField) Then
        GetValue = qaf.vValue
        Exit For
      End If
    Next qaf

ErrorGoTo:
  End Function

  ''' <summary>
  ''' An index out of range raises, and the handler returns the empty string.
  ''' </summary>
  Friend Function GetFieldName(ByVal nIndex As Integer) As String
    On Error GoTo ErrorGoTo

    GetFieldName = ""

    Return Me.maFieldArray(nIndex).strField

ErrorGoTo:
  End Function

  Friend Function FieldExists(ByVal strField As String) As Boolean
    On Error GoTo ErrorHandler

    FieldExists = False

    Dim qaf As QAField

    For Each qaf In Me.maFieldArray
      If LCase(qaf.strField) = LCase(strField) Then
        FieldExists = True
        Exit For
      End If
    Next qaf

ErrorHandler:
  End Function

  Friend Sub Serialize(ByRef writer As XmlWriter)
    Dim qaf As QAField

    For Each qaf In maFieldArray
      ' There is no handler here: a field whose value is Nothing raises on ToString, and the error
      ' reaches the caller. Field names must be valid XML element names. A null field is left out,
      ' so that setXML leaves it null.
      If Not IsDBNull(qaf.vValue) Then writer.WriteElementString(qaf.strField, qaf.vValue.ToString)
    Next
  End Sub

  ''' <summary>
  ''' Writes every field under a root element named after the table, then reparses the text and
  ''' returns the root as an XmlElement. Unlike Serialize it keeps null fields, and any error
  ''' returns Nothing.
  ''' </summary>
  Private Function SerializeOLD() As XmlElement
    On Error GoTo ErrorHandler

    Dim xws As New XmlWriterSettings
    xws.Indent = True
    xws.IndentChars = "\t"
    xws.OmitXmlDeclaration = False

    Dim sb As New StringBuilder

    Dim w As XmlWriter

    w = XmlWriter.Create(sb, xws)

    w.WriteStartDocument()

    w.WriteStartElement(Me.mstrTable)

    Dim qaf As QAField

    For Each qaf In maFieldArray
      w.WriteElementString(qaf.strField, qaf.vValue.ToString)
    Next

    w.WriteEndElement()

    w.WriteEndDocument()
    w.Flush()

    Dim doc As New XmlDocument

    doc.LoadXml(sb.ToString)

    SerializeOLD = doc.DocumentElement

ErrorHandler:
  End Function

End Class
