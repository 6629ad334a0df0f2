''' <summary>
''' Wraps one row of the EmailTrail table, keyed by EmailTrailID and named by its Subject field, on
''' top of the QAObject base, whose default indexer the typed properties use to read and write
''' fields by name. The constructor copies DB from the parent collection before Init sets the table
''' names and runs BuildTable. MarkAsSent sets EmailSent to 1 and the sent time to now, then writes
''' the row back by its ID. It returns the result of that update, or False when an exception is
''' raised.
''' </summary>
Public Class QAEmail
    Inherits QAObject

#Region "Members"
	Friend mParent As QAEmailCollection

	Private Const STR_FIELD_DATE As String = "DateTime"
	Private Const STR_FIELD_EMAILSENT As String = "EmailSent"
	Private Const STR_FIELD_DATESENT As String = "DateTimeSent"
	Private Const STR_FIELD_SUBJECT As String = "Subject"
	Private Const STR_FIELD_EMAILTO As String = "EmailTo"
	Private Const STR_FIELD_EMAILFROM As String = "EmailFrom"
	Private Const STR_FIELD_BODY As String = "Body"
#End Region

#Region "Init functions"

	Public Sub New(ByVal cParent As QAEmailCollection)
		mParent = cParent
		DB = mParent.DB
		Init()
	End Sub

	Private Sub Init()
		mstrTable = "EmailTrail"
		mstrFieldID = "EmailTrailID"
		mstrFieldName = STR_FIELD_SUBJECT
		BuildTable()
	End Sub
#End Region

#Region "Public interface"

	Friend Property Parent() As QAEmailCollection
		Get
			Return mParent
		End Get
		Set(ByVal Value As QAEmailCollection)
			mParent = Value
		End Set
	End Property

	Public Property dteDate() As Date
		Get
			Return CDate(Me(STR_FIELD_DATE))
		End Get
		Set(ByVal Value As Date)
			Me(STR_FIELD_DATE) = Value
		End Set
	End Property

	Public Property dteDateSent() As Date
		Get
			Return CDate(Me(STR_FIELD_DATESENT))
		End Get
		Set(ByVal Value As Date)
			Me(STR_FIELD_DATESENT) = Value
		End Set
	End Property

	Public Property EmailTo() As String
		Get
			Return CStr(Me(STR_FIELD_EMAILTO))
		End Get
		Set(ByVal Value As String)
			Me(STR_FIELD_EMAILTO) = Value
		End Set
	End Property

	Public Property EmailFrom() As String
		Get
			Return CStr(Me(STR_FIELD_EMAILFROM))
		End Get
		Set(ByVal Value As String)
			Me(STR_FIELD_EMAILFROM) = Value
		End Set
	End Property

	Public Property Body() As String
		Get
			Return CStr(Me(STR_FIELD_BODY))
		End Get
		Set(ByVal Value As String)
			Me(STR_FIELD_BODY) = Value
		End Set
	End Property

	Public Property strSubject() As String
		Get
			Return CStr(Me(STR_FIELD_SUBJECT))
		End Get
		Set(ByVal Value As String)
			Me(STR_FIELD_SUBJECT) = Value
		End Set
	End Property
	
	Public Property nEmailSent() As Integer
		Get
			Return CInt(Me(STR_FIELD_EMAILSENT))
		End Get
		Set(ByVal Value As Integer)
			Me(STR_FIELD_EMAILSENT) = Value
		End Set
	End Property

	Public Function MarkAsSent() As Boolean
		Try
			Me(STR_FIELD_EMAILSENT) = 1
			Me(STR_FIELD_DATESENT) = Now
			MarkAsSent = DB.Update(mstrTable, mstrFieldID, mTable.FieldArray, ID)
		Catch ex As Exception
		End Try
	End Function

#End Region

End Class
