''' <summary>
''' A row of the Workset table with the characteristics listed for it in WorksetChars.
''' </summary>
Public Class QAWorkset
    Inherits QAObject
    ''' <summary>
    ''' The owning collection. The constructor reads DB and root from it, so it must be set before
    ''' anything else.
    ''' </summary>
    Friend mParent As QAWorksetCollection
    ''' <summary>
    ''' Characteristics listed for this workset; created with this workset as their parent.
    ''' </summary>
    Private mChars As QACharCollection
    Private mData As QAMultiData

    ''' <summary>
    ''' Tree key made of the TREE_WORK prefix and the ID; ID 12, for example, gives TREE_WORK &amp;
    ''' "12".
    ''' </summary>
    Public Overrides Function Node() As String
        Return TREE_WORK & ID.ToString
    End Function

    Public Sub New(ByVal cParent As QAWorksetCollection)
        mParent = cParent
        DB = mParent.DB
        mstrTable = "Workset"
        mstrFieldID = "WorksetID"
        mstrFieldName = "WorksetName"
        ' The characteristic collection shares the parent collection's root.
        mChars = New QACharCollection(Me)
        mChars.root = mParent.root
        ' Called once the table and key field names above have been set.
        BuildTable()
        mData = New QAMultiData()
        ' The data object is initialised with this workset after the other members are in place.
        mData.Init(Me)
    End Sub

    Public ReadOnly Property Characteristics() As QACharCollection
        Get
            Return mChars
        End Get
    End Property

    Public ReadOnly Property Data() As QAMultiData
        Get
            Return mData
        End Get
    End Property

    ''' <summary>
    ''' Alias for the base ID; reads and writes go to the same value.
    ''' </summary>
    Public Property WorksetID() As Long
        Get
            Return ID
        End Get
        Set(ByVal Value As Long)
            ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Alias for the base Name, which maps to the WorksetName column.
    ''' </summary>
    Public Property WorksetName() As String
        Get
            Return Name
        End Get
        Set(ByVal Value As String)
            Name = Value
        End Set
    End Property
End Class
'==========================================================================
Public Class QAWorksetCollection
    Inherits clsQACollection

    ''' <summary>
    ''' The table and field names that the base collection builds its queries from.
    ''' </summary>
    Public Sub New()
        mstrTable = "Workset"
        mstrFieldID = "WorksetID"
        mstrFieldName = "WorksetName"
        mstrSQLALL = "SELECT * FROM [Workset];"
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As QAWorkset
        Get
            Return CType(List(index), QAWorkset)
        End Get
    End Property

    ''' <summary>
    ''' An ID of 0 loads every workset. False when no row was found.
    ''' </summary>
    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean
        Clear()
        ' For example, lID 5 gives SELECT * FROM Workset WHERE WorksetID=@ID; while lID 0 gives
        ' SELECT * FROM Workset ORDER BY WorksetName;. The @ID parameter is passed in both cases.
        Dim strSQL As String = "SELECT * FROM " & mstrTable & IIf(lID > 0, " WHERE " & mstrFieldID & "=@ID", " ORDER BY " & mstrFieldName) & ";"
        ' And, not AndAlso, so Count is evaluated even after a failed query. The result is True
        ' only when the query ran and returned at least one row.
        Return PopulateItems(strSQL, Nothing, New SqlClient.SqlParameter("@ID", lID)) And Count > 0
    End Function

    Friend Overrides Function PopulateItems(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        ' Passing Nothing as params hands the ParamArray overload a null array.
        Return PopulateItems(strSQL, ds, Nothing)
    End Function

    ''' <summary>
    ''' params hold the values of the SQL's @ names.
    ''' </summary>
    Private Overloads Function PopulateItems(ByVal strSQL As String, ByVal ds As DataSet, ByVal ParamArray params() As SqlClient.SqlParameter) As Boolean
        On Error GoTo L0
        PopulateItems = False
        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, ds, params)
        ' When a DataSet is given, Execute fills it and no objects are built. Otherwise each row
        ' read becomes a QAWorkset appended to the list.
        If ds Is Nothing Then
            While sel.Read()
                Dim obj As New QAWorkset(Me)
                obj.Load(sel)
                List.Add(obj)
            End While
        End If
        sel.Close()
        ' Reached only when no error occurred.
        Return True
' On an error, control jumps here. The message is logged and the function returns the False set at
' the start, while rows added before the error stay in the list.
L0:
        DB.dm("QAWorksetCollection::PopulateItems::Error: " & Err.Description, True)
    End Function
End Class
