' Wraps one database row in a QATable, so that each typed property reads and writes a named field
' through the default Value indexer. BuildTable fills the field list from the table schema, and
' Load and Save move the row to and from the store through the clsDBSupport held in DB. QAOdbc is
' one row of ODBCImports: ImportData runs the row's stored query against an external connection,
' adds each new reading to a part characteristic, records refresh dates and saves the row.
' QAOdbcCollection runs SELECTs against ODBCImports and builds one QAOdbc per returned row,
' passing itself as parent so each object can reach the root database and DB. A QAOdbc must take
' its parent's DB before Init calls BuildTable, so the constructor sets DB first.
Imports System.Threading
Imports System.Data.OleDb
''' <summary>
''' Base for row objects: a subclass sets mstrTable, mstrFieldID and mstrFieldName and then calls
''' BuildTable, after which every named accessor resolves through the single QATable held in mData.
''' </summary>
Public Class QAObject
    Private mData As New QATable
    ''' <summary>
    ''' Set by the owner through DB; Save, SetField, UniqueName, PopulateDataset and the error
    ''' logging all use it, so it must be assigned before any of them runs.
    ''' </summary>
    Private mDB As clsDBSupport
    Friend mstrTable As String
    Friend mstrFieldID As String
    Friend mstrFieldName As String
    ''' <summary>
    ''' Overridable hook; the base version returns an empty string.
    ''' </summary>
    Public Overridable Function Node() As String
        Return ""
    End Function
    Friend ReadOnly Property mTable() As QATable
        Get
            Return mData
        End Get
    End Property
    Friend Property DB() As clsDBSupport
        Get
            Return mDB
        End Get
        Set(ByVal value As clsDBSupport)
            mDB = value
        End Set
    End Property
    Public Overridable Property ID() As Long
        Get
            ' The field name comes from mstrFieldID, so ID only works after a subclass has set
            ' that name and built the table.
            Return Me(mstrFieldID)
        End Get
        Set(ByVal Value As Long)
            Me(mstrFieldID) = Value
        End Set
    End Property
    Public Overridable Property Name() As String
        Get
            ' Concatenating with an empty string makes an unset value come back as "" instead of
            ' Nothing.
            Return "" & Me(mstrFieldName)
        End Get
        Set(ByVal Value As String)
            Me(mstrFieldName) = Value
        End Set
    End Property
    Public Overridable Property LastEdit() As String
        Get
            Return "" & Me("LastEdit")
        End Get
        Set(ByVal Value As String)
            Me("LastEdit") = Value
        End Set
    End Property
    Public Overridable Property LastEditDate() As Date
        Get
            Return Me("LastEditDate")
        End Get
        Set(ByVal Value As Date)
            Me("LastEditDate") = Value
        End Set
    End Property
    ''' <summary>
    ''' Me("Field") reads and writes straight through to the QATable; every typed property in this
    ''' class and its subclasses goes through here.
    ''' </summary>
    Default Public Property Value(ByVal strField As String) As Object
        Get
            Return mTable.GetValue(strField)
        End Get
        Set(ByVal Value As Object)
            mTable.SetValue(strField, Value)
        End Set
    End Property
    ''' <summary>
    ''' Same as the default indexer, exposed under an explicit name.
    ''' </summary>
    Public Property Item(ByVal strField As String) As Object
        Get
            Return Value(strField)
        End Get
        Set(ByVal Value As Object)
            Me.Value(strField) = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns nDefault unless the stored value's string form parses as a 32-bit integer; e.g. "42"
    ''' gives 42, while "4.2" or "" gives the default. An error raised on the way jumps to the
    ''' label, which returns whatever nVal holds at that point.
    ''' </summary>
    Public Property ValueInt(ByVal strField As String, Optional ByVal nDefault As Integer = 0) As Integer
        Get
            ' on value error use default value
            On Error GoTo ValueIntExit


            Dim nVal As Integer = nDefault
            Dim o As Object
            o = mTable.GetValue(strField)
            ' The parsed number from TryParse is thrown away; the call only decides whether
            ' Convert.ToInt32 runs.
            If Int32.TryParse(CStr(o), 0) Then
                nVal = Convert.ToInt32(o)
            End If

ValueIntExit:
            Return nVal
        End Get
        Set(ByVal Value As Integer)
            mTable.SetValue(strField, Value)
        End Set
    End Property
    Public Property ValueBoolean(ByVal strField As String, Optional ByVal bDefault As Boolean = False) As Boolean
        Get
            ' on value error use default value
            On Error GoTo ValueBoolExit


            Dim bVal As Boolean = bDefault
            Dim o As Object
            o = mTable.GetValue(strField)
            ' Only a value whose variant type is Boolean counts, so a stored 1 or the string
            ' "True" returns bDefault; bFSWDelete checks ValueInt as well for this reason.
            If VarType(o) = VariantType.Boolean Then
                bVal = Convert.ToBoolean(o)
            End If
ValueBoolExit:
            Return bVal
        End Get
        Set(ByVal Value As Boolean)
            mTable.SetValue(strField, Value)
        End Set
    End Property
    Public Property ValueDate(ByVal strField As String) As Date
        Get
            ' on value error use default value
            On Error GoTo ValueDateExit


            ' The fallback is the current time, so an unset or non-date field reads as now.
            Dim dtVal As Date = DateTime.Now
            Dim o As Object
            o = mTable.GetValue(strField)
            If IsDate(o) Then
                dtVal = Convert.ToDateTime(o)
            End If
ValueDateExit:
            Return dtVal
        End Get
        Set(ByVal Value As Date)
            mTable.SetValue(strField, Value)
        End Set
    End Property
    ''' <summary>
    ''' FieldCount and FieldName follow FieldArray order, so FieldName(i) for i from 0 to
    ''' FieldCount()-1 lists the columns that BuildTable found.
    ''' </summary>
    Public Function FieldCount() As Integer
        Return mTable.FieldArray.Count
    End Function
    Public Function FieldName(ByVal nIndex As Integer) As String
        Return mTable.FieldArray(nIndex).strField
    End Function
    ''' <summary>
    ''' Returns QATable.Load's result; if it raises an error, the handler returns False.
    ''' </summary>
    Friend Overridable Function Load(ByRef reader As QASelect) As Boolean
        ' on load error abort
        On Error GoTo LoadExit

        Return mTable.Load(reader)
LoadExit:
        Return False
    End Function
    Friend Overridable Function Load(ByRef dt As DataTable, ByRef dr As DataRow) As Boolean
        ' on load error abort
        On Error GoTo LoadExit

        Return mTable.Load(dt, dr)
LoadExit:
        Return False
    End Function
    ''' <summary>
    ''' Returns QATable.Save's integer, or logs the error and returns 0, so callers treat 0 as
    ''' failure. bAddNew is passed through unchanged, and the collection's Add passes True for a new
    ''' row.
    ''' </summary>
    Public Function Save(Optional ByVal bAddNew As Boolean = False) As Integer
        ' on save error abort
        On Error GoTo SaveExit

        Return mTable.Save(mDB, bAddNew)
SaveExit:
        mDB.Log("MIMENO::clsQAObject::Save(): " & Err.Description)
        Return 0
    End Function
    ''' <summary>
    ''' Same as Save, except that strError goes ByRef to QATable.Save for it to fill.
    ''' </summary>
    Public Function SaveWithError(Optional ByVal bAddNew As Boolean = False, Optional ByRef strError As String = Nothing) As Integer
        ' on save error abort
        On Error GoTo SaveExit

        Return mTable.Save(mDB, bAddNew, strError)
SaveExit:
        mDB.Log("MIMENO::clsQAObject::SaveWithError(): " & Err.Description)
        Return 0

    End Function
    ''' <summary>
    ''' Copies the table and key names into the QATable and asks DB to load the field list from the
    ''' table schema; mstrTable, mstrFieldID and DB must all be set first. On an error it logs and
    ''' leaves the table without fields.
    ''' </summary>
    Friend Overridable Sub BuildTable()
        ' on table build error abort
        On Error GoTo BuildTableExit

        mTable.strTable = mstrTable
        mTable.strID = mstrFieldID
        DB.GetFieldsFromTable(mTable, mstrTable, mstrFieldID)
        Exit Sub
BuildTableExit:
        mDB.Log("MIMENO::clsQAObject::BuildTable(): " & Err.Description)
    End Sub
    Friend Function UniqueName(ByVal strName As String) As Boolean
        ' Returns the negation of mDB.UniqueName's result for this table's name column.
        Return Not mDB.UniqueName(mstrTable, mstrFieldName, strName)
    End Function
    ''' <summary>
    ''' Writes one integer column of the current row straight to the database, leaving the in-memory
    ''' value and the other columns alone. It returns False without writing when the field is not in
    ''' the table or the row ID is below 1, that is, for a row not yet saved. A throwaway QATable
    ''' holding one QAField ensures that mDB.Update sees only that column; any exception returns
    ''' False.
    ''' </summary>
    Protected Function SetField(ByVal strField As String, ByVal nValue As Integer) As Boolean
        Dim bValue As Boolean = False

        If mTable.FieldExists(strField) Then
            Dim lID As Long = mTable.GetValue(mstrFieldID)
            If lID >= 1 Then
                Try
                    Dim f As New QAField(strField, SqlDbType.Int, 0, Nothing, False)
                    f.bIdentifier = False
                    f.strField = strField
                    f.oleType = System.Data.OleDb.OleDbType.Integer
                    f.sqlType = SqlDbType.Int
                    f.nSize = 255
                    f.Value = nValue
                    Dim tmpTable As New QATable
                    tmpTable.strTable = mstrTable
                    tmpTable.strID = mstrFieldID
                    tmpTable.FieldArray.Clear()
                    tmpTable.FieldArray.Add(f)
                    bValue = mDB.Update(mstrTable, mstrFieldID, tmpTable.FieldArray, lID)
                Catch ex As Exception
                    bValue = False
                End Try
            End If
        End If
        Return bValue
    End Function
    ''' <summary>
    ''' Runs strSQL through a QASelect and passes ds along; returns True unless an error is raised,
    ''' in which case it logs and returns False.
    ''' </summary>
    Public Function PopulateDataset(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        On Error GoTo PopulateDataSetExit

        Dim sel As New QASelect(mDB)
        sel.Execute(strSQL, ds)
        Return True
PopulateDataSetExit:
        mDB.Log(("MIMENO::clsQAObject::PopulateDataSet(): " & Err.Description), True)
        Return False
    End Function
    ''' <summary>
    ''' A nonzero nInterval wins and gives now plus that many seconds (an Interval of 300 at
    ''' 10:00:00 gives 10:05:00). Otherwise a non-empty schedule is parsed by GetNextScheduleDate,
    ''' and when neither is set the result is now.
    ''' </summary>
    Friend Function GetNextRefreshDate(ByVal nInterval As Integer, ByVal strSchedule As String) As Date
        Dim dtNextRefresh As Date
        Dim dtNow As Date = DateTime.Now
        If nInterval <> 0 Then
            dtNextRefresh = DateAdd(DateInterval.Second, nInterval, dtNow)
        Else
            If Len(strSchedule) > 0 Then
                dtNextRefresh = GetNextScheduleDate(strSchedule)
            Else
                dtNextRefresh = dtNow
            End If
        End If
        Return dtNextRefresh
    End Function
    ''' <summary>
    ''' Takes the hour from the text before the first colon and the minute from the text up to the
    ''' next space, so "9:30 am, monday, friday" gives hour 9 and minute 30. Text without " am," is
    ''' treated as PM, so hours below 12 get 12 added, and 12 am becomes 0. A parse error jumps to
    ''' the exit label, which returns an unset Date.
    ''' </summary>
    Private Function GetNextScheduleDate(ByVal strSchedule As String) As Date
        On Error GoTo GetNextScheduleDateExit

        Dim strTime As String
        Dim strHour As String
        Dim strMin As String

        Dim dtNextRefresh As Date
        Dim nColon As Integer
        nColon = InStr(1, strSchedule, ":")
        strHour = Left(strSchedule, nColon - 1)
        Dim nSpace As Integer = InStr(nColon + 1, strSchedule, " ")
        strMin = Mid(strSchedule, nColon + 1, nSpace - nColon - 1)

        Dim nPM As Integer = IIf(InStr(1, LCase(strSchedule), " am,") > 0, 0, 1)


        Dim nHour As Integer = Integer.Parse(strHour)
        If nPM = 0 And nHour = 12 Then nHour = 0
        If nPM = 1 And nHour < 12 Then nHour = nHour + 12

        Dim nMin As Integer = Integer.Parse(strMin)

        Dim nSec As Integer = 0

        Dim dtNow As Date = DateTime.Now
        Dim dow As DayOfWeek = dtNow.DayOfWeek
        Dim nHourNow As Integer = DatePart(DateInterval.Hour, dtNow)
        Dim nMinNow As Integer = DatePart(DateInterval.Minute, dtNow)
        Dim nSecNow As Integer = 0

        ' The current and target moments are both expressed as offsets from the start of the week
        ' (days equal to the DayOfWeek value, Sunday 0, plus hours and minutes, with seconds set
        ' to 0), so subtracting them gives the wait.
        Dim tsNow As New TimeSpan(dow, nHourNow, nMinNow, nSecNow)
        Dim tsNext As TimeSpan = tsNow - tsNow
        Dim nSeconds As Double

        ' First pass, from today through Saturday: the first scheduled day whose time is still
        ' ahead wins. Example: at Wednesday 10:00 with "9:30 am, monday, friday", Wednesday is
        ' skipped, and Friday gives 5d 9:30 minus 3d 10:00, which is 1d 23:30 ahead.
        For d As DayOfWeek = dow To System.DayOfWeek.Saturday
            If DayScheduled(d, strSchedule) Then
                tsNext = New TimeSpan(d, nHour, nMin, nSec) - tsNow
                If tsNext.TotalSeconds > 0 Then
                    ' Adds the wait to now, passes the text through ModifyRegionalDate, and
                    ' converts it back with CDate.
                    strTime = DateAdd(DateInterval.Second, tsNext.TotalSeconds, dtNow)
                    strTime = mDB.ModifyRegionalDate(strTime)
                    Return CDate(strTime)
                End If
            End If
        Next

        ' Second pass wraps into next week by adding a full week minus the current offset; it
        ' includes today, for when today's time has already passed. Example: at Friday 10:00 with
        ' Monday 9:30, the result is 1d 9:30 + (7d - 5d 10:00) = 2d 23:30, which lands on Monday
        ' 9:30.
        Dim tsWeek As New TimeSpan(7, 0, 0, 0)
        For d As DayOfWeek = System.DayOfWeek.Sunday To dow

            If DayScheduled(d, strSchedule) Then
                tsNext = New TimeSpan(d, nHour, nMin, nSec) + (tsWeek - tsNow)

                strTime = DateAdd(DateInterval.Second, tsNext.TotalSeconds, dtNow)
                strTime = mDB.ModifyRegionalDate(strTime)
                Return CDate(strTime)
            End If
        Next

        strTime = DateAdd(4, 5, tsNow).ToString
        strTime = mDB.ModifyRegionalDate(strTime)
        Return CDate(strTime)

GetNextScheduleDateExit:
        Return dtNextRefresh

    End Function
    ''' <summary>
    ''' Matches the English day name as a case-insensitive substring; e.g. "Monday, Friday" is true
    ''' only for Monday and Friday.
    ''' </summary>
    Private Function DayScheduled(ByVal dow As DayOfWeek, ByVal strSchedule As String) As Boolean
        If dow = DayOfWeek.Monday And InStr(1, LCase(strSchedule), "monday") > 0 Then
            Return True
        ElseIf dow = DayOfWeek.Tuesday And InStr(1, LCase(strSchedule), "tuesday") > 0 Then
            Return True
        ElseIf dow = DayOfWeek.Wednesday And InStr(1, LCase(strSchedule), "wednesday") > 0 Then
            Return True
        ElseIf dow = DayOfWeek.Thursday And InStr(1, LCase(strSchedule), "thursday") > 0 Then
            Return True
        ElseIf dow = DayOfWeek.Friday And InStr(1, LCase(strSchedule), "friday") > 0 Then
            Return True
        ElseIf dow = DayOfWeek.Saturday And InStr(1, LCase(strSchedule), "saturday") > 0 Then
            Return True
        ElseIf dow = DayOfWeek.Sunday And InStr(1, LCase(strSchedule), "sunday") > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes the row's fields into a writer the caller owns and returns that same writer, without
    ''' opening or closing any element.
    ''' </summary>
    Public Function getXML(ByVal writer As Xml.XmlWriter) As Xml.XmlWriter
        mTable.Serialize(writer)
        Return writer
    End Function
    ''' <summary>
    ''' Serialises the fields into a StringBuilder as a document whose root element is named after
    ''' mstrTable, then parses the text back to return that root as an XmlElement. The Flush is
    ''' needed, or buffered output would be missing from the builder.
    ''' </summary>
    Public Overridable Function getXML() As Xml.XmlElement
        Dim settings As New Xml.XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ChrW(9)
        settings.OmitXmlDeclaration = False
        Dim builder As New Text.StringBuilder
        Dim xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(builder, settings)
        xmlWriter.WriteStartDocument()
        xmlWriter.WriteStartElement(mstrTable)
        mTable.Serialize(xmlWriter)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndDocument()
        xmlWriter.Flush()

        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.LoadXml(builder.ToString())
        Return xmlDoc.DocumentElement
    End Function
    ''' <summary>
    ''' For each known field, looks for a child element with the same name and assigns its text as a
    ''' string. Elements for unknown fields are ignored, and missing elements leave the field as it
    ''' was; any error returns False.
    ''' </summary>
    Public Overridable Function setXML(ByVal xmlEl As Xml.XmlElement) As Boolean
        ' on load XML error abort
        On Error GoTo LoadXMLExit

        For Each f As QAField In mTable.FieldArray
            Dim strField As String = f.strField
            Dim xn As Xml.XmlNode = xmlEl.SelectSingleNode(strField)
            If xn IsNot Nothing Then Me(strField) = xn.InnerText
        Next

        Return True
LoadXMLExit:
        Return False
    End Function

End Class

''' <summary>
''' One ODBCImports row: its settings describe an external query, and ImportNewData and ImportData
''' copy new readings from that query into a part characteristic.
''' </summary>
Public Class QAOdbc
    Inherits QAObject
    ''' <summary>
    ''' Gives access to root (parts, logging, regional dates) and to DB; the constructor sets it,
    ''' and the collection's Add sets it again.
    ''' </summary>
    Friend mParent As QAOdbcCollection
    ''' <summary>
    ''' Holds the one-shot timer armed by ImportNewData; OnImportNow disposes it when it fires.
    ''' </summary>
    Private mTimer As Threading.Timer

    Const STR_FIELD_AUTOIMPORT As String = "AutoImport"
    Const STR_FIELD_CONNSTRING As String = "ConnString"
    Const STR_FIELD_QUERY As String = "Query"
    Const STR_FIELD_FSWPATH As String = "FSWPath"
    Const STR_FIELD_FSWDELETE As String = "FSWDelete"
    Const STR_FIELD_INTERVAL As String = "Interval"
    Const STR_FIELD_SCHEDULE As String = "Schedule"

    ''' <summary>
    ''' DB must come from the parent before Init, because BuildTable reads the schema through it.
    ''' </summary>
    Public Sub New(ByVal cParent As QAOdbcCollection)
        mParent = cParent
        DB = mParent.DB
        Init()
    End Sub
    Private Sub Init()
        ' BuildTable Fields
        mstrTable = "ODBCImports"
        mstrFieldID = "ODBCImportID"
        mstrFieldName = "ImportName"

        BuildTable()
    End Sub
    Private Sub Log(ByVal strEvent As String, ByVal nDebug As Integer)
        ' Forwards to the root's Log, passing True and the given debug level.
        mParent.root.Log(strEvent, True, nDebug)
    End Sub
    Friend Property Parent() As QAOdbcCollection
        Get
            Return mParent
        End Get
        Set(ByVal value As QAOdbcCollection)
            mParent = value
        End Set
    End Property
    Public Property lOdbcID() As Integer
        Get
            ' Narrows the Long ID to Integer.
            lOdbcID = Me.ID
        End Get
        Set(ByVal Value As Integer)
            Me.ID = Value
        End Set
    End Property
    Public Property strOdbcName() As String
        Get
            strOdbcName = Name
        End Get
        Set(ByVal Value As String)
            Name = Value
        End Set
    End Property
    Public Property FSWPath() As String
        Get
            Return "" & Me(STR_FIELD_FSWPATH)
        End Get
        Set(ByVal value As String)
            Me(STR_FIELD_FSWPATH) = value
        End Set
    End Property
    ''' <summary>
    ''' A stored integer 1 or Boolean True reads as True.
    ''' </summary>
    Public Property bFSWDelete() As Boolean
        Get
            Dim bValue As Boolean
            ' Both checks run because the column may hold either type: ValueInt rejects a
            ' Boolean's "True" text, and ValueBoolean rejects an integer 1.
            If ValueInt(STR_FIELD_FSWDELETE) = 1 Or ValueBoolean(STR_FIELD_FSWDELETE) Then
                bValue = True
            Else
                bValue = False
            End If
            Return bValue
        End Get
        Set(ByVal value As Boolean)
            Me(STR_FIELD_FSWDELETE) = value
        End Set
    End Property
    Public Property ConnString() As String
        Get
            Return "" & Me(STR_FIELD_CONNSTRING)
        End Get
        Set(ByVal value As String)
            Me(STR_FIELD_CONNSTRING) = value
        End Set
    End Property
    Public Property Query() As String
        Get
            Return "" & Me(STR_FIELD_QUERY)
        End Get
        Set(ByVal value As String)
            Me(STR_FIELD_QUERY) = value
        End Set
    End Property
    Public Property Interval() As Integer
        Get
            Return Me(STR_FIELD_INTERVAL)
        End Get
        Set(ByVal value As Integer)
            Me(STR_FIELD_INTERVAL) = value
        End Set
    End Property
    Public Property Schedule() As String
        Get
            Return Me(STR_FIELD_SCHEDULE)
        End Get
        Set(ByVal value As String)
            Me(STR_FIELD_SCHEDULE) = value
        End Set
    End Property
    Public Property AutoImport() As Boolean
        Get
            ' Goes through ValueBoolean, so any stored value that is not Boolean reads as False.
            Return Me.ValueBoolean(STR_FIELD_AUTOIMPORT)
        End Get
        Set(ByVal value As Boolean)
            Me(STR_FIELD_AUTOIMPORT) = value
        End Set
    End Property
    ''' <summary>
    ''' Looks up the characteristic linked to this import by ODBCImportID and writes its PartID and
    ''' CharID into the ByRef arguments; only the first matching row is read. If no row matches, the
    ''' arguments keep their incoming values, and ImportData passes 0, which it then rejects. True
    ''' only means the query ran without error.
    ''' </summary>
    Private Function GetPartIDCharID(ByRef lPartID As Integer, ByRef lCharID As Integer) As Boolean
        On Error GoTo GetPartIDCharIDExit

        Dim lID As Long
        lID = Me.ID
        Dim strSql As String = "SELECT PartID, CharID FROM Characteristic WHERE ODBCImportID=" & lID.ToString

        Dim sel As New QASelect(DB)
        sel.Execute(strSql)
        If sel.Read Then
            lPartID = sel.ValueInt32(0)
            lCharID = sel.ValueInt32(1)
        End If
        sel.Close()
        Return True
GetPartIDCharIDExit:
        Return False
    End Function
    ''' <summary>
    ''' Runs ImportData now and, once it has finished, arms a one-shot timer that runs it again
    ''' 10000 ms later on a thread-pool thread. The second run only takes rows newer than the
    ''' LastImportDate saved by the first. It returns -1 only if an error occurs here; otherwise it
    ''' returns ImportData's result.
    ''' </summary>
    Public Function ImportNewData() As Integer
        On Error GoTo ImportNewDataExit

        Dim nResult As Integer = 0
        ' start trigger thread so that import occurs from the stack top
        Dim lWait As Integer = 10000
        Dim tcb As New TimerCallback(AddressOf OnImportNow)
        nResult = ImportData()
        ' A due time of lWait and a period of 0 make the callback fire once.
        mTimer = New Threading.Timer(tcb, ID, lWait, 0)
        Return nResult
ImportNewDataExit:
        Return -1

    End Function
    ''' <summary>
    ''' Runs on a thread-pool thread: it disposes the timer first so it cannot fire again, then
    ''' imports, and it logs errors instead of letting them escape the callback.
    ''' </summary>
    Private Sub OnImportNow(ByVal state As Object)
        On Error GoTo OnImportExit

        mTimer.Dispose()
        ImportData()
        Exit Sub
OnImportExit:
        DB.Log("clsQAOdbc::OnImportNow Error" & Err.Description)
    End Sub
    ''' <summary>
    ''' Returns the number of readings taken, or a negative code when a precondition fails: -1
    ''' lookup failed, -2 last import date not set, -3 no part, -4 no characteristic, -5 and -6 part
    ''' or characteristic could not be populated. An error during the import logs and returns 0, the
    ''' same as a run that found nothing new.
    ''' </summary>
    Private Function ImportData() As Integer
        On Error GoTo ImportDataExit

        Dim lPartID As Integer = 0
        Dim lCharID As Integer = 0

        If GetPartIDCharID(lPartID, lCharID) = False Then
            DB.Log("clsQAOdbc::ImportData: GetPartIDCharID failed")
            Return -1
        End If
        ' get relevant import information
        Dim strConnString As String = Me.ConnString
        Dim strQuery As String = Me.Query
        ' LastImportDate is the cutoff: only rows with a later timestamp are taken, and it moves
        ' forward only after a run that imported something.
        Dim dtLastImportDate As Date = Me("LastImportDate")
        Dim dtLastImport As Date = dtLastImportDate

        ' if import date not set, don't allow import
        If IsNothing(dtLastImportDate) Then
            DB.Log("clsQAOdbc::ImportData: " & strOdbcName & " LastImportDate not set")
            Return -2
        End If

        ' if part not found, quit
        If (lPartID <= 0) Then
            DB.Log("clsQAOdbc::ImportData: " & strOdbcName & " Part Not Found")
            Return -3
        End If

        ' if char not found, quit
        If (lCharID <= 0) Then
            DB.Log("clsQAOdbc::ImportData: " & strOdbcName & " Char Not Found")
            Return -4
        End If

        ' get part and characteristic
        Dim cPart As QAPart = mParent.root.Parts.Populate(lPartID)
        If IsNothing(cPart) Then Return -5
        Dim cs As QACharacteristic = cPart.Characteristics.Populate(lCharID)
        If IsNothing(cs) Then Return -6

        ' open datasource
        Dim DBSource As New clsDBSupport(mParent.root)
        DBSource.nDataSource = 0
        DBSource.strExternalConnString = strConnString

        Dim sel As New QASelect(DBSource)
        sel.Execute(strQuery)

        Dim strIdentifierField As String = Me("IdentifierField")
        Dim strDateField As String = Me("DateField")
        Dim strDataField1 As String = Me("DataField1")
        Dim strTimeField As String = Me("TimeField")
        Dim strDataField2 As String = Me("DataField2")
        Dim strSampleSizeField As String = Me("SampleSizeField")
        Dim nNewGroups As Integer = ValueInt("NewGroups")
        Dim strTraceCols As String = Me("TraceCols")

        ' Column names configured on this row are mapped to positions in the result; an index
        ' below 0 means that column is absent and its value is skipped for every row.
        Dim nIdentifierCol As Integer = sel.FieldIndex(strIdentifierField)
        Dim nDateCol As Integer = sel.FieldIndex(strDateField)
        Dim nData1Col As Integer = sel.FieldIndex(strDataField1)
        Dim nTimeCol As Integer = sel.FieldIndex(strTimeField)
        Dim nData2Col As Integer = sel.FieldIndex(strDataField2)
        ' DataField1 and DataField2 bound an inclusive range of result columns, and each column in
        ' it is a separate reading, with i as its position from 0. E.g. positions 3 and 5 give
        ' three readings per row, at i = 0, 1 and 2. If DataField2's index is lower than
        ' DataField1's, no reading is taken from any row.
        Dim nDataCol As Integer = nData1Col
        Dim nSampleSizeCol As Integer = sel.FieldIndex(strSampleSizeField)

        Dim arrTrace As New ArrayList
        Dim lImports As Integer = 0

        While (sel.Read)
            arrTrace.Clear()
            Dim dt As Date = Date.MinValue
            Dim dValue1 As Double = NULLDOUBLE
            Dim dValue2 As Double = NULLDOUBLE
            Dim strIdentifier As String
            If nIdentifierCol >= 0 Then strIdentifier = sel.Value(nIdentifierCol)
            If nDateCol >= 0 Then dt = sel.ValueDateTime(nDateCol)
            ' A separate time column replaces the time part of the date column's value, so a date
            ' and a time stored in two columns make one timestamp.
            If nTimeCol >= 0 Then
                Dim time As Date = Date.MinValue
                time = sel.ValueDateTime(nTimeCol)
                dt = dt.Date + time.TimeOfDay
            End If
            ' dValue2 holds the sample size and goes with every reading of the row.
            If nSampleSizeCol >= 0 Then dValue2 = sel.ValueDouble(nSampleSizeCol)

            Dim i As Integer = 0
            While (nDataCol <= nData2Col)
                If nDataCol >= 0 Then dValue1 = sel.ValueDouble(nDataCol)
                ' A reading is taken only when its value differs from NULLDOUBLE and its timestamp
                ' is later than dtLastImportDate.
                If (dValue1 <> NULLDOUBLE And Not IsNothing(dt) And dt > dtLastImportDate) Then
                    ' Trace values are read once per row, on the first column of the range;
                    ' readings from later columns reuse the same arrTrace.
                    If (nDataCol = nData1Col) Then GetImportTraceValues(strTraceCols, sel, arrTrace, cs)
                    ' A reading the characteristic already holds is not added again, but it still
                    ' counts toward lImports and still moves dtLastImport.
                    If Not cs.DuplicateData(dValue1.ToString, dt.ToString, dValue2.ToString, arrTrace, i) Then
                        cs.AddData(dValue1.ToString, dt.ToString, dValue2.ToString, arrTrace, i)
                    End If
                    lImports = lImports + 1
                    ' dtLastImport ends as the timestamp of the last accepted reading in read
                    ' order, so the query's row order decides the next cutoff.
                    dtLastImport = dt
                End If
                nDataCol = nDataCol + 1
                i = i + 1
            End While
            nDataCol = nData1Col
            i = 0
        End While

        sel.Close()

        ' save characteristic data and last import date
        Dim dtNow As DateTime = DateTime.Now
        ' LastRefresh and NextRefresh change on every run that reaches this point, even when
        ' nothing was imported. LastImportDate and NewGroups change only when readings were taken,
        ' with NewGroups increased by lImports. Each date goes through the root's
        ' ModifyRegionalDate as text and is parsed back.
        Dim strDate As String = dtNow.ToString
        strDate = mParent.root.ModifyRegionalDate(strDate)
        ValueDate("LastRefresh") = Date.Parse(strDate)
        Me("NextRefresh") = GetNextRefreshDate(Interval, Schedule)
        If lImports > 0 Then
            strDate = dtLastImport.ToString
            strDate = mParent.root.ModifyRegionalDate(strDate)
            ValueDate("LastImportDate") = Date.Parse(strDate)
            Me("NewGroups") = nNewGroups + lImports
        End If

        ' Every field change above reaches the database only through this Save.
        Dim bSaved As Boolean = Save() <> 0

        Return lImports
ImportDataExit:
        DB.Log("clsQAOdbc::ImportData Error" & Err.Description)
        Return 0
    End Function
    ''' <summary>
    ''' Splits the comma list, trims each name, and for each name that is a result column adds a
    ''' clsDataTrace with its trace ID and this row's value. Each entry is added only when the
    ''' characteristic returns a slot of 0 or more for that ID. E.g. "Lot,Shift," yields Lot and
    ''' Shift. An error ends the scan and keeps the entries already added.
    ''' </summary>
    Private Sub GetImportTraceValues(ByVal strTraceFields As String, ByVal qas As QASelect, ByVal arrTrace As ArrayList, ByVal cs As QACharacteristic)
        On Error GoTo GetTraceValuesExit

        ' The last character is always dropped, so the list is expected to end with a separator;
        ' for an empty string Left raises an error, which the handler turns into no traces.
        strTraceFields = Left(strTraceFields, Len(strTraceFields) - 1)

        Dim arrTraceField() As String = strTraceFields.Split(","c)
        Dim nTraceID As Integer = 0
        Dim nTraceCol As Integer = 0
        Dim strTraceName As String = ""
        Dim strTraceValue As String = ""

        For Each strTraceName In arrTraceField
            strTraceName = strTraceName.Trim()
            If (Len(strTraceName) > 0) Then nTraceCol = qas.FieldIndex(strTraceName) Else nTraceCol = -1
            If (nTraceCol >= 0) Then
                strTraceValue = qas.Value(nTraceCol)
                nTraceID = DB.GetTraceIDFromName(strTraceName)
                If (cs.GetSlot(nTraceID, False) >= 0) Then arrTrace.Add(New clsDataTrace(nTraceID, strTraceValue))
            End If
        Next
GetTraceValuesExit:

    End Sub
End Class

''' <summary>
''' Typed list of QAOdbc rows; each populate method clears it first, so it holds only the latest
''' query's rows.
''' </summary>
Public Class QAOdbcCollection
    Inherits CollectionBase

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
    ''' Read through root, so root must be set before any populate method or Add runs.
    ''' </summary>
    Friend ReadOnly Property DB() As clsDBSupport
        Get
            DB = root.DB
        End Get
    End Property

    Const STR_TABLE As String = "ODBCImports"
    Const STR_FIELD_ID As String = "ODBCImportID"
    Const STR_FIELD_NAME As String = "ImportName"

    Const STR_SQLALL As String = _
            "SELECT * FROM [ODBCImports];"

    Default Public ReadOnly Property Item(ByVal index As Integer) As QAOdbc
        Get
            ' Casts from the untyped base list; an index out of range raises from the list.
            Return CType(List(index), QAOdbc)
        End Get
    End Property

    Friend Sub AddToCollection(ByVal obj As QAOdbc)
        List.Add(obj)
    End Sub
    ''' <summary>
    ''' Links the object to this collection, inserts it as a new row through Save(True), then adds
    ''' it to the list whatever Save returned.
    ''' </summary>
    Public Sub Add(ByVal obj As QAOdbc)
        obj.Parent = Me
        obj.Save(True)
        AddToCollection(obj)
    End Sub
    ''' <summary>
    ''' An lID of 0 or below loads every import, and a positive ID loads at most that one row.
    ''' Returns PopulateODBCs's success flag, not whether a row was found.
    ''' </summary>
    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean
        Me.Clear()

        Dim strSQL As String
        strSQL = "SELECT * FROM ODBCImports" & IIf(lID > 0, " WHERE ODBCImportID=" & lID.ToString & ";", ";")
        Return PopulateODBCs(strSQL)
    End Function
    Public Function Populate(ByVal strName As String) As QAOdbc
        ' if populating by identifier and the calling function doesn't
        ' handle the error, the entire program may fail
        ' any calls to populate the cChar must have error checking
        On Error GoTo PopulateIdentifierExit

        Dim cODBC As QAOdbc = Nothing

        Me.Clear()
        ' Quotes are doubled so that a name containing an apostrophe stays inside the SQL literal.
        ' The result is the first matching row, or Nothing when no row matches or an error occurs.
        Dim strSql As String = "SELECT * FROM ODBCImports WHERE ImportName='" & Replace(strName, "'", "''") & "';"
        If PopulateODBCs(strSql) And Count > 0 Then cODBC = List(0)
PopulateIdentifierExit:

        Return cODBC
    End Function
    Public Function PopulateSQL(ByVal strSQL As String) As Boolean

        Me.Clear()
        Return PopulateODBCs(strSQL)
    End Function
    ''' <summary>
    ''' Fills the caller's DataSet and names it after the database, leaving the collection cleared
    ''' and empty. On an error it logs and returns Nothing.
    ''' </summary>
    Public Function PopulateDataset(ByVal strSQL As String, ByRef ds As DataSet) As DataSet
        On Error GoTo PopulateDatasetExit

        Me.Clear()
        ds.DataSetName = root.Sundry.DatabaseName
        PopulateODBCs(strSQL, ds)
        Return ds

PopulateDatasetExit:
        DB.dm("clsQAOdbcCollection::PopulateDataset::Error: " & Err.Description, True)
    End Function
    ''' <summary>
    ''' With a DataSet, the select fills it and the reader is closed without building objects.
    ''' Otherwise each row read becomes a QAOdbc, which builds its schema and then loads the
    ''' reader's current row. Errors log and return False, keeping any objects already added.
    ''' </summary>
    Private Function PopulateODBCs(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        On Error GoTo PopulateODBCsExit

        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, ds)
        If ds IsNot Nothing Then
            sel.Close()
            Return True
        End If

        While sel.Read
            Dim odbc As New QAOdbc(Me)
            odbc.Load(sel)
            AddToCollection(odbc)
            odbc = Nothing
        End While
        sel.Close()
        Return True

PopulateODBCsExit:
        DB.dm("clsQAOdbcCollection::PopulateODBCs::Error: " & Err.Description, True)
        Return False
    End Function
End Class
