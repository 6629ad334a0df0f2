''' <summary>
''' Holds one EventTrail row as a QATable of field values, which the typed properties read and write
''' by field name through the default Value property. Construction names the table, asks the parent
''' collection's DB for the field list and sets defaults of type 0, the current time and an empty
''' body; if the parent or its DB is missing, the raised error skips both steps. Load copies each
''' column of the reader's current row into the table by name. Save updates when EventTrailID holds
''' a positive value, inserts otherwise, and logs any raised error.
''' </summary>
Public Class EventItem

#Region "Declares"
	Friend mParent As EventCollection
	Private mTable As New QATable

	Private Const STR_TABLE As String = "EventTrail"
	Private Const STR_FIELD_ID As String = "EventTrailID"
	Private Const STR_FIELD_TYPE As String = "EventType"
	Private Const STR_FIELD_DATETIME As String = "DateTime"
	Private Const STR_FIELD_BODY As String = "Body"

#End Region

#Region "Initilation"
	Public Sub New(ByVal cParent As EventCollection)
		' Init Parent binding
		mParent = cParent

		Init()

	End Sub

	Private Sub Init()
		mTable.strTable = STR_TABLE
		BuildTable()
	End Sub
#End Region

#Region "Public interface"
	Public Property nType() As Integer
		Get
			Return CInt(Me(STR_FIELD_TYPE))
		End Get
		Set(ByVal Value As Integer)
			Me(STR_FIELD_TYPE) = Value
		End Set
	End Property

	Public Property dteDateTime() As Date
		Get
			Return CDate(Me(STR_FIELD_DATETIME))
		End Get
		Set(ByVal Value As Date)
			Me(STR_FIELD_DATETIME) = Value
		End Set
	End Property

	Public Property strBody() As String
		Get
			Return CStr(Me(STR_FIELD_BODY))
		End Get
		Set(ByVal Value As String)
			Me(STR_FIELD_BODY) = Value
		End Set
	End Property

	Friend Property Parent() As EventCollection
		Get
			Return mParent
		End Get
		Set(ByVal Value As EventCollection)
			mParent = Value
		End Set
	End Property

	Friend Sub Load(ByRef reader As QASelect)
		On Error GoTo L0

		Dim strField As String
		Dim vValue As Object
		Dim nField As Integer

		For nField = 0 To reader.FieldCount() - 1
			strField = reader.GetName(nField)
			vValue = reader.Value(nField)
			mTable.SetValue(strField, vValue)
		Next

L0:
	End Sub
	Public Sub Load(ByVal lEventID As Long)
		On Error GoTo L0
		DB.SQLSelect(STR_TABLE, STR_FIELD_ID, mTable.FieldArray, lEventID)
L0:
	End Sub

	Friend ReadOnly Property DB() As clsDBSupport
		Get
			Return mParent.DB
		End Get
	End Property

	Default Public Property Value(ByVal strField As String) As Object
		Get
			Return mTable.GetValue(strField)
		End Get
		Set(ByVal Value As Object)
			mTable.SetValue(strField, Value)
		End Set
	End Property

	Friend Function Save()
		On Error GoTo L0

		Save = False

		' If ID exists then update
		Dim lID As Long = CLng(mTable.GetValue(STR_FIELD_ID))
		If lID > 0 Then
			' Update
			If Not DB.Update(STR_TABLE, STR_FIELD_ID, mTable.FieldArray, lID) Then
				Return False
			End If
		Else
			' Insert
			If DB.Insert(STR_TABLE, STR_FIELD_ID, mTable.FieldArray, Nothing) <= 0 Then
				Return False
			End If
		End If

		Return True
L0:
		DB.Log("MIMENO: Error in EventItem::Save: " & Err.Description, True, 1)
	End Function

#End Region

#Region "Private Functions"
	Private Function BuildTable() As Boolean
		On Error GoTo L0

		BuildTable = False
		mTable.strTable = STR_TABLE
		mTable.strID = STR_FIELD_ID
		DB.GetFieldsFromTable(mTable, STR_TABLE, STR_FIELD_ID)
		Defaults()
		Return True

L0:
	End Function
	' Set any standard defaults
	Private Sub Defaults()
		On Error GoTo L0

		mTable.SetValue(STR_FIELD_TYPE, 0)
		mTable.SetValue(STR_FIELD_DATETIME, Now)
        mTable.SetValue(STR_FIELD_BODY, "")

L0:
	End Sub
#End Region


End Class
