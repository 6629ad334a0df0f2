' Represents one row of the Characteristic table and the records that hang off it: its measured
' Data rows, the traces linked through CharTraces, and the date-bounded control-limit regions in
' CharRegions. Load copies the row's plotting and option columns into private fields, then fills
' the parallel trace arrays and the region array, which GetDataSQL, GetSlot, GetRegionIndex and
' PopulateChart read afterwards. New measurements go in through AddData, which picks an OleDb or
' SqlClient path by data source, stamps each row with a subgroup lock held in per-instance state,
' and links any traces through AddTraceToChar. AddCharToDatabase inserts a new characteristic row
' whose values come from PopulateCharDataRow. PopulateChart feeds the loaded data, regions and
' options into a QAChart.Chart and returns its XML.
Imports System.Windows.Forms
Imports System.Math
Imports QAChart
Imports System.Xml.Linq
Imports MIMENO.QAConstants
Imports NCalc


''' <summary>
''' Table-backed columns are read and written by field name through Item. The remaining settings
''' live in private fields that Load fills.
''' </summary>
Public Class QACharacteristic
    Inherits QAObject

#Region "Members"
    ''' <summary>
    ''' Owning collection. The parent constructor takes DB from it, and root resolves through it.
    ''' </summary>
    Friend mParent As QACharCollection
    ''' <summary>
    ''' Holds the Data rows for this characteristic. Init creates it and binds it back to this
    ''' instance, and PopulateChart reads it.
    ''' </summary>
    Private mData As QAData = Nothing
    ''' <summary>
    ''' DataID of the first item of the current subgroup. AddData sets it when nSubGroupItem is 0,
    ''' and every later item added through the same instance is stamped with it as SubgroupLock.
    ''' </summary>
    Private mlLockID As Long
    Private mnMovingSize As Integer
    Private mnDP As Integer
    Private mlRunTests As Long
    Private mbAutoDrop As Boolean
    ''' <summary>
    ''' bODBCData needs both this import ID to be positive and the flag below to be set. Only then
    ''' are trace names read from ODBCImports instead of CharTraces.
    ''' </summary>
    Private mlODBCImportID As Long
    Private mbODBCData As Boolean

    ' Plotting
    Private mnPlotLastType As Integer ' groups, days, months
    Private mnPlotLastCount As Integer
    Private mnPlotSubGroups As Integer ' all,QueryResult

    ' Options
    Private mnShowUSL As Integer, mnShowLSL As Integer, mnShowTarget As Integer, mnShowControlLimits As Integer
    ''' <summary>
    ''' Load reads these colours from the row. PopulateChart passes the background and histogram
    ''' colours on to the chart.
    ''' </summary>
    Public ColorBackground As Integer  ' set by LoadSettings
    Public ColorDisplay As Integer ' set by LoadSettings
    Public ColorGrid As Integer ' set by LoadSettings
    Public ColorCurve As Integer ' set by LoadSettings
    Public ColorHistogram As Integer ' set by LoadSettings
    ''' <summary>
    ''' Either calculated or fixed. PopulateChart maps fixed to the chart's region limit source.
    ''' </summary>
    Private mnControlLimits As ControlLimitSource
    Private mdFixedUCL As Double
    Private mdFixedLCL As Double

    ''' <summary>
    ''' HandleRowUpdated uses this to fetch the identity of a row that was just inserted.
    ''' </summary>
    Private cmdGetIdentity As OleDb.OleDbCommand

    ''' <summary>
    ''' Three parallel arrays: entry i of each holds one trace's ID, name and slot. The loaders size
    ''' them one larger than the number of traces, so UBound equals the trace count.
    ''' </summary>
    Private malTraceID() As Int32
    Private mastrTrace() As String
    Private manSlot() As Int32

    ''' <summary>
    ''' One CharRegions row: a date span from Date1 to Date2, the UCL and LCL for that span, and
    ''' their source.
    ''' </summary>
    Private Structure RegionStruct
        Dim lDataID1 As Long
        Dim lDataID2 As Long
        Dim dteDate1 As Date
        Dim dteDate2 As Date
        Dim dUCL As Double
        Dim dLCL As Double
        Dim eSource As ControlLimitSource
    End Structure
    ''' <summary>
    ''' LoadRegionArray fills this in CharRegionsID order. After a successful load it is never
    ''' empty, because a single default region is added when none are stored.
    ''' </summary>
    Private maRegions() As RegionStruct

    ''' <summary>
    ''' CharDataID is compared against these markers in GetAnalysisID and GetWorksetID.
    ''' </summary>
    Private Const FORMULA_ANALYSIS As Integer = -1
    Private Const FORMULA_WORKSET As Integer = -2

    ''' <summary>
    ''' Shares the value -2 with FORMULA_WORKSET, so a CharDataID of -2 matches both.
    ''' </summary>
    Private Const FORMULA_PART As Integer = -2

    ''' <summary>
    ''' Values of nPlotSubGroups. GetDataSQL tests only PLOT_SUBGROUPS_QUERY.
    ''' </summary>
    Private Const PLOT_SUBGROUPS_ALL As Integer = 0
    Private Const PLOT_SUBGROUPS_CURRENT As Integer = 1
    Private Const PLOT_SUBGROUPS_QUERY As Integer = 2
    Private Const PLOT_SUBGROUPS_LASTX As Integer = 3

    ''' <summary>
    ''' Values of nPlotLastType, which choose how the plot-last window is measured in GetDataSQL.
    ''' </summary>
    Private Const PLOT_LAST_GROUPS As Integer = 0
    Private Const PLOT_LAST_DAYS As Integer = 1
    Private Const PLOT_LAST_MONTHS As Integer = 2

    ''' <summary>
    ''' Column names shared by the property accessors and PopulateCharDataRow. All other columns are
    ''' named by literal strings at the point of use.
    ''' </summary>
    Private Const STR_TABLE As String = "Characteristic"
    Private Const STR_FIELD_PARTID As String = "PartID"
    Private Const STR_FIELD_CHARTTYPE As String = "ChartType"
    Private Const STR_FIELD_CURVEFIT As String = "CurveFit"
    Private Const STR_FIELD_SUBGROUPSIZE As String = "SubGroupSize"
    Private Const STR_FIELD_USL As String = "USL"
    Private Const STR_FIELD_LSL As String = "LSL"
    Private Const STR_FIELD_TARGET As String = "Target"
    Private Const STR_FIELD_QUERY As String = "Query"
    Private Const STR_FIELD_CharDataID As String = "CharDataID"
    Private Const STR_FIELD_SourceID As String = "SourceID"
    Private Const STR_FIELD_ControlLimitOrdinate As String = "ControlLimitOrdinate"
    Private Const STR_FIELD_WarningLimitOrdinate As String = "WarningLimitOrdinate"
    Private Const STR_FIELD_UPPERBOUND As String = "UpperBound"
    Private Const STR_FIELD_LOWERBOUND As String = "LowerBound"
    Private Const STR_FIELD_PARTCHARLOADER As String = "PartCharLoader"
#End Region

#Region "Constructors"

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' DB must be taken from the parent before Init runs, because BuildTable reads the column list
    ''' through DB.
    ''' </summary>
    Public Sub New(ByVal cParent As QACharCollection)
        mParent = cParent
        DB = mParent.DB
        Init()
    End Sub

    ''' <summary>
    ''' The table and key names must be set before BuildTable, which copies them into mTable and
    ''' asks the database for that table's fields. mData is created last so that it binds to a fully
    ''' set-up instance.
    ''' </summary>
    Private Sub Init()
        mstrTable = STR_TABLE
        mstrFieldID = "CharID"
        mstrFieldName = "CharName"
        BuildTable()

        mData = New QAData
        mData.Init(Me)
    End Sub

#End Region

#Region "Public Properties"


    Public ReadOnly Property Data As QAData
        Get
            Return mData
        End Get
    End Property

#End Region

#Region "Internal Properties"

    ''' <summary>
    ''' Resolves through mParent, so it fails on an instance built with the parameterless
    ''' constructor until Parent is assigned.
    ''' </summary>
    Private ReadOnly Property root As clsQADatabase
        Get
            Return mParent.root
        End Get
    End Property

    Friend Property Parent As QACharCollection
        Get
            Return mParent
        End Get
        Set(value As QACharCollection)
            mParent = value
        End Set
    End Property

#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns whatever DeleteRecord reports for this ID. Any raised error leaves the result False.
    ''' </summary>
    Public Function Delete() As Boolean
        On Error GoTo L0
        Delete = False
        Return DB.DeleteRecord(mstrTable, mstrFieldID, Me.ID)
L0:

    End Function

    ''' <summary>
    ''' Fills mTable's field list from the schema of the Characteristic table. Failures are logged
    ''' rather than raised.
    ''' </summary>
    Friend Overrides Sub BuildTable()
        On Error GoTo L0

        mTable.strTable = mstrTable
        mTable.strID = mstrFieldID
        DB.GetFieldsFromTable(mTable, mstrTable, mstrFieldID)

        Exit Sub
L0:
        DB.Log("MIMENO::clsQAChar::BuildTable(): " & Err.Description, True, 1)
    End Sub

    ''' <summary>
    ''' Writes the new name directly with an UPDATE; the in-memory Name is not touched here. Single
    ''' quotes are doubled so the literal stays intact, for example O'Ring is sent as 'O''Ring'.
    ''' </summary>
    Public Function UpdateName(strName As String) As Boolean
        On Error GoTo L0
        UpdateName = False

        Dim strSQL As String = "UPDATE [Characteristic] SET CharName='" & Replace(strName, "'", "''") & "' WHERE CharID=" & lCharID.ToString
        DB.Update(strSQL)

        Return True
L0:
        DB.Log("MIMENO::clsQAChar::UpdateName(): " & Err.Description, True, 1)
    End Function

    ''' <summary>
    ''' Formats the number with the invariant culture so the decimal separator is always a point:
    ''' under a locale that shows 1,5 the SQL still receives 1.5. Returns True once Update has been
    ''' called, and False if an error is raised.
    ''' </summary>
    Public Function UpdateUSL(dUSL As Double) As Boolean
        On Error GoTo L0
        UpdateUSL = False

        Dim strSQL As String = "UPDATE [Characteristic] SET USL=" & dUSL.ToString(Globalization.CultureInfo.InvariantCulture) & " WHERE CharID=" & lCharID.ToString
        DB.Update(strSQL)

        Return True
L0:
        DB.Log("MIMENO::clsQAChar::UpdateUSL(): " & Err.Description, True, 1)
    End Function

    ''' <summary>
    ''' Uses the same invariant-culture UPDATE as UpdateUSL, but for the LSL column.
    ''' </summary>
    Public Function UpdateLSL(dLSL As Double) As Boolean
        On Error GoTo L0
        UpdateLSL = False

        Dim strSQL As String = "UPDATE [Characteristic] SET LSL=" & dLSL.ToString(Globalization.CultureInfo.InvariantCulture) & " WHERE CharID=" & lCharID.ToString
        DB.Update(strSQL)

        Return True
L0:
        DB.Log("MIMENO::clsQAChar::UpdateLSL(): " & Err.Description, True, 1)
    End Function

    ''' <summary>
    ''' Uses the same invariant-culture UPDATE as UpdateUSL, but for the Target column.
    ''' </summary>
    Public Function UpdateTarget(dTarget As Double) As Boolean
        On Error GoTo L0
        UpdateTarget = False

        Dim strSQL As String = "UPDATE [Characteristic] SET Target=" & dTarget.ToString(Globalization.CultureInfo.InvariantCulture) & " WHERE CharID=" & lCharID.ToString
        DB.Update(strSQL)

        Return True
L0:
        DB.Log("MIMENO::clsQAChar::UpdateTarget(): " & Err.Description, True, 1)
    End Function

#End Region

#Region "Internal Functions"
    ''' <summary>
    ''' Fills the base fields first, then this class's settings. The trace and region arrays load
    ''' last because LoadTraceArray depends on the ODBC flag and import ID read just above, and both
    ''' queries filter by the CharID that the base load sets. The result is the base load's result;
    ''' an error raised later keeps that value and skips the remaining steps.
    ''' </summary>
    Friend Overrides Function Load(ByRef reader As QASelect) As Boolean
        On Error GoTo L0
        Load = MyBase.Load(reader)


        mnControlLimits = reader.ValueInt16("ControlLimits")
        mdFixedUCL = reader.ValueDouble("UCL")
        mdFixedLCL = reader.ValueDouble("LCL")
        mnMovingSize = reader.ValueInt16("MovingSize")
        mnDP = reader.ValueInt16("DecimalPlaces")
        mlRunTests = reader.ValueInt32("RunTests")
        ' AutoDrop is stored as a number, and any nonzero value becomes True.
        mbAutoDrop = CBool(reader.ValueInt16("AutoDrop"))
        mlODBCImportID = reader.ValueInt32("ODBCImportID")
        mbODBCData = reader.ValueBoolean("ODBCData", False)

        ' Plotting stuff
        mnPlotSubGroups = reader.ValueInt16("PlotSubGroups")
        mnPlotLastType = reader.ValueInt16("PlotLastType")
        mnPlotLastCount = reader.ValueInt16("PlotLastCount")

        ' Options
        mnShowUSL = reader.ValueInt16("ShowUSL")
        mnShowLSL = reader.ValueInt16("ShowLSL")
        mnShowTarget = reader.ValueInt16("ShowTarget")
        mnShowControlLimits = reader.ValueInt16("ShowControlLimits")
        Me.ColorBackground = reader.ValueInt32("BackgroundColor")
        Me.ColorDisplay = reader.ValueInt32("DisplayColor")
        Me.ColorGrid = reader.ValueInt32("GridColor")
        Me.ColorCurve = reader.ValueInt32("CurveColor")
        Me.ColorHistogram = reader.ValueInt32("HistogramColor")

        LoadTraceArray()
        LoadRegionArray()

        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Counts the entries in maRegions. If the array has never been assigned, the error path
    ''' returns 0.
    ''' </summary>
    Public Function RegionCount() As Integer
        On Error GoTo L0
        RegionCount = 0
        RegionCount = maRegions.Count
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Picks the region that contains dteDate. With fewer than two regions the answer is always 0.
    ''' Otherwise the first region whose Date1 to Date2 span includes the date wins, and the last
    ''' region also takes any date after its own Date1. Example with spans A to B and C to D, where
    ''' B is before C: a date between B and C falls through to 0, and a date after D returns 1.
    ''' </summary>
    Public Function GetRegionIndex(dteDate As DateTime) As Integer
        On Error GoTo L0
        GetRegionIndex = 0
        Dim nCount As Integer = RegionCount()
        If nCount >= 2 Then
            Dim i As Integer
            For i = 0 To nCount - 1

                If dteDate >= maRegions(i).dteDate1 And dteDate <= maRegions(i).dteDate2 Then
                    Return i
                End If
                ' Only the last region is open-ended on the right.
                If i = nCount - 1 Then
                    If dteDate >= maRegions(i).dteDate1 Then
                        Return i
                    End If
                End If

            Next
            If dteDate < maRegions(0).dteDate1 Then
                GetRegionIndex = 0
            End If
        End If
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Rebuilds maRegions from CharRegions in CharRegionsID order, growing the array one row at a
    ''' time. When no rows exist, a single region spanning the current moment with calculated limits
    ''' is added, so PopulateChart always has a region 0 to use.
    ''' </summary>
    Private Function LoadRegionArray() As Boolean
        On Error GoTo L0
        LoadRegionArray = False
        ' Sets an empty array, so RegionCount returns 0 and nIndex starts from zero.
        ReDim maRegions(-1)
        Dim strSQL As String = "SELECT CharRegions.* FROM CharRegions WHERE CharID=" & lCharID.ToString & " ORDER BY CharRegionsID;"

        Dim rs As New QASelect(DB)
        rs.Execute(strSQL, Nothing)
        Dim nIndex As Integer = RegionCount()
        Do While rs.Read
            nIndex += 1
            ReDim Preserve maRegions(nIndex - 1)
            maRegions(nIndex - 1) = New RegionStruct
            maRegions(nIndex - 1).lDataID1 = rs.Reader("DataID1")
            maRegions(nIndex - 1).lDataID2 = rs.Reader("DataID2")
            maRegions(nIndex - 1).dteDate1 = rs.Reader("Date1")
            maRegions(nIndex - 1).dteDate2 = rs.Reader("Date2")
            maRegions(nIndex - 1).dUCL = rs.Reader("UCL")
            maRegions(nIndex - 1).dLCL = rs.Reader("LCL")
            maRegions(nIndex - 1).eSource = rs.Reader("Source")
        Loop
        rs.Close()
        If nIndex < 1 Then
            nIndex += 1
            ReDim Preserve maRegions(nIndex - 1)
            maRegions(nIndex - 1) = New RegionStruct
            maRegions(nIndex - 1).lDataID1 = 0
            maRegions(nIndex - 1).lDataID2 = 0
            maRegions(nIndex - 1).dteDate1 = DateTime.Now
            maRegions(nIndex - 1).dteDate2 = DateTime.Now
            maRegions(nIndex - 1).dUCL = 2.2250738585072E-308 ' noVAL
            maRegions(nIndex - 1).dLCL = 2.2250738585072E-308 ' noVAL
            maRegions(nIndex - 1).eSource = ControlLimitSource.ControlLimitSourceCalculated
        End If
        Return True
L0:
    End Function

    ''' <summary>
    ''' Reads the traces linked through CharTraces into the parallel arrays, in slot order.
    ''' ODBC-backed characteristics take their names from the import definition instead. Each ReDim
    ''' uses nIndex as the upper bound, one past the last filled entry, so after three rows UBound
    ''' is 3 and GetTraceCount reports 3, while indexes 0 to 2 hold the data. With no rows the
    ''' arrays are left as they were.
    ''' </summary>
    Private Sub LoadTraceArray()
        On Error GoTo L0
        If bODBCData Then
            LoadODBCTraceArray()
            Exit Sub
        End If
        Dim strSQL As String = "SELECT Trace.TraceName, Trace.TraceID, CharTraces.Slot FROM Trace INNER JOIN CharTraces ON Trace.TraceID = CharTraces.TraceID WHERE CharID=" & lCharID.ToString & " ORDER BY Slot;"

        Dim rs As New QASelect(DB)
        rs.Execute(strSQL, Nothing)
        Dim nIndex As Integer = 0
        Do While rs.Read
            nIndex += 1
            ReDim Preserve malTraceID(nIndex)
            ReDim Preserve mastrTrace(nIndex)
            ReDim Preserve manSlot(nIndex)
            malTraceID(nIndex - 1) = rs.Reader("TraceID")
            mastrTrace(nIndex - 1) = rs.Reader("TraceName")
            manSlot(nIndex - 1) = rs.Reader("Slot")
        Loop
        rs.Close()
L0:
    End Sub

    ''' <summary>
    ''' Splits the import's TraceCols text on commas into trace names, numbering the IDs 1, 2 and so
    ''' on in order and giving every slot 0. A name is taken only when a comma follows it: "A,B,"
    ''' gives A and B, while "A,B" gives only A. Appending an empty string turns a null column into
    ''' empty text, which yields no traces.
    ''' </summary>
    Private Function LoadODBCTraceArray() As Boolean
        On Error GoTo L0
        LoadODBCTraceArray = False
        Dim strSQL As String
        Dim strTraceCols As String = ""
        strSQL = "SELECT TraceCols FROM ODBCImports WHERE ODBCImportID=" & lODBCImportID.ToString

        Dim rs As New QASelect(DB)
        rs.Execute(strSQL, Nothing)
        If rs.Read Then
            strTraceCols = rs.Reader("TraceCols") & ""
            Dim nStart As Integer = InStr(1, strTraceCols, ",")
            Dim nLast As Integer = 1
            Dim nEnd As Integer = Len(strTraceCols)
            Dim nIndex As Integer = 0
            Do While nStart > 0
                nIndex += 1
                ReDim Preserve malTraceID(nIndex)
                ReDim Preserve mastrTrace(nIndex)
                ReDim Preserve manSlot(nIndex)
                malTraceID(nIndex - 1) = nIndex
                mastrTrace(nIndex - 1) = Mid(strTraceCols, nLast, nStart - nLast)
                manSlot(nIndex - 1) = 0
                ' The next search starts just past the comma that was just consumed.
                nLast = nStart + 1
                nStart = InStr(nLast, strTraceCols, ",")
            Loop
        End If
        rs.Close()

        Return True
L0:
    End Function

    ''' <summary>
    ''' Returns the date text unchanged. All date literals in GetDataSQL pass through here.
    ''' </summary>
    Private Function WrapSQLDate(sDate As String) As String
        Return sDate
    End Function

    ''' <summary>
    ''' Builds the SELECT for this characteristic's Data rows: the fixed columns plus one TraceN
    ''' column per loaded trace. Rows are filtered by lPartCharID, so a characteristic that borrows
    ''' another's data reads that one's rows. With two traces and lPartCharID 12, the result reads
    ''' SELECT DataID, ..., Note, Trace1, Trace2 FROM Data WHERE CharID=12 ORDER BY ...;
    ''' </summary>
    Friend Function GetDataSQL() As String
        Dim sSQL As String
        Dim sQuery As String
        Dim nTraces As Integer, nTrace As Integer
        Dim nFirstGroup As Integer, nLastGroup As Integer
        Dim bSerial As Boolean
        Dim sOrderByClause As String
        Dim lPlotLast As Integer
        Dim sLastPlotValue As String
        Dim dteLast As DateTime
        Dim nDay As Integer, nHour As Integer, nMinute As Integer, nSecond As Integer, dteFirst As DateTime

        sQuery = Me.strQuery

        nTraces = Me.GetTraceCount()

        sSQL = "SELECT DataID, DateTime, Value, SampleSize, SubGroupItem, ACause, CAction, Note"
        For nTrace = 1 To nTraces
            sSQL = sSQL & ", Trace" & (nTrace).ToString
        Next
        sSQL = sSQL & " FROM Data WHERE CharID=" & Me.lPartCharID.ToString

        nFirstGroup = 1
        nLastGroup = 0
        sLastPlotValue = ""

        If (Me.nPlotSubGroups = PLOT_SUBGROUPS_QUERY) And nLastGroup Then
            Select Case Me.nPlotLastType
                Case PLOT_LAST_GROUPS
                    If Len(sLastPlotValue) > 0 Then
                        If nFirstGroup = 0 Then
                            sSQL = sSQL & " AND Data.SubGroupLock >= " & sLastPlotValue
                        Else
                            sSQL = sSQL & " AND Data.DataID >= " & sLastPlotValue
                        End If
                    End If
                Case PLOT_LAST_DAYS
                    sLastPlotValue = DateAdd("y", -1 * Me.nPlotLastCount, Now)
                    sSQL = sSQL & " AND Data.DateTime >= " & WrapSQLDate(sLastPlotValue)
                Case PLOT_LAST_MONTHS
                    dteLast = Now
                    sLastPlotValue = dteLast
                    nDay = DatePart("d", dteLast)
                    nHour = DatePart("h", dteLast)
                    nMinute = DatePart("n", dteLast)
                    nSecond = DatePart("s", dteLast)
                    dteFirst = dteLast
                    dteFirst = DateAdd("d", -1 * (nDay - 1), dteFirst)
                    dteFirst = DateAdd("h", -1 * nHour, dteFirst)
                    dteFirst = DateAdd("n", -1 * nMinute, dteFirst)
                    dteFirst = DateAdd("s", -1 * nSecond, dteFirst)
                    If Me.nPlotLastCount > 1 Then
                        dteFirst = DateAdd("m", -1 * (Me.nPlotLastCount - 1), dteFirst)
                    End If
                    sSQL = sSQL & " AND Data.DateTime >= " & WrapSQLDate(dteFirst)
                Case Else

            End Select
        End If
        ' The stored Query is appended after AND exactly as stored, so it must be a valid WHERE
        ' condition on its own. An empty Query adds no condition.
        If Len(sQuery) > 0 Then
            sSQL = sSQL & " AND "
            sSQL = sSQL & sQuery
        End If

        ' Rows with equal times are ordered by subgroup lock, then item number, then DataID, which
        ' keeps the items of one subgroup together in entry order.
        sOrderByClause = " ORDER BY Data.DateTime, SubGroupLock, SubGroupItem, DataID"
        sSQL = sSQL & sOrderByClause
        sSQL = sSQL & ";"
        Return sSQL

    End Function
    ''' <summary>
    ''' Runs the GetDataSQL query into the caller's DataSet. Returns True unless an error is raised
    ''' along the way.
    ''' </summary>
    Public Function PopulateCharDataset(ByVal ds As DataSet) As Boolean
        On Error GoTo L0
        PopulateCharDataset = False

        Dim strSQL As String = GetDataSQL()

        Dim rs As New QASelect(DB)
        rs.Execute(strSQL, ds)

        Return True
L0:
    End Function

    ''' <summary>
    ''' Loads the Data row by DataID into a QATable built from the Data table's schema, replaces
    ''' only Value, and saves it as an update. Returns False if the row cannot be loaded, if Save
    ''' reports 0, or if an error is raised; only the last case is logged.
    ''' </summary>
    Public Function EditDataValue(lDataID As Integer, dValue As Double) As Boolean
        On Error GoTo L0
        EditDataValue = False
        Dim tbl As New QATable
        tbl.strTable = "Data"
        tbl.strID = "DataID"
        DB.GetFieldsFromTable(tbl, "Data", "DataID")

        Dim strSQL As String = "SELECT * FROM Data WHERE DataID=" & lDataID.ToString
        Dim rs As New QASelect(DB)
        rs.Execute(strSQL, Nothing)
        rs.Read()
        If tbl.Load(rs) = False Then Exit Function
        tbl.SetValue("Value", dValue)
        If tbl.Save(DB, False, Nothing) = 0 Then Exit Function

        Return True
L0:
        DB.Log("MIMENO::clsQAChar::EditDataValue(): " & Err.Description, True, 1)
    End Function

    ''' <summary>
    ''' Stores one row that comes from another database, where the incoming DataID is that source's
    ''' key. If a local row already holds that key in DataSourceID, the local DataID is swapped in
    ''' and the row is saved as an update. Otherwise the row is saved as new, with DataSourceID set
    ''' to the incoming key. Example: incoming DataID 900 with a local row 45 whose DataSourceID is
    ''' 900 updates row 45; with no such row, a new row carrying DataSourceID 900 is added. Returns
    ''' 1 when Save succeeds and 0 otherwise.
    ''' </summary>
    Public Function UploadData(dt As DataTable, dr As DataRow) As Integer
        On Error GoTo L0

        Dim lStatus As Integer = 0
        Dim nUpdates As Integer = 0
        Dim tbl As New QATable
        tbl.strTable = "Data"
        tbl.strID = "DataID"
        DB.GetFieldsFromTable(tbl, "Data", "DataID")

        If tbl.Load(dt, dr) = True Then
            Dim lDataID As Long = tbl.GetValue("DataID")
            Dim bAdd As Boolean = True
            DB.dm("Upload: DataID: " & lDataID.ToString, True)

            Dim strSQL As String = "SELECT DataID FROM Data WHERE DataSourceID=" & lDataID.ToString
            Dim rs As New QASelect(DB)
            rs.Execute(strSQL, Nothing)
            If rs.HasRecords = True Then
                rs.Read()
                ' Keeps the incoming key before DataID is overwritten with the local one.
                Dim lDataSourceID As Long = lDataID
                lDataID = rs.Value("DataID")
                tbl.SetValue("DataID", lDataID)
                tbl.SetValue("DataSourceID", lDataSourceID)
                DB.dm("Upload: (Edit) DataID: " & lDataID.ToString & " DataSourceID: " & lDataSourceID.ToString, True)
                bAdd = False
            Else
                tbl.SetValue("DataSourceID", lDataID)
                DB.dm("Upload: (Add) DataID: " & lDataID.ToString, True)

            End If
            lStatus = tbl.Save(DB, bAdd, Nothing)
            If lStatus <> 0 Then
                nUpdates += 1
            End If
        Else
            DB.dm("clsQAChar::UploadDATA: QATable.Load failed" & nUpdates.ToString, True)
        End If

        DB.Log("clsQAChar::UploadDATA: " & nUpdates.ToString, True, 1)

        Return nUpdates
L0:
        DB.Log("Error in clsQAChar::UploadData: " & Err.Description, True, 1)
        Return 0

    End Function

    ''' <summary>
    ''' Returns the upper bound, not the element count, so a three-element array gives 2. A Nothing
    ''' array raises inside UBound, and the function returns 0.
    ''' </summary>
    Public Function ArraySize_Integer(ByVal aArray As Int32()) As Integer
        On Error GoTo L0
        ArraySize_Integer = 0
        ArraySize_Integer = UBound(aArray, 1)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Same upper-bound rule as ArraySize_Integer, for Int64 arrays.
    ''' </summary>
    Public Function ArraySize_Long(ByVal aArray As Int64()) As Integer
        On Error GoTo L0
        ArraySize_Long = 0
        ArraySize_Long = UBound(aArray, 1)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Same upper-bound rule as ArraySize_Integer, for String arrays.
    ''' </summary>
    Public Function ArraySize_String(ByVal aArray As String()) As Integer
        On Error GoTo L0
        ArraySize_String = 0
        ArraySize_String = UBound(aArray, 1)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Same upper-bound rule as ArraySize_Integer, for Double arrays.
    ''' </summary>
    Public Function ArraySize_Double(ByVal aArray As Double()) As Integer
        On Error GoTo L0
        ArraySize_Double = 0
        ArraySize_Double = UBound(aArray, 1)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Returns a key made of CHAR plus the ID, for example CHAR7 for ID 7.
    ''' </summary>
    Public Overrides Function Node() As String
        On Error GoTo L0

        Node = "CHAR" & Me.ID.ToString
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Relies on the trace loaders sizing malTraceID one past the last entry, so the upper bound
    ''' equals the number of traces. With no traces loaded it returns 0.
    ''' </summary>
    Public Function GetTraceCount() As Integer
        On Error GoTo L0
        GetTraceCount = 0
        GetTraceCount = ArraySize_Integer(malTraceID)
L0:
    End Function

    ''' <summary>
    ''' Takes a zero-based index into the loaded names. An index out of range, or an unloaded array,
    ''' returns an empty string.
    ''' </summary>
    Public Function GetTraceName(ByVal nIndex As Integer) As String
        On Error GoTo L0
        GetTraceName = ""
        GetTraceName = mastrTrace(nIndex)
L0:
    End Function

    ''' <summary>
    ''' Looks the trace ID up in the loaded arrays and returns its slot. When the ID is absent and
    ''' bAdd is set for a positive ID, the trace is fetched through root and linked through
    ''' AddTraceToChar, and the slot that call returns becomes the result. The arrays are not
    ''' extended here, so the new link shows up in later lookups only after LoadTraceArray runs
    ''' again. Returns 0 when nothing is found or added.
    ''' </summary>
    Public Function GetSlot(ByVal lTraceID As Long, Optional bAdd As Boolean = False) As Integer
        On Error GoTo L0
        GetSlot = 0
        Dim nIndex As Integer
        Dim nTraceCount As Integer

        nTraceCount = ArraySize_Integer(malTraceID)

        ' The loop stops at the trace count, which skips the spare last element.
        For nIndex = 0 To nTraceCount - 1
            If malTraceID(nIndex) = lTraceID Then
                GetSlot = manSlot(nIndex)
                Exit Function
            End If
        Next
        If bAdd = True And lTraceID > 0 Then
            Dim arrTrace As New ArrayList
            Dim trc As QATrace = root.Traces.Populate(lTraceID)
            If trc IsNot Nothing Then
                'Trace not found
                arrTrace.Add(trc)
                GetSlot = AddTraceToChar(arrTrace)
            End If
        End If
L0:
    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Alias for the inherited ID.
    ''' </summary>
    Public Property lCharID As Integer
        Get
            Return ID
        End Get
        Set(value As Integer)
            ID = value
        End Set
    End Property

    ''' <summary>
    ''' Read through Item. The values -1 and -2 act as the FORMULA markers, and a positive value
    ''' smaller than CharID redirects data reads through lPartCharID.
    ''' </summary>
    Public Property lCharDataID As Integer
        Get
            Return Me.Item(STR_FIELD_CharDataID)
        End Get
        Set(value As Integer)
            Me.Item(STR_FIELD_CharDataID) = value
        End Set
    End Property

    Public Property lSourceID As Integer
        Get
            Return ValueInt(STR_FIELD_SourceID, 0)
        End Get
        Set(value As Integer)
            ValueInt(STR_FIELD_SourceID, 0) = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses whose Data rows this characteristic reads: CharDataID when it is positive and
    ''' smaller than CharID, otherwise CharID itself. Example: CharID 50 with CharDataID 12 gives
    ''' 12, while a CharDataID of 0, -1 or 60 gives 50.
    ''' </summary>
    Public ReadOnly Property lPartCharID As Integer
        Get
            Dim lCID As Integer = Me.lCharID
            Dim lPCID As Integer = Me.lCharDataID
            If lPCID > 0 And lPCID < lCID Then
                Return lPCID
            End If
            Return lCID
        End Get
    End Property

    Public Property strCharName As String
        Get
            Return Name
        End Get
        Set(value As String)
            Me.Name = value
        End Set
    End Property

    Public Enum QAChartType
        CHART_UNKNOWN = 0
        CHART_XBARR = 1
        CHART_XBARS = 2
        CHART_X = 3
        CHART_EWMA = 4
        CHART_RUN = 5
        CHART_PARETO = 6
        CHART_MOVINGR = 7
        CHART_MOVINGS = 8
        CHART_MULTIV = 9
        CHART_P = 10
        CHART_U = 11
        CHART_NP = 12
        CHART_C = 13
        CHART_SCATTER = 14
        CHART_CUSUM = 15
        CHART_AUTOCOR = 16
        CHART_BOXWHISKER = 17
        CHART_REPEATABILITY = 18
        CHART_REPRODUCIBILITY = 19
        CHART_BULLSEYE = 20
        CHART_COMPARISON = 21
        CHART_NPP = 22
    End Enum

    Public Property ChartType As QAChartType
        Get
            Return Me.Item(STR_FIELD_CHARTTYPE)
        End Get
        Set(value As QAChartType)
            Me.Item(STR_FIELD_CHARTTYPE) = value
        End Set
    End Property

    Public Property CurveFit As Integer
        Get
            Return Me.Item(STR_FIELD_CURVEFIT)
        End Get
        Set(value As Integer)
            Me.Item(STR_FIELD_CURVEFIT) = value
        End Set
    End Property

    ''' <summary>
    ''' True only for P, U, NP and C charts. For these, PopulateChart appends the sample size to
    ''' each subgroup.
    ''' </summary>
    Public ReadOnly Property bAttributeChart As Boolean
        Get
            Return ChartType = QAChartType.CHART_P Or ChartType = QAChartType.CHART_U Or ChartType = QAChartType.CHART_NP Or ChartType = QAChartType.CHART_C
        End Get
    End Property

    Public Property lODBCImportID As Integer
        Get
            Return mlODBCImportID
        End Get
        Set(value As Integer)
            mlODBCImportID = value
        End Set
    End Property

    Public Property bAutoDrop As Boolean
        Get
            Return mbAutoDrop
        End Get
        Set(value As Boolean)
            mbAutoDrop = value
        End Set
    End Property

    ''' <summary>
    ''' The raw stored flag. PopulateChart tests this one, while trace loading uses bODBCData.
    ''' </summary>
    Private ReadOnly Property ODBCData As Boolean
        Get
            Return mbODBCData
        End Get
    End Property

    ''' <summary>
    ''' True only when the flag is set and an import ID is present.
    ''' </summary>
    Public ReadOnly Property bODBCData As Boolean
        Get
            Return ODBCData And lODBCImportID > 0
        End Get
    End Property

    Public Property nDP As Integer
        Get
            Return mnDP
        End Get
        Set(value As Integer)
            mnDP = value
        End Set
    End Property

    Public Property nSubGroupSize As Integer
        Get
            Return Me.Item(STR_FIELD_SUBGROUPSIZE)
        End Get
        Set(value As Integer)
            Me.Item(STR_FIELD_SUBGROUPSIZE) = value
        End Set
    End Property


    Public Property nMovingSize As Integer
        Get
            Return mnMovingSize
        End Get
        Set(value As Integer)
            mnMovingSize = value
        End Set
    End Property

    Public Property lRunTests As Integer
        Get
            Return mlRunTests
        End Get
        Set(value As Integer)
            mlRunTests = value
        End Set
    End Property


    Public ReadOnly Property strUSL As String
        Get
            On Error GoTo L0
            strUSL = ""
            Dim dUSL As Double = Me.Item(STR_FIELD_USL)
            ' A limit stored as NULLDOUBLE shows as an empty string rather than a number.
            Return IIf(dUSL = NULLDOUBLE, "", dUSL.ToString)
L0:
        End Get
    End Property

    Public Property dUSL As Double
        Get
            Return Me.Item(STR_FIELD_USL)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_USL) = value
        End Set
    End Property

    ''' <summary>
    ''' Shows NULLDOUBLE as blank, as strUSL does. A read error also gives an empty string, because
    ''' the result is set before the read.
    ''' </summary>
    Public ReadOnly Property strLSL As String
        Get
            On Error GoTo L0
            strLSL = ""
            Dim dLSL As Double = Me.Item(STR_FIELD_LSL)
            Return IIf(dLSL = NULLDOUBLE, "", dLSL.ToString)
L0:
        End Get
    End Property

    Public Property dLSL As Double
        Get
            Return Me.Item(STR_FIELD_LSL)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_LSL) = value
        End Set
    End Property

    ' ControlLimits
    Public Property ControlLimits As ControlLimitSource
        Get
            Return mnControlLimits
        End Get
        Set(value As ControlLimitSource)
            mnControlLimits = value
        End Set
    End Property
    Public Property dFixedUCL As Double
        Get
            Return mdFixedUCL
        End Get
        Set(value As Double)
            mdFixedUCL = value
        End Set
    End Property
    Public Property dFixedLCL As Double
        Get
            Return mdFixedLCL
        End Get
        Set(value As Double)
            mdFixedLCL = value
        End Set
    End Property


    Public Property dTarget As Double
        Get
            Return Me.Item(STR_FIELD_TARGET)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_TARGET) = value
        End Set
    End Property
    Public Property lPartID As Integer
        Get
            Return Me.Item(STR_FIELD_PARTID)
        End Get
        Set(value As Integer)
            Me.Item(STR_FIELD_PARTID) = value
        End Set
    End Property

    ''' <summary>
    ''' Holds raw SQL condition text that GetDataSQL appends unchanged.
    ''' </summary>
    Public Property strQuery As String
        Get
            Return Me.Item(STR_FIELD_QUERY)
        End Get
        Set(value As String)
            Me.Item(STR_FIELD_QUERY) = value
        End Set
    End Property
    Public Property nPlotLastType As Integer
        Get
            Return mnPlotLastType
        End Get
        Set(value As Integer)
            mnPlotLastType = value
        End Set
    End Property
    Public Property nPlotLastCount As Integer
        Get
            Return mnPlotLastCount
        End Get
        Set(value As Integer)
            mnPlotLastCount = value
        End Set
    End Property
    Public Property nPlotSubGroups As Integer
        Get
            Return mnPlotSubGroups
        End Get
        Set(value As Integer)
            mnPlotSubGroups = value
        End Set
    End Property

    Public Property dControlLimitOrdinate As Double
        Get
            Return Me.Item(STR_FIELD_ControlLimitOrdinate)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_ControlLimitOrdinate) = value
        End Set
    End Property
    Public Property dWarningLimitOrdinate As Double
        Get
            Return Me.Item(STR_FIELD_WarningLimitOrdinate)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_WarningLimitOrdinate) = value
        End Set
    End Property
    Public Property dUpperBound As Double
        Get
            Return Me.Item(STR_FIELD_UPPERBOUND)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_UPPERBOUND) = value
        End Set
    End Property
    Public Property dLowerBound As Double
        Get
            Return Me.Item(STR_FIELD_LOWERBOUND)
        End Get
        Set(value As Double)
            Me.Item(STR_FIELD_LOWERBOUND) = value
        End Set
    End Property

    ' Options
    Public Property nShowUSL As Integer
        Get
            Return mnShowUSL
        End Get
        Set(value As Integer)
            mnShowUSL = value
        End Set
    End Property
    Public Property nShowLSL As Integer
        Get
            Return mnShowLSL
        End Get
        Set(value As Integer)
            mnShowLSL = value
        End Set
    End Property
    Public Property nShowTarget As Integer
        Get
            Return mnShowTarget
        End Get
        Set(value As Integer)
            mnShowTarget = value
        End Set
    End Property

    Public Property nShowControlLimits As Integer
        Get
            Return mnShowControlLimits
        End Get
        Set(value As Integer)
            mnShowControlLimits = value
        End Set
    End Property

    Public Property PartCharLoader As Integer
        Get
            Return Me.Item(STR_FIELD_PARTCHARLOADER)
        End Get
        Set(value As Integer)
            Me.Item(STR_FIELD_PARTCHARLOADER) = value
        End Set
    End Property

#End Region




#Region "Functions For Populate "

    ''' <summary>
    ''' Queries only when CharDataID equals FORMULA_ANALYSIS. Returns the first AnalysisID linked to
    ''' this CharID, or 0.
    ''' </summary>
    Public Function GetAnalysisID() As Integer
        On Error GoTo L0
        GetAnalysisID = 0
        If Me.lCharDataID = FORMULA_ANALYSIS Then
            Dim strSQL As String = "SELECT AnalysisID FROM AnalysisChars WHERE CharID=" & Me.lCharID.ToString & ";"
            Dim rs As New QASelect(DB)
            rs.Execute(strSQL, Nothing)
            If rs.Read = True Then
                GetAnalysisID = rs.ValueInt32(0)
            End If
        End If
L0:
    End Function

    ''' <summary>
    ''' Queries only when CharDataID equals FORMULA_WORKSET, reading WorksetChars. Returns the first
    ''' WorksetID linked to this CharID, or 0.
    ''' </summary>
    Public Function GetWorksetID() As Integer
        On Error GoTo L0
        GetWorksetID = 0
        If Me.lCharDataID = FORMULA_WORKSET Then
            Dim strSQL As String = "SELECT WorksetID FROM WorksetChars WHERE CharID=" & Me.lCharID.ToString & ";"
            Dim rs As New QASelect(DB)
            rs.Execute(strSQL, Nothing)
            If rs.Read = True Then
                GetWorksetID = rs.ValueInt32(0)
            End If
        End If
L0:
    End Function

    ''' <summary>
    ''' Defaults to =C followed by lPartCharID, for example =C12. The stored Equation replaces it
    ''' when AnalysisChars has a row for this CharID and analysis. An error after the first
    ''' assignment keeps the default.
    ''' </summary>
    Public Function strAnalysisEquation(lAnalysisID As Integer) As String
        On Error GoTo L0
        strAnalysisEquation = "=C" & Me.lPartCharID.ToString

        Dim strSQL As String = "SELECT Equation FROM AnalysisChars WHERE CharID=" & Me.lCharID.ToString & " AND AnalysisID=" & lAnalysisID.ToString
        Dim rs As New QASelect(DB)
        rs.Execute(strSQL, Nothing)
        If rs.Read Then
            strAnalysisEquation = rs.ValueString(0)
        End If
L0:
    End Function

#End Region


#Region "Add Data and Attribute"
    ''' <summary>
    ''' Shortcut with no sample size and item 0, so every call starts a new subgroup.
    ''' </summary>
    Public Function AddData(strValue As String, strDateTime As String, arrTrace As ArrayList) As Boolean
        AddData = AddData(strValue, strDateTime, "", arrTrace, 0)
    End Function

    ''' <summary>
    ''' Return true is a point exists identically to the one added by this frame
    ''' </summary>
    Public Function DuplicateData(strValue As String, strDateTime As String, strSampleSize As String, arrTrace As ArrayList, Optional nSubGroupItem As Integer = 0) As Boolean
        ' Checks for an existing row with the same CharID, time, value and item, using bound
        ' parameters over SqlClient or OleDb depending on the data source. A non-numeric value
        ' returns False at once. A failed connection also returns False.
        On Error GoTo L0
        DuplicateData = False

        Dim bMSSQL As Boolean
        Dim strField As String
        Dim strTable As String
        Dim strSQL As String
        Dim lCharID As Long
        lCharID = Me.lCharID

        If Not IsNumeric(strValue) Then
            Exit Function
        End If

        Dim dValue As Double = CDbl(strValue)
        ' CDate raises on text that is not a date; that case goes to the logged error path and
        ' returns False.
        Dim dteValue As Date = CDate(strDateTime)

        ' Sample size and traces take no part in the match.
        strSQL = "SELECT * FROM Data WHERE CharID=@CharID AND DateTime=@DateTime AND Value=@Value AND SubGroupItem=@SubGroupItem;"

        If (DB.mDataSource = QAConstants.vistaDataSource.vMSSQL Or DB.mDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS) Then
            Dim cnnSql As New SqlClient.SqlConnection
            If DB.OpenDatabase(cnnSql, Nothing) = False Then
                Exit Function
            End If
            Dim cmdSql As New SqlClient.SqlCommand(strSQL, cnnSql)
            cmdSql.Parameters.Add("@CharID", SqlDbType.Int).Value = lCharID
            cmdSql.Parameters.Add("@DateTime", SqlDbType.DateTime).Value = dteValue
            cmdSql.Parameters.Add("@Value", SqlDbType.Float).Value = dValue
            cmdSql.Parameters.Add("@SubGroupItem", SqlDbType.Int).Value = nSubGroupItem
            Dim readerSql As SqlClient.SqlDataReader = cmdSql.ExecuteReader
            DuplicateData = readerSql.HasRows
            readerSql.Close()
            cnnSql.Close()
            cnnSql = Nothing
        Else
            Dim cnnOle As New OleDb.OleDbConnection
            If DB.OpenDatabase(cnnOle, Nothing) = False Then
                Exit Function
            End If
            Dim cmdOle As New OleDb.OleDbCommand(strSQL, cnnOle)
            ' Parameters are added in the same order as the placeholders, because OleDb binds
            ' parameters by position rather than by name.
            cmdOle.Parameters.Add("@CharID", OleDb.OleDbType.Integer).Value = lCharID
            cmdOle.Parameters.Add("@DateTime", OleDb.OleDbType.Date).Value = dteValue
            cmdOle.Parameters.Add("@Value", OleDb.OleDbType.Double).Value = dValue
            cmdOle.Parameters.Add("@SubGroupItem", OleDb.OleDbType.Integer).Value = nSubGroupItem
            Dim readerOle As OleDb.OleDbDataReader = cmdOle.ExecuteReader
            DuplicateData = readerOle.HasRows
            readerOle.Close()
            cnnOle.Close()
            cnnOle = Nothing
        End If

        Exit Function
L0:
        DB.Log("Error in clsQAChar::DuplicateData: " & Err.Description, True, 1)

    End Function

    ''' <summary>
    ''' Inserts one measurement. SQL Server data sources go to AddDataSQL, and all others take the
    ''' OleDb path below. The row is built on an empty schema copy of Data and sent through the
    ''' adapter's INSERT. Its new DataID then starts or joins the subgroup lock, and any traces are
    ''' linked to the characteristic.
    ''' </summary>
    Public Function AddData(strValue As String, strDateTime As String, strSampleSize As String, arrTrace As ArrayList, Optional nSubGroupItem As Integer = 0) As Boolean
        On Error GoTo L0
        AddData = False

        'jump to SQL function if necessary
        If (DB.mDataSource = QAConstants.vistaDataSource.vMSSQL Or DB.mDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS) Then

            Return AddDataSQL(strValue, strDateTime, strSampleSize, arrTrace, nSubGroupItem)

        End If

        Dim bMSSQL As Boolean
        Dim strField As String
        Dim strTable As String
        Dim strSQL As String
        Dim strSQLPart2 As String
        Dim lCharID As Long
        Dim lStatus As Long
        Dim lLock As Integer
        Dim dSampleSize As Double
        Dim lDataID As Long

        ' Without a numeric sample size, the row stores NULLDOUBLE.
        dSampleSize = NULLDOUBLE
        If IsNumeric(strSampleSize) Then
            dSampleSize = CDbl(strSampleSize)
        End If
        lCharID = Me.lCharID
        ' IDs below 1 are refused before any connection is opened.
        If lCharID < 1 Then
            Exit Function
        End If

        If Not IsNumeric(strValue) Then
            Exit Function
        End If

        ' Get the UserID
        Dim lUserID As Long
        lUserID = DB.GetUserID()

        ' add the value
        Dim AdoDBConn As OleDb.OleDbConnection
        Dim AdoDBRS As OleDb.OleDbDataReader
        Dim cmd As OleDb.OleDbCommand
        Dim r As OleDb.OleDbDataAdapter
        Dim idx As Integer
        Dim dr As DataRow

        AdoDBConn = New OleDb.OleDbConnection
        ' A connection failure returns False before anything is written.
        If DB.OpenDatabase(AdoDBConn, Nothing) = False Then
            Exit Function
        End If


        ' This query matches no row, so Fill yields an empty table with Data's columns, ready for
        ' NewRow.
        strSQL = "SELECT * FROM Data WHERE DataID = 0"
        strSQLPart2 = "INSERT INTO [Data]([Value],CharID,[DateTime],UserID,ActiveStatus,SubGroupItem,SubGroupLock,SampleSize"
        ' Each trace adds a TraceIDn and Tracen pair. With two traces the column list ends in ,
        ' TraceID1, Trace1, TraceID2, Trace2) and the VALUES part gets the matching @ names.
        If arrTrace.Count = 0 Then
            strSQLPart2 = strSQLPart2 & ") "
        Else
            For idx = 1 To arrTrace.Count
                strSQLPart2 = strSQLPart2 & ", TraceID" & idx & ", Trace" & idx
            Next
            strSQLPart2 = strSQLPart2 & ") "
        End If
        strSQLPart2 = strSQLPart2 & "VALUES(@Value,@CharID,@DateTime,@UserID,@ActiveStatus,@SubGroupItem,@SubGroupLock,@SampleSize"
        If arrTrace.Count = 0 Then
            strSQLPart2 = strSQLPart2 & ")"
        Else
            For idx = 1 To arrTrace.Count
                strSQLPart2 = strSQLPart2 & ", @TraceID" & idx & ", @Trace" & idx
            Next
            strSQLPart2 = strSQLPart2 & ") "
        End If

        r = New OleDb.OleDbDataAdapter
        r.SelectCommand = New OleDb.OleDbCommand(strSQL, AdoDBConn)
        r.InsertCommand = New OleDb.OleDbCommand(strSQLPart2, AdoDBConn)
        ' create the parameters
        r.InsertCommand.Parameters.Add("@Value", OleDb.OleDbType.Double, 0, "Value")
        ' During Update each parameter takes its value from the DataRow column of the same name.
        ' They are added in placeholder order to suit OleDb's positional binding.
        r.InsertCommand.Parameters.Add("@CharID", OleDb.OleDbType.Integer, 0, "CharID")
        r.InsertCommand.Parameters.Add("@DateTime", OleDb.OleDbType.Date, 0, "DateTime")
        r.InsertCommand.Parameters.Add("@UserID", OleDb.OleDbType.Integer, 0, "UserID")
        r.InsertCommand.Parameters.Add("@ActiveStatus", OleDb.OleDbType.Integer, 0, "ActiveStatus")
        r.InsertCommand.Parameters.Add("@SubGroupItem", OleDb.OleDbType.Integer, 0, "SubGroupItem")
        r.InsertCommand.Parameters.Add("@SubGroupLock", OleDb.OleDbType.Integer, 0, "SubGroupLock")
        r.InsertCommand.Parameters.Add("@SampleSize", OleDb.OleDbType.Integer, 0, "SampleSize")
        For idx = 1 To arrTrace.Count
            r.InsertCommand.Parameters.Add("@TraceID" & idx, OleDb.OleDbType.Integer, 0, "TraceID" & idx)
            r.InsertCommand.Parameters.Add("@Trace" & idx, OleDb.OleDbType.Char, 60, "Trace" & idx)
        Next
        Dim ds As New DataSet
        r.Fill(ds)

        dr = ds.Tables(0).NewRow()
        dr.Item("Value") = CDbl(strValue)
        dr.Item("CharID") = lCharID
        dr.Item("DateTime") = strDateTime
        dr.Item("UserID") = lUserID
        dr.Item("ActiveStatus") = 0
        If Len(nSubGroupItem) > 0 Then
            dr.Item("SubGroupItem") = nSubGroupItem
        Else
            dr.Item("SubGroupItem") = 0
        End If
        ' A temporary lock of -1. UpdateSubGroupLock replaces it once the DataID is known.
        dr.Item("SubgroupLock") = -1
        dr.Item("SampleSize") = dSampleSize
        ' Trace n in the list fills columns TraceIDn and Tracen, so a trace's column follows its
        ' position in arrTrace, not its CharTraces slot.
        For idx = 1 To arrTrace.Count
            dr.Item("TraceID" & idx) = arrTrace(idx - 1).lTraceID
            dr.Item("Trace" & idx) = arrTrace(idx - 1).strCodeName
        Next

        ds.Tables(0).Rows.Add(dr)

        ' Update runs the INSERT for the single added row.
        r.Update(ds)
        ds.AcceptChanges()

        ' Get the DataID
        lLock = DB.GetLastRecord("Data", "DataID", Nothing)
        ' Item 0 opens a subgroup, so its own DataID becomes the lock; later items reuse the lock
        ' left by the last item-0 call on this instance. Example: item 0 saved as DataID 101 sets
        ' the lock to 101, and items 1 and 2 saved as 102 and 103 are stamped 101 as well. The
        ' calls for one subgroup therefore have to go through the same instance, with item 0
        ' first.
        If nSubGroupItem = 0 Then
            mlLockID = lLock
        End If
        ' Lock
        UpdateSubGroupLock(lLock, mlLockID)

        ds = Nothing
        r = Nothing
        AdoDBConn.Close()
        AdoDBConn = Nothing

        ' Traces are linked after the connection is closed; AddTraceToChar opens its own.
        If arrTrace.Count <> 0 Then
            AddTraceToChar(arrTrace)
        End If
        Return True
L0:
        DB.Log("Error in clsQAChar::AddData: " & Err.Description, True, 1)
        If AdoDBConn IsNot Nothing Then AdoDBConn.Close()


    End Function

    ''' <summary>
    ''' SQL function to programmatically add data
    ''' </summary>
    Private Function AddDataSQL(ByVal strValue As String, ByVal strDateTime As String, ByVal strSampleSize As String, ByVal arrTrace As ArrayList, Optional nSubGroupItem As Integer = 0) As Boolean
        ' SqlClient counterpart of the OleDb path in AddData, with GageInfoID added to the INSERT
        ' and set to 0. It follows the same lock rule, reads the new DataID through
        ' GetLastRecordSQL, and links traces through AddTraceToCharSQL before closing its
        ' connection.
        On Error GoTo L0

        AddDataSQL = False

        Dim lStatus As Long
        Dim lDataID As Long
        Dim strSQL As String
        Dim strSQLPart2 As String
        Dim dSampleSize As Double
        Dim idx As Integer
        Dim dr As DataRow
        Dim lCharID As Long
        Dim lUserID As Long


        'assemble data
        lCharID = Me.lCharID

        If lCharID < 1 Then
            Exit Function
        End If

        If Not IsNumeric(strValue) Then
            Exit Function
        End If

        ' Get the UserID
        lUserID = DB.GetUserID()

        dSampleSize = NULLDOUBLE
        If IsNumeric(strSampleSize) Then
            dSampleSize = CDbl(strSampleSize)
        End If

        'adds must be handled through a dataadapter

        'set up a connection
        Dim cnn As New SqlClient.SqlConnection

        If DB.OpenDatabase(cnn, Nothing) = False Then
            Exit Function
        End If

        Dim cmd As SqlClient.SqlCommand
        Dim r As SqlClient.SqlDataAdapter


        strSQL = "SELECT * FROM Data WHERE DataID = 0"
        strSQLPart2 = "INSERT INTO [Data]([Value],CharID,[DateTime],UserID,ActiveStatus,SubGroupItem,SubGroupLock,SampleSize,GageInfoID"
        If arrTrace.Count = 0 Then
            strSQLPart2 = strSQLPart2 & ") "
        Else
            For idx = 1 To arrTrace.Count
                strSQLPart2 = strSQLPart2 & ", TraceID" & idx & ", Trace" & idx
            Next
            strSQLPart2 = strSQLPart2 & ") "
        End If
        strSQLPart2 = strSQLPart2 & "VALUES(@Value,@CharID,@DateTime,@UserID,@ActiveStatus,@SubGroupItem,@SubGroupLock,@SampleSize,@GageInfoID"
        If arrTrace.Count = 0 Then
            strSQLPart2 = strSQLPart2 & ")"
        Else
            For idx = 1 To arrTrace.Count
                strSQLPart2 = strSQLPart2 & ", @TraceID" & idx & ", @Trace" & idx
            Next
            strSQLPart2 = strSQLPart2 & ") "
        End If


        r = New SqlClient.SqlDataAdapter
        r.SelectCommand = New SqlClient.SqlCommand(strSQL, cnn)
        r.InsertCommand = New SqlClient.SqlCommand(strSQLPart2, cnn)

        ' create the parameters
        r.InsertCommand.Parameters.Add("@Value", SqlDbType.Float, 0, "Value")
        r.InsertCommand.Parameters.Add("@CharID", SqlDbType.Int, 0, "CharID")
        r.InsertCommand.Parameters.Add("@DateTime", SqlDbType.DateTime, 0, "DateTime")
        r.InsertCommand.Parameters.Add("@UserID", SqlDbType.Int, 0, "UserID")
        r.InsertCommand.Parameters.Add("@ActiveStatus", SqlDbType.Int, 0, "ActiveStatus")
        r.InsertCommand.Parameters.Add("@SubGroupItem", SqlDbType.Int, 0, "SubGroupItem")
        r.InsertCommand.Parameters.Add("@SubGroupLock", SqlDbType.Int, 0, "SubGroupLock")
        r.InsertCommand.Parameters.Add("@SampleSize", SqlDbType.Int, 0, "SampleSize")
        r.InsertCommand.Parameters.Add("@GageInfoID", SqlDbType.Int, 0, "GageInfoID")

        For idx = 1 To arrTrace.Count
            r.InsertCommand.Parameters.Add("@TraceID" & idx, SqlDbType.Int, 0, "TraceID" & idx)
            r.InsertCommand.Parameters.Add("@Trace" & idx, SqlDbType.NVarChar, 60, "Trace" & idx)
        Next

        Dim ds As New DataSet
        r.Fill(ds)

        dr = ds.Tables(0).NewRow()
        dr.Item("Value") = CDbl(strValue)
        dr.Item("CharID") = lCharID
        dr.Item("DateTime") = strDateTime
        dr.Item("UserID") = lUserID
        dr.Item("ActiveStatus") = 0

        If Len(nSubGroupItem) > 0 Then
            dr.Item("SubGroupItem") = nSubGroupItem
        Else
            dr.Item("SubGroupItem") = 0
        End If

        dr.Item("WriteCount") = 0
        dr.Item("GageInfoID") = 0

        dr.Item("SubgroupLock") = -1
        dr.Item("SampleSize") = dSampleSize
        dr.Item("GageInfoID") = 0

        For idx = 1 To arrTrace.Count
            dr.Item("TraceID" & idx) = arrTrace(idx - 1).lTraceID
            dr.Item("Trace" & idx) = arrTrace(idx - 1).strCodeName
        Next

        ds.Tables(0).Rows.Add(dr)

        r.Update(ds)
        ds.AcceptChanges()

        Dim lLock As Integer

        ' Get the DataID
        lLock = DB.GetLastRecordSQL("Data", "DataID", Nothing)
        ' Same subgroup lock rule as the OleDb path: item 0 takes its own DataID as the lock.
        If nSubGroupItem = 0 Then
            mlLockID = lLock
        End If

        ' Lock
        UpdateSubGroupLock(lLock, mlLockID)

        If arrTrace.Count <> 0 Then
            AddTraceToCharSQL(arrTrace)
        End If

        'clean up
        ds = Nothing
        r = Nothing
        cnn.Close()
        cnn = Nothing

        Return True

L0:
        DB.Log("MIMENO: Error in AddDataSQL: " & Err.Description, True, 1)
        If cnn IsNot Nothing Then cnn.Close()

    End Function

    'Update Row Event
    Private Sub HandleRowUpdated(ByVal sender As Object, ByVal e As OleDb.OleDbRowUpdatedEventArgs)

        Dim lLock As Long
        Dim nCount As Integer

        ' For each inserted row that succeeded, reads the new identity through cmdGetIdentity and
        ' stamps the subgroup lock. The lock is taken from the first such row only while mlLockID
        ' is 0, so every row after it in the same run shares that lock. cmdGetIdentity has to be
        ' ready on an open connection before this runs.
        If e.Status = UpdateStatus.Continue AndAlso e.StatementType = StatementType.Insert Then
            ' Get the DataID
            lLock = Integer.Parse(cmdGetIdentity.ExecuteScalar.ToString)
            ' Lock
            If mlLockID = 0 Then
                mlLockID = lLock
            End If
            UpdateSubGroupLock(lLock, mlLockID)
        End If
    End Sub

    ''' <summary>
    ''' Sets SubgroupLock on one Data row. SQL Server goes through DB.Update and returns its result.
    ''' Otherwise a separate OleDb connection is opened, used and closed. Returns False when that
    ''' connection cannot be opened or an error is raised. Both IDs are numbers, so they are
    ''' concatenated into the SQL without quoting.
    ''' </summary>
    Private Function UpdateSubGroupLock(lDataID As Long, lLockID As Long) As Boolean
        On Error GoTo L0
        UpdateSubGroupLock = False
        Dim strSQL As String
        strSQL = "UPDATE Data Set SubgroupLock=" & lLockID & " WHERE DataID=" & lDataID
        If DB.SQLServer Then Return DB.Update(strSQL)
        Dim AdoDBConn As New OleDb.OleDbConnection
        AdoDBConn.ConnectionString = DB.GetConnectionString(True)
        If DB.OpenDatabase(AdoDBConn, Nothing) Then

            Dim cmd As New OleDb.OleDbCommand
            cmd = New OleDb.OleDbCommand(strSQL, AdoDBConn)
            cmd.ExecuteNonQuery()

            AdoDBConn.Close()
            AdoDBConn = Nothing

            UpdateSubGroupLock = True
        End If
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Links each trace in arrTrace to this characteristic unless a CharTraces row already exists
    ''' for it. A new link takes the next free slot, which is the highest current slot plus one,
    ''' with ActiveStatus 1. Returns the slot of the last link created, or 0 when every trace was
    ''' already linked or an error occurred.
    ''' </summary>
    Private Function AddTraceToChar(arrTrace As ArrayList) As Integer
        On Error GoTo L0
        AddTraceToChar = 0

        Dim idx As Integer
        Dim lTraceID As Long
        Dim nSlot As Integer = 2
        Dim ds As New DataSet
        Dim cmd As OleDb.OleDbCommand
        Dim rs As OleDb.OleDbDataReader
        Dim r As OleDb.OleDbDataAdapter
        Dim AdoDBConn As OleDb.OleDbConnection = Nothing
        Dim cnnSql As SqlClient.SqlConnection = Nothing
        Dim dr As DataRow

        ' SQL Server checks the links over SqlClient; CharTraceRows takes whichever connection is set.
        If DB.SQLServer Then
            cnnSql = New SqlClient.SqlConnection
            If DB.OpenDatabase(cnnSql, Nothing) = False Then Exit Function
        Else
            AdoDBConn = New OleDb.OleDbConnection
            If DB.OpenDatabase(AdoDBConn, Nothing) = False Then
                Exit Function
            End If
        End If


        For idx = 1 To arrTrace.Count

            lTraceID = arrTrace(idx - 1).lTraceID

            ' Check to see if a CharTraces record exists for this char.
            Dim nRows As Integer
            ' CharTraceRows returns a Boolean. Stored as an Integer, True becomes -1 and False
            ' becomes 0, so 0 here means no link exists yet.
            nRows = CharTraceRows(Me.lCharID, arrTrace(idx - 1).lTraceID, AdoDBConn, cnnSql)

            If nRows = 0 Then
                ' The next slot is asked for again for every new link, so inserts in one call get
                ' consecutive slots: 3 and 4 when slots 1 and 2 are already taken.
                nSlot = GetNextCharSlot()

                Dim tbl As New QATable
                tbl.strTable = "CharTraces"
                tbl.strID = "CharTracesID"
                DB.GetFieldsFromTable(tbl, "CharTraces", "CharTracesID")

                tbl.SetValue("CharID", Me.lCharID)
                tbl.SetValue("TraceID", lTraceID)
                tbl.SetValue("Slot", nSlot)
                tbl.SetValue("ActiveStatus", 1)

                DB.Insert("CharTraces", "CharTracesID", tbl.FieldArray, Nothing)
                AddTraceToChar = nSlot
            End If
        Next

        If AdoDBConn IsNot Nothing Then AdoDBConn.Close()
        If cnnSql IsNot Nothing Then cnnSql.Close()
        Exit Function
L0:
        DB.Log("MIMENO: Error in AddTraceToChar: " & Err.Description, True, 1)
        If AdoDBConn IsNot Nothing Then AdoDBConn.Close()
        If cnnSql IsNot Nothing Then cnnSql.Close()

    End Function

    ''' <summary>
    ''' Reads slots highest first, so the first row gives the maximum, and returns that plus one.
    ''' Returns 1 when the characteristic has no traces or the query fails.
    ''' </summary>
    Private Function GetNextCharSlot() As Integer
        On Error GoTo L0
        GetNextCharSlot = 1
        Dim rs As QASelect
        Dim strSQL As String = "SELECT Slot FROM CharTraces WHERE CharID=" & Me.lCharID & " ORDER BY Slot DESC"
        rs = New QASelect(DB)
        rs.Execute(strSQL, Nothing)
        If rs.Read Then
            GetNextCharSlot = rs.Value("Slot") + 1
        End If
        rs.Close()
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' SqlClient version of trace linking. Its connection string is built from DB's server,
    ''' database and SQL login. Unlike AddTraceToChar, a new link takes the trace's 1-based position
    ''' in arrTrace as its slot, so the second trace in the list gets slot 2 whatever slots already
    ''' exist. The same adapter and DataSet are reused for every trace.
    ''' </summary>
    Private Sub AddTraceToCharSQL(arrTrace As ArrayList)
        On Error GoTo L0

        Dim idx As Integer, lTraceID As Long, nSlot As Integer = 2
        Dim ds As New DataSet, bErr As Boolean, lStatus As Long, nUpdates As Integer, cmd As SqlClient.SqlCommand, rs As SqlClient.SqlDataReader
        Dim r As SqlClient.SqlDataAdapter, cnn As SqlClient.SqlConnection, dr As DataRow, strSQL As String, strSQLPart2 As String
        r = New SqlClient.SqlDataAdapter()

        cnn = New SqlClient.SqlConnection
        cnn.ConnectionString = "Data Source=" & DB.msSQLServer & ";" & _
        "Database=" & DB.msSQLDatabase & ";" & _
        "UID=" & DB.strSQLUsername & ";" & _
        "PWD=" & DB.strSQLPassword
        cnn.Open()
        For idx = 1 To arrTrace.Count

            'check if trace exists for that char
            Dim nRows As Integer, lCID As Long, lTID As Long
            lCID = Me.lCharID
            lTID = arrTrace(idx - 1).lTraceID

            Dim cnnOle As OleDb.OleDbConnection = Nothing
            ' CharTraceRows checks the OleDb connection first, so passing Nothing there makes it
            ' use cnn.
            If CharTraceRows(lCID, lTID, cnnOle, cnn) = False Then

                strSQL = "SELECT * FROM CharTraces WHERE CharTracesID = 0"
                strSQLPart2 = "INSERT INTO [CharTraces](CharID, TraceID, Slot, ActiveStatus) "

                strSQLPart2 = strSQLPart2 & "VALUES(@CharID,@TraceID,@Slot,@ActiveStatus) "


                r.SelectCommand = New SqlClient.SqlCommand(strSQL, cnn)
                r.InsertCommand = New SqlClient.SqlCommand(strSQLPart2, cnn)

                r.InsertCommand.Parameters.Add("@CharID", SqlDbType.Int, 0, "CharID")
                r.InsertCommand.Parameters.Add("@TraceID", SqlDbType.Int, 0, "TraceID")
                r.InsertCommand.Parameters.Add("@Slot", SqlDbType.Int, 0, "Slot")
                r.InsertCommand.Parameters.Add("@ActiveStatus", SqlDbType.Int, 0, "ActiveStatus")
                r.Fill(ds)

                dr = ds.Tables(0).NewRow()

                dr.Item("CharID") = Me.lCharID
                dr.Item("TraceID") = arrTrace(idx - 1).lTraceID
                dr.Item("Slot") = idx
                dr.Item("ActiveStatus") = 1

                ds.Tables(0).Rows.Add(dr)
                r.Update(ds)
                ds.AcceptChanges()
            End If

        Next

        cnn.Close()
        Exit Sub
L0:
        DB.Log("MIMENO: Error in AddTraceToCharSQL: " & Err.Description, True, 1)
        If cnn IsNot Nothing Then cnn.Close()

    End Sub

    ''' <summary>
    ''' Reports whether a CharTraces row links the two IDs. It uses the OleDb connection if one is
    ''' given and the SqlClient one otherwise, and returns False when neither is given. The
    ''' connection must already be open. Errors are logged and return False.
    ''' </summary>
    Private Function CharTraceRows(lCID As Long, lTID As Long, Optional ByRef cnnOle As OleDb.OleDbConnection = Nothing, Optional ByRef cnnSql As SqlClient.SqlConnection = Nothing) As Boolean
        On Error GoTo L0
        CharTraceRows = False

        Dim strCharID As String = lCID.ToString
        Dim strTraceID As String = lTID.ToString

        Dim strSQL As String = "SELECT CharTracesID FROM CharTraces WHERE CharID=" & strCharID & " AND TraceID=" & strTraceID

        'depending on the connection, use different objects
        If Not cnnOle Is Nothing Then

            Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(strSQL, cnnOle)
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader

            CharTraceRows = reader.HasRows

            reader.Close()

        ElseIf Not cnnSql Is Nothing Then

            Dim cmdSQL As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, cnnSql)
            Dim reader As SqlClient.SqlDataReader = cmdSQL.ExecuteReader

            CharTraceRows = reader.HasRows

            reader.Close()

        End If

        Exit Function
L0:

        DB.Log("MIMENO: Error in CharTraceRows: " & Err.Description, True, 1)
    End Function


#End Region


#Region "AddChar"

    Friend Function AddCharToDatabase()

        Dim strSQL As String
        Dim strSQLPart2 As String
        Dim strFields As String = ""
        Dim strValues As String = ""

        AddCharToDatabase = False

        ' This query matches no row, which gives an empty table with the schema needed for NewRow.
        strSQL = "SELECT * FROM Characteristic WHERE CharID = 0"

        For Each fld As QAField In mTable.FieldArray
            strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & fld.strField & "]"

            strValues = strValues & IIf(strValues.Length > 0, ",", "") & "@" & fld.strField
        Next
        strSQLPart2 = "INSERT INTO [Characteristic](" & strFields & ") VALUES (" & strValues & ")"

        Dim cnn As OleDb.OleDbConnection
        Dim r As OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim dr As DataRow

        cnn = New OleDb.OleDbConnection
        ' Make sure we have a valid DB connection
        If DB.OpenDatabase(cnn, Nothing) Then

            ' Do the insert
            r = New OleDb.OleDbDataAdapter
            r.SelectCommand = New OleDb.OleDbCommand(strSQL, cnn)
            r.InsertCommand = New OleDb.OleDbCommand(strSQLPart2, cnn)

            ' create the parameters
            For Each fld As QAField In mTable.FieldArray
                ' oleType is the field's OleDb type; the SqlClient path uses sqlType instead.
                r.InsertCommand.Parameters.Add("@" & fld.strField, fld.oleType, fld.nSize, fld.strField)
            Next

            ds = New DataSet
            r.Fill(ds)

            dr = ds.Tables(0).NewRow()
            ' PopulateCharDataRow supplies the values. Of this object's current settings, only the
            ' name, limits and target are carried over.
            PopulateCharDataRow(Me.lPartID, Me, dr)
            ds.Tables(0).Rows.Add(dr)

            r.Update(ds)
            ds.AcceptChanges()
            ds = Nothing
            r = Nothing
            ' Get the CharID
            Me.lCharID = DB.GetLastRecord(STR_TABLE, "CharID", cnn)
            cnn.Close()
            cnn = Nothing

            AddCharToDatabase = True
        End If

    End Function

    ''' <summary>
    ''' SqlClient counterpart that inserts aChar under the given part, binding each field by its
    ''' SqlClient type. The new CharID is read after the connection is closed, through
    ''' GetLastRecordSQL, and written to aChar rather than to Me. Any error returns False.
    ''' </summary>
    Private Function AddCharToDatabaseSQL(ByVal lPartID As Integer, ByVal aChar As QACharacteristic) As Boolean

        On Error GoTo L0
        AddCharToDatabaseSQL = False

        Dim strSQL As String
        Dim strSQLPart2 As String
        Dim strFields As String = ""
        Dim strValues As String = ""

        strSQL = "SELECT * FROM Characteristic WHERE CharID = 0"

        For Each fld As QAField In mTable.FieldArray
            strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & fld.strField & "]"
            strValues = strValues & IIf(strValues.Length > 0, ",", "") & "@" & fld.strField
        Next

        strSQLPart2 = "INSERT INTO [Characteristic](" & strFields & ") VALUES (" & strValues & ")"


        'open a connection
        Dim cnn As New SqlClient.SqlConnection
        If DB.OpenDatabase(cnn, Nothing) = False Then
            Exit Function
        End If

        'create the command and adapter objects
        Dim r As New SqlClient.SqlDataAdapter

        r.SelectCommand = New SqlClient.SqlCommand(strSQL, cnn)
        r.InsertCommand = New SqlClient.SqlCommand(strSQLPart2, cnn)

        ' create the parameters
        For Each fld As QAField In mTable.FieldArray
            r.InsertCommand.Parameters.Add("@" & fld.strField, fld.sqlType, fld.nSize, fld.strField)
        Next

        Dim ds As New DataSet

        r.Fill(ds)

        Dim dr As DataRow

        dr = ds.Tables(0).NewRow()

        PopulateCharDataRow(lPartID, aChar, dr)

        ds.Tables(0).Rows.Add(dr)

        r.Update(ds)
        ds.AcceptChanges()

        ds = Nothing
        r = Nothing


        cnn.Close()
        cnn = Nothing

        aChar.lCharID = DB.GetLastRecordSQL(STR_TABLE, "CharID", Nothing)

        AddCharToDatabaseSQL = True

        Exit Function
L0:
    End Function

    Private Function PopulateCharDataRow(lPartID As Integer, aChar As QACharacteristic, ByRef dr As DataRow) As Boolean
        On Error GoTo L0
        PopulateCharDataRow = False

        ' With nVersion fixed at 44 the attribute and title block further down always runs, so the
        ' target table needs those columns. A missing column raises an error, and the function
        ' returns False.
        Dim nVersion As Integer = 44 ' hard coded version

        ' These values are kept apart from Defaults() and differ from it in places: CurveFit
        ' is 1 here and 0 there, AutoDrop 0 and 1, RunTests 0 and 255, ShowSymbols 0 and 1.
        ' Target also comes from aChar here instead of NULLDOUBLE. Changing one list does not
        ' change the other.
        dr("CharName") = aChar.strCharName
        dr(STR_FIELD_PARTID) = lPartID
        dr(STR_FIELD_CharDataID) = 0
        dr("ODBCImportID") = 0
        dr("ActiveStatus") = 0
        dr(STR_FIELD_QUERY) = ""
        dr("DataCols") = ""
        dr("TraceCols") = ""
        dr(STR_FIELD_USL) = aChar.dUSL
        dr(STR_FIELD_LSL) = aChar.dLSL
        dr(STR_FIELD_CHARTTYPE) = QAChartType.CHART_X
        dr("SubgroupSize") = 1
        dr(STR_FIELD_CURVEFIT) = 1
        dr("ValidateUpper") = NULLDOUBLE
        dr("ValidateLower") = NULLDOUBLE
        dr("ValidateRatio") = NULLDOUBLE
        dr("Highlight") = 1
        dr("IsRainbow") = 0
        dr("DecimalPlaces") = 3
        dr("ControlLimits") = 0
        dr("AutoDrop") = 0
        dr("UCL") = NULLDOUBLE
        dr("LCL") = NULLDOUBLE
        dr("SampleSize") = 100
        dr("SampleSizeConstant") = 0
        dr("DefaultCount") = 0
        dr("HistoCells") = 8
        dr(STR_FIELD_WarningLimitOrdinate) = 2.0
        dr(STR_FIELD_ControlLimitOrdinate) = 3.0
        dr(STR_FIELD_TARGET) = aChar.dTarget
        dr("HistogramColor") = -1
        dr("CurveColor") = &HFFFFFF
        dr("AlertDefinitionID") = 0
        dr("Font") = "Arial"
        dr("FontSize") = 8
        dr("FontColor") = 0
        dr("XAxisTraceID") = 0
        dr("UserRunTestACount") = 0
        dr("UserRunTestBCount") = 0
        dr("UserRunTestCCount") = 0
        dr("UserRunTestDCount") = 0
        dr("UserRunTestECount") = 0
        dr("UserRunTestFCount") = 0
        dr("UserRunTestGCount") = 0
        dr("UserRunTestHCount") = 0
        dr("UserRunTestASigma") = 0
        dr("UserRunTestESigma") = 0
        dr("UserRunTestFSigma") = 0
        dr("UserRunTestGSigma") = 0
        dr("UserRunTestHSigma") = 0
        dr("UserRunTestEOutOf") = 0
        dr("UserRunTestFOutOf") = 0
        dr("UserRunTests") = 0
        dr("RunTests") = 0
        dr("AcknowledgeDate") = CDate("1/1/1970")
        dr(STR_FIELD_UPPERBOUND) = NULLDOUBLE
        dr(STR_FIELD_LOWERBOUND) = NULLDOUBLE
        dr("MovingSize") = 2
        dr("ShowSubgroupNote") = 0
        dr("ShowHistogram") = 0
        dr("UpperAxis") = NULLDOUBLE
        dr("LowerAxis") = NULLDOUBLE
        dr("HistogramUpper") = NULLDOUBLE
        dr("HistogramLower") = NULLDOUBLE
        dr("HistogramCells") = 0
        dr("GroupFrom") = 0
        dr("GroupTo") = 0
        dr("GroupTraceID") = -1
        dr("SpecMarkers") = 0
        dr("GrandTarget") = 0
        dr("QPulseID") = 0
        dr("QDataSource") = 0
        dr("QResponseDays") = 0
        dr("QCostSource") = 0
        dr("QNest") = 0
        dr("ValidateSampleSize") = 0
        dr("ValidateEntry") = 1
        dr("ShowUSL") = 0
        dr("ShowLSL") = 0
        dr("ShowTarget") = 0
        dr("ShowControlChart") = -1
        dr("ShowMR") = 0
        dr("ShowTarget") = 0
        dr("PlotLastType") = 0
        dr("PlotLastCount") = 0
        dr("PlotSubGroups") = 0
        dr("PlotLast") = 0
        dr("BackgroundColor") = 8454143
        dr("DisplayColor") = &HFFFFFF
        dr("GridColor") = &HFFFFFF
        dr("Batch") = 0
        dr("BatchSize") = 0
        dr("BatchType") = 0
        dr("XAxisLabel") = 0
        dr("ForceSGSize") = 0
        dr("ShowSymbols") = 0
        dr("ODBCData") = 0
        dr("LastEdit") = "API"
        dr("LastEditDate") = Now
        If nVersion > 43 Then
            dr("QModule") = 0
            dr("AttributeRecords") = 0
            dr("AttributeDateType") = 0
            dr("AttributeGroup") = ""
            dr("AttributeGroupAKA") = ""
            dr("AttributeField") = ""
            dr("AttributeFieldAKA") = ""
            dr("AttributeValue") = ""
            dr("Title") = ""
            dr("SubTitle") = ""
            dr("TitleFont") = ""
            dr("SubTitleFont") = ""
            dr("TitleColor") = 0
            dr("SubTitleColor") = 0
        End If

        Return True
L0:
    End Function

#End Region

#Region "Defaults"

    ''' <summary>
    ''' Resets the field values held in mTable only; nothing is written to the database here. It
    ''' also sets fields that PopulateCharDataRow leaves unset, such as FontStyle, Version and
    ''' PartCharLoader.
    ''' </summary>
    Sub Defaults()
        ' Caution: do not make calls to DB->Defaults_SQL from this function
        mTable.SetValue("CharName", "")
        mTable.SetValue(STR_FIELD_PARTID, 0)
        mTable.SetValue(STR_FIELD_CharDataID, 0)
        mTable.SetValue("ODBCImportID", 0)
        mTable.SetValue("ActiveStatus", 0)
        mTable.SetValue(STR_FIELD_QUERY, "")
        mTable.SetValue("DataCols", "")
        mTable.SetValue("TraceCols", "")
        mTable.SetValue(STR_FIELD_USL, NULLDOUBLE)
        mTable.SetValue(STR_FIELD_LSL, NULLDOUBLE)
        ' 3 is QAChartType.CHART_X, the same chart type PopulateCharDataRow writes.
        mTable.SetValue(STR_FIELD_CHARTTYPE, 3)
        mTable.SetValue("SubgroupSize", 1)
        mTable.SetValue(STR_FIELD_CURVEFIT, 0)
        mTable.SetValue("ValidateUpper", NULLDOUBLE)
        mTable.SetValue("ValidateLower", NULLDOUBLE)
        mTable.SetValue("ValidateRatio", NULLDOUBLE)
        mTable.SetValue("Highlight", 1)
        mTable.SetValue("IsRainbow", 0)
        mTable.SetValue("DecimalPlaces", 3)
        mTable.SetValue("ControlLimits", 0)
        mTable.SetValue("AutoDrop", 1)
        mTable.SetValue("UCL", NULLDOUBLE)
        mTable.SetValue("LCL", NULLDOUBLE)
        mTable.SetValue("SampleSize", 100)
        mTable.SetValue("SampleSizeConstant", 0)
        mTable.SetValue("DefaultCount", 0)
        mTable.SetValue("HistoCells", 8)
        mTable.SetValue(STR_FIELD_WarningLimitOrdinate, 2.0)
        mTable.SetValue(STR_FIELD_ControlLimitOrdinate, 3.0)
        mTable.SetValue(STR_FIELD_TARGET, NULLDOUBLE)
        mTable.SetValue("HistogramColor", -1)
        mTable.SetValue("CurveColor", &HFFFFFF)
        mTable.SetValue("AlertDefinitionID", 0)
        mTable.SetValue("Font", "Arial")
        mTable.SetValue("FontSize", 8)
        mTable.SetValue("FontStyle", "")
        mTable.SetValue("FontColor", 0)
        mTable.SetValue("XAxisTraceID", 0)
        mTable.SetValue("UserRunTestACount", 0)
        mTable.SetValue("UserRunTestBCount", 0)
        mTable.SetValue("UserRunTestCCount", 0)
        mTable.SetValue("UserRunTestDCount", 0)
        mTable.SetValue("UserRunTestECount", 0)
        mTable.SetValue("UserRunTestFCount", 0)
        mTable.SetValue("UserRunTestGCount", 0)
        mTable.SetValue("UserRunTestHCount", 0)
        mTable.SetValue("UserRunTestASigma", 0)
        mTable.SetValue("UserRunTestESigma", 0)
        mTable.SetValue("UserRunTestFSigma", 0)
        mTable.SetValue("UserRunTestGSigma", 0)
        mTable.SetValue("UserRunTestHSigma", 0)
        mTable.SetValue("UserRunTestEOutOf", 0)
        mTable.SetValue("UserRunTestFOutOf", 0)
        mTable.SetValue("UserRunTests", 0)
        mTable.SetValue("RunTests", 255)
        mTable.SetValue("AcknowledgeDate", CDate("1/1/1970"))
        mTable.SetValue(STR_FIELD_UPPERBOUND, NULLDOUBLE)
        mTable.SetValue(STR_FIELD_LOWERBOUND, NULLDOUBLE)
        mTable.SetValue("MovingSize", 2)
        mTable.SetValue("ShowSubgroupNote", 0)
        mTable.SetValue("ShowHistogram", 0)
        mTable.SetValue("UpperAxis", NULLDOUBLE)
        mTable.SetValue("LowerAxis", NULLDOUBLE)
        mTable.SetValue("HistogramUpper", NULLDOUBLE)
        mTable.SetValue("HistogramLower", NULLDOUBLE)
        mTable.SetValue("HistogramCells", 0)
        mTable.SetValue("GroupFrom", 0)
        mTable.SetValue("GroupTo", 0)
        mTable.SetValue("GroupTraceID", -1)
        mTable.SetValue("SpecMarkers", 0)
        mTable.SetValue("GrandTarget", 0)
        mTable.SetValue("QPulseID", 0)
        mTable.SetValue("QDataSource", 0)
        mTable.SetValue("QResponseDays", 0)
        mTable.SetValue("QCostSource", 0)
        mTable.SetValue("QNest", 0)
        mTable.SetValue("ValidateSampleSize", 0)
        mTable.SetValue("ValidateEntry", 1)
        mTable.SetValue("ShowUSL", 0)
        mTable.SetValue("ShowLSL", 0)
        mTable.SetValue("ShowTarget", 0)
        mTable.SetValue("ShowControlChart", -1)
        mTable.SetValue("ShowMR", 0)
        mTable.SetValue("ShowTarget", 0)
        mTable.SetValue("PlotLastType", 0)
        mTable.SetValue("PlotLastCount", 0)
        mTable.SetValue("PlotSubGroups", 0)
        mTable.SetValue("PlotLast", 0)
        mTable.SetValue("BackgroundColor", 8454143)
        mTable.SetValue("DisplayColor", &HFFFFFF)
        mTable.SetValue("GridColor", &HFFFFFF)
        mTable.SetValue("Batch", 0)
        mTable.SetValue("BatchSize", 0)
        mTable.SetValue("BatchType", 0)
        mTable.SetValue("XAxisLabel", 0)
        mTable.SetValue("ForceSGSize", 0)
        mTable.SetValue("ShowSymbols", 1)
        mTable.SetValue("ODBCData", 0)
        mTable.SetValue("LastEdit", "API")
        mTable.SetValue("LastEditDate", Now)

        mTable.SetValue("QModule", 0)
        mTable.SetValue("AttributeRecords", 0)
        mTable.SetValue("AttributeDateType", 0)
        mTable.SetValue("AttributeGroup", "")
        mTable.SetValue("AttributeGroupAKA", "")
        mTable.SetValue("AttributeField", "")
        mTable.SetValue("AttributeFieldAKA", "")
        mTable.SetValue("AttributeValue", "")

        mTable.SetValue("Title", "")
        mTable.SetValue("SubTitle", "")
        mTable.SetValue("TitleFont", "")
        mTable.SetValue("SubTitleFont", "")
        mTable.SetValue("TitleColor", 0)
        mTable.SetValue("SubTitleColor", 0)
        mTable.SetValue("DataPrefix", "")
        mTable.SetValue("Note", "")
        mTable.SetValue("Image", "")
        mTable.SetValue("TitleType", 3)
        mTable.SetValue("SortField1", 0)
        mTable.SetValue("SortField2", 0)
        mTable.SetValue("SortField3", 0)
        mTable.SetValue("ShowAC", 0)
        mTable.SetValue("ShowCA", 0)
        mTable.SetValue("ODBCRegionID", 0)
        mTable.SetValue("Version", 51)
        mTable.SetValue("RefreshInterval", 1)

        mTable.SetValue(STR_FIELD_PARTCHARLOADER, 0)

        'Caution, it is risky to call DB.Defaults_*SQL from an API instance of DATA
    End Sub

#End Region

#Region "Populate chart data from API"


    ''' <summary>
    ''' Builds a chart from the stored data and settings and returns its drawing XML as text. It
    ''' also hands the draw list and statistics documents back through the ByRef arguments. A
    ''' characteristic flagged for ODBC data, a failed Recalculate, or any raised error returns a
    ''' string that starts with Error instead.
    ''' </summary>
    Public Function PopulateChart(ByRef xDrawList As XDocument, ByRef xStatList As XDocument) As String
        On Error GoTo L0
        If ODBCData = True Then
            Return "Error: External Data Sources (ODBC) not supported"
        End If
        Dim cht As New QAChart.Chart
        Dim nRegions As Integer = RegionCount()
        ' Fills the data rows that the loop below reads.
        Data.PopulateQAS()

        ' One chart region is created per stored region, so each row's nRegion can index
        ' cht.Regions directly.
        For index As Integer = 0 To nRegions - 1
            cht.AddRegion()
        Next

        ' CharType
        cht.CT = Me.ChartType

        ' CurveFit
        Select Case Me.CurveFit
            ' CurveFit values other than linear and polynomial draw no curve.
            Case QAConstants.FitType.ftLinear
                cht.AO.eCurveType = QAChart.CurveType.ctLinear
            Case QAConstants.FitType.ftPoly
                cht.AO.eCurveType = QAChart.CurveType.ctPolynomial
            Case Else
                cht.AO.eCurveType = QAChart.CurveType.ctNone
        End Select


        ' USL/LSL
        cht.AO.dUSL = dUSL
        cht.AO.dLSL = dLSL

        ' Target
        cht.AO.dTarget = dTarget

        ' Control Limits
        Select Case Me.ControlLimits
            Case ControlLimitSource.ControlLimitSourceCalculated
                cht.AO.ControlLimits = QAChart.ControlLimitSource.ControlLimitSourceCalculated
            ' Fixed limits are passed to the chart as its Region source, together with the fixed
            ' UCL and LCL set just below.
            Case ControlLimitSource.ControlLimitSourceFixed ' FIXED
                cht.AO.ControlLimits = QAChart.ControlLimitSource.ControlLimitSourceRegion
            Case Else
                cht.AO.ControlLimits = QAChart.ControlLimitSource.ControlLimitSourceCalculated
        End Select
        cht.AO.dFixedUCL = dFixedUCL
        cht.AO.dFixedLCL = dFixedLCL

        ' Options
        cht.Options.bShowUSL = nShowUSL = 1
        cht.Options.bShowLSL = nShowLSL = 1
        cht.Options.bShowTarget = nShowTarget = 1
        cht.Options.ColorBackground = Me.ColorBackground
        cht.Options.ColorHistogram = Me.ColorHistogram

        Dim qData As QAData = Me.Data
        ' Do...Loop Until runs the body before testing GetNextRow, so the current row is always
        ' plotted, and each test moves on to the next row.
        Do
            Dim nDataValues As Integer = qData.nValueCount
            Dim dteDate As DateTime = qData.DateTime
            Dim lDataID As Integer = qData.ID
            Dim strAC As String = qData.strAC
            Dim strCA As String = qData.strCA
            Dim i As Integer
            Dim sg As QAChart.Subgroup
            Dim nRegion As Integer = qData.nRegion

            ' nRegion must be below RegionCount, because only that many chart regions exist.
            sg = cht.Regions(nRegion).AddSubgroup
            sg.dteDate = dteDate
            sg.ID = lDataID
            sg.strAC = strAC
            sg.strCA = strCA

            For i = 0 To nDataValues - 1
                Dim dValue As Double = qData(i)
                Dim itm As QAChart.Item = sg.AddItem
                itm.Value = dValue
                itm.ID = lDataID
                itm.Date = dteDate
            Next

            ' Attribute charts carry the sample size as one more item after the measured values:
            ' with a value of 3 and a sample size of 50, the subgroup holds 3 and then 50. A
            ' sample size of 0 or less adds nothing.
            If (Me.bAttributeChart = True And qData.nSampleSize > 0) Then
                sg.AddItem().Value = qData.nSampleSize
            End If
        Loop Until Not qData.GetNextRow

        If Not cht.Recalculate() Then Return "Error in Recalculate"

        ' DrawList is character data that is used to draw the chart
        xDrawList = cht.GetXML()

        xStatList = cht.GetStatList()


        ' The caller gets the same draw list twice, as the returned string and in xDrawList.
        Return xDrawList.ToString
L0:
        Return "Error: " & Err.Description
    End Function


#End Region


End Class
