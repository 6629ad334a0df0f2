''' <summary>
''' Wraps one row of the Gage table, keyed by GageID and named by UserGageID, on top of the QAObject
''' base, with typed properties over its calibration and reminder fields. The two date properties
''' return Nothing when the stored value is DBNull, and otherwise convert it to a Date.
''' UpdateReminderSentDate stamps the current time and reports success when Save(False) returns a
''' nonzero value. Node returns TREE_GAGE followed by the ID. GetReminderBody builds a
''' CRLF-separated message with the calibration date and name, adding description and serial lines
''' only when they are non-empty.
''' </summary>
Public Class QAGage
    Inherits QAObject

    Friend mParent As QAGageCollection

    Private Const STR_FIELD_DESCRIPTION As String = "GageTypeDescr"
    Private Const STR_FIELD_SERIAL As String = "MfgSerialNo"
    Private Const STR_FIELD_MFGID As String = "MfgID"
    Private Const STR_FIELD_MANUFACTURER As String = ""
    Private Const STR_FIELD_NEXTCALDATE As String = "NextCalDate"
    Private Const STR_FIELD_REMINDERTO As String = "ReminderTo"
    Private Const STR_FIELD_REMINDERSENTDATE As String = "ReminderSentDate"
    Private Const STR_FIELD_REMINDERINT As String = "ReminderInt"
    Private Const STR_FIELD_REMINDERUNIT As String = "ReminderUnit"

    Public Overrides Function Node() As String
        On Error GoTo L0

        Return TREE_GAGE & ID.ToString
L0:
    End Function

    Public Sub New(ByVal cParent As QAGageCollection)
        mParent = cParent
        DB = mParent.DB
        Init()
    End Sub

    Private Sub Init()
        mstrTable = "Gage"
        mstrFieldID = "GageID"
        mstrFieldName = "UserGageID"
        BuildTable()
    End Sub

#Region "Public interface"

    Friend Property Parent() As QAGageCollection
        Get
            Return mParent
        End Get
        Set(ByVal Value As QAGageCollection)
            mParent = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return CStr(Me(STR_FIELD_DESCRIPTION))
        End Get
        Set(ByVal Value As String)
            Me(STR_FIELD_DESCRIPTION) = Value
        End Set
    End Property

    Public Property Serial() As String
        Get
            Return CStr(Me(STR_FIELD_SERIAL))
        End Get
        Set(ByVal Value As String)
            Me(STR_FIELD_SERIAL) = Value
        End Set
    End Property

    Public Property NextCalDate() As Nullable(Of Date)
        Get
            Dim value = Me(STR_FIELD_NEXTCALDATE)
            If value Is DBNull.Value Then
                Return Nothing
            Else
                Return CType(value, Date)
            End If
        End Get
        Set(ByVal Value As Date?)
            Me(STR_FIELD_NEXTCALDATE) = Value
        End Set
    End Property

    Public Property ReminderTo() As String
        Get
            Return CStr(Me(STR_FIELD_REMINDERTO))
        End Get
        Set(ByVal Value As String)
            Me(STR_FIELD_REMINDERTO) = Value
        End Set
    End Property

    Public Property ReminderSentDate() As Nullable(Of Date)
        Get
            Dim value = Me(STR_FIELD_REMINDERSENTDATE)
            If value Is DBNull.Value Then
                Return Nothing
            Else
                Return CType(value, Date)
            End If
        End Get
        Set(ByVal Value As Date?)
            Me(STR_FIELD_REMINDERSENTDATE) = Value
        End Set
    End Property

    Public Function UpdateReminderSentDate() As Boolean
        ReminderSentDate = Date.Now
        UpdateReminderSentDate = Save(False) <> 0
    End Function

    Public Property ReminderInt() As Integer
        Get
            Return CInt(Me(STR_FIELD_REMINDERINT))
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_REMINDERINT) = Value
        End Set
    End Property

    Public Property ReminderUnit() As Integer
        Get
            Return CInt(Me(STR_FIELD_REMINDERUNIT))
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_REMINDERUNIT) = Value
        End Set
    End Property

    Public Function GetReminderBody() As String
        GetReminderBody = "The following gage requires calibration by " & NextCalDate.ToString & vbCrLf
        GetReminderBody &= "Name: " & Name & vbCrLf
        If Me.Description.Length > 0 Then GetReminderBody &= "Description: " & Me.Description & vbCrLf
        If Me.Serial.Length > 0 Then GetReminderBody &= "Serial: " & Me.Serial & vbCrLf
    End Function

#End Region

End Class
