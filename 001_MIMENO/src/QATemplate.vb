' Represents one QATableTrail record as a QATable whose fixed four-field list (id, type, date-time
' and body) is built and given defaults in the constructor. Callers read and write values by field
' name through the default Value property. Loading by id, saving and logging all go through the
' clsDBSupport reached via Parent, so Parent must be set before those calls.
Option Strict On

Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class QATemplate

  Friend mParent As QATemplateCollection
  Private mTable As QATable
  
  Public Sub New()
    Me.mTable = New QATable

    Me.mTable.strTable = "Trace"

    ' Defaults runs only after the list is built, because SetValue ignores names that are not in
    ' the list.
    If BuildFieldList(Me.mTable.FieldArray) Then
      Me.Defaults()
    End If
  End Sub

  Friend Property Parent As QATemplateCollection
    Get
      Return Me.mParent
    End Get
    Set(value As QATemplateCollection)
      Me.mParent = value
    End Set
  End Property

  Public Sub Defaults()
    On Error GoTo ErrorHandler

    ' A zero id makes a later Save insert instead of update.
    Me.mTable.SetValue("QATableTrailID", 0)
    Me.mTable.SetValue("QATableType", 0)

    Me.mTable.SetValue("DateTime", Now)
    Me.mTable.SetValue("Body", "")

ErrorHandler:
  End Sub

  Friend Sub Load(ByRef reader As QASelect)
    On Error GoTo ErrorHandler

    Dim nCol As Integer
    Dim vFieldname As String
    Dim val As Object

    For nCol = 0 To reader.FieldCount - 1
      vFieldname = reader.GetName(nCol)
      val = reader.Value(nCol)
      Me.mTable.SetValue(vFieldname, val)
    Next

ErrorHandler:
  End Sub

  ''' <summary>
  ''' Fills the field list from the QATableTrail row with this id through DB.SQLSelect; any error is
  ''' swallowed.
  ''' </summary>
  Public Sub Load(ByVal lQATableID As Long)
    On Error GoTo ErrorGoTo

    Me.DB.SQLSelect("QATableTrail", "QATableTrailID", Me.mTable.FieldArray, lQATableID)
    Exit Sub

ErrorGoTo:
  End Sub

  ''' <summary>
  ''' Raises if Parent has not been set.
  ''' </summary>
  Friend ReadOnly Property DB() As clsDBSupport
    Get
      Return Me.mParent.DB
    End Get
  End Property

  Public Default Property Value(ByVal strField As String) As Object
    Get
      Return Me.mTable.GetValue(strField)
    End Get
    Set(ByVal value As Object)
      Me.mTable.SetValue(strField, value)
    End Set
  End Property

  ''' <summary>
  ''' Updates when the id field is positive and inserts otherwise; returns True on success, and
  ''' False when Update fails, Insert returns zero, or an error is logged.
  ''' </summary>
  Friend Function Save() As Object
    On Error GoTo ErrorHandler

    Save = False
    Dim lQATableID As Long = CLng(Me.mTable.GetValue("QATableTrailID"))

    If lQATableID > 0 Then
      If Me.DB.Update("QATableTrail", "QATableTrailID", Me.mTable.FieldArray, lQATableID) Then
      Else
        Exit Function
      End If
    Else
      If CBool(Me.DB.Insert("QATableTrail", "QATableTrailID", Me.mTable.FieldArray)) Then
      Else
        Exit Function
      End If
    End If

    Return True

ErrorHandler:
    Me.DB.Log("MIMENO: Error in CharTraceRows: " & Err.Description, True)
  End Function

  Private Function BuildFieldList(ByVal qaf As List(Of QAField)) As Boolean
    On Error GoTo ErrorHandler

    BuildFieldList = False

    ' Clearing first means a second call discards any values already held.
    qaf.Clear()

    qaf.Add(New QAField("QATableTrailID", SqlDbType.Int, 0, Nothing, True))
    qaf.Add(New QAField("QATableType", SqlDbType.Int))
    qaf.Add(New QAField("DateTime", SqlDbType.DateTime))
    qaf.Add(New QAField("Body", SqlDbType.VarChar, 60, Nothing))

    Return True

ErrorHandler:
    Me.DB.Log("MIMENO: Error in BuildFieldList: " & Err.Description, True)
  End Function

End Class
