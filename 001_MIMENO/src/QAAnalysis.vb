' Represents one Analysis row and its scheduling fields for Excel export, reading and writing
' columns through the inherited Item accessor. The constructor copies the database handle from its
' owning collection, then Init sets the table and key names, builds the table, and creates the
' characteristic collection and a multi-data object bound to this instance. Init reads
' mParent.root, so the parent must be assigned before it runs. The date properties turn DBNull
' into Nothing. UpdateRefreshDates_Excel stamps the current time, works out the next date from
' Interval and Schedule, and saves the row as an existing record.
Partial Public Class QAAnalysis
    Inherits QAObject
    Friend mParent As QAAnalysisCollection          'our collection
    Private mChars As QACharCollection
    Private mData As QAMultiData = Nothing

    Const STR_FIELD_INTERVAL As String = "IntervalExportExcel"
    Const STR_FIELD_SCHEDULE As String = "ScheduleExportExcel"
    Const STR_FIELD_EXCELEXPORTLAST As String = "RefreshLastExportExcel"
    Const STR_FIELD_EXCELEXPORTNEXT As String = "RefreshNextExportExcel"


    Public Overrides Function Node() As String
        On Error GoTo Node_Err
        ' The node key is the tree prefix constant joined with the ID as text; if that fails, the
        ' handler leaves the result as Nothing.
        Node = TREE_ANYS & ID.ToString
        Exit Function
Node_Err:
    End Function

    Public Sub New(ByVal cParent As QAAnalysisCollection)
        mParent = cParent
        ' The handle comes from the collection, so an analysis shares its parent's connection.
        DB = mParent.DB
        Call Init()
    End Sub

    Private Sub Init()
        mstrTable = "Analysis"
        mstrFieldID = "AnalysisID"
        mstrFieldName = "AnalysisName"
        mChars = New QACharCollection(Me)
        'make sure new collection has access to the database object
        mChars.root = mParent.root
        BuildTable()
        mData = New QAMultiData()
        'get a copy of myself into the multidata object
        mData.Init(Me)
    End Sub

    Friend Property Parent() As QAAnalysisCollection
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As QAAnalysisCollection)
            mParent = Value
        End Set
    End Property

    Public ReadOnly Property Characteristics() As QACharCollection
        'returns the charCOLLECTION object
        'used to modfiy the collection
        Get
            Characteristics = mChars
        End Get
    End Property

    Public ReadOnly Property Data() As QAMultiData
        Get
            Data = mData
        End Get
    End Property

    Public Property Interval() As Integer
        Get
            Interval = CInt(Me.Item(STR_FIELD_INTERVAL))
        End Get
        Set(ByVal Value As Integer)
            Me.Item(STR_FIELD_INTERVAL) = Value
        End Set
    End Property

    Public Property Schedule() As String
        Get
            Schedule = CStr(Me.Item(STR_FIELD_SCHEDULE))
        End Get
        Set(ByVal Value As String)
            Me.Item(STR_FIELD_SCHEDULE) = Value
        End Set
    End Property

    Public Property ExcelExportLast() As Date?
        Get
            Dim o = Me.Item(STR_FIELD_EXCELEXPORTLAST)
            ' A null column becomes Nothing instead of a cast error; any other value must already
            ' be a boxed Date for DirectCast to succeed.
            If o Is DBNull.Value Then
                ExcelExportLast = Nothing
            Else
                ExcelExportLast = DirectCast(o, Date?)
            End If
        End Get
        Set(ByVal Value As Date?)
            Me.Item(STR_FIELD_EXCELEXPORTLAST) = Value
        End Set
    End Property

    Public Property ExcelExportNext() As Date?
        Get
            Dim o = Me.Item(STR_FIELD_EXCELEXPORTNEXT)
            If o Is DBNull.Value Then
                ExcelExportNext = Nothing
            Else
                ExcelExportNext = DirectCast(o, Date?)
            End If
        End Get
        Set(ByVal Value As Date?)
            Me.Item(STR_FIELD_EXCELEXPORTNEXT) = Value
        End Set
    End Property

    Public Function UpdateRefreshDates_Excel() As Boolean
        Me.Item(STR_FIELD_EXCELEXPORTLAST) = Date.Now()
        ' The next date is computed from the Interval and Schedule values currently in the row, so
        ' set those before calling this.
        Me.Item(STR_FIELD_EXCELEXPORTNEXT) = GetNextRefreshDate(Me.Interval, Me.Schedule)
        ' Save(False) writes the row as an existing record, the same way the collection saves
        ' objects whose ID is already set.
        UpdateRefreshDates_Excel = (Me.Save(False) <> QA_ERROR_CODES.ERR_NONE)
    End Function


End Class
