' Acts as the root of the data layer: it owns one clsDBSupport, creates every entity collection
' and sets itself as their root, passing the clsDBSupport straight to Sundry and the event
' collection. The connection properties read and write through to that clsDBSupport. Either
' bAutoConnect or a later GetDatabaseFromConfig call loads the settings from configuration. The
' remaining methods build upload queries and flag updates, fill DataSets through QASelect, and
' pass logging, date wrapping and node-string parsing on to the shared object or to regular
' expressions.
Imports System.Data.OleDb
Imports System.Text

Public Class clsQADatabase
    Private mDB As clsDBSupport
    Friend ReadOnly Property DB() As clsDBSupport
        Get
            DB = mDB
        End Get
    End Property
    '----------------------------------------------------------------------- Init
    Public Sub New(Optional bAutoConnect As Boolean = False)
        ' The clsDBSupport is created first because Sundry takes it in its constructor and the
        ' event collection is given it below.
        mDB = New clsDBSupport(Me)
        mSundry = New Sundry(mDB)

        mPrivs = New QAPrivCollection
        mPrivs.root = Me

        mUsers = New QAUserCollection
        mUsers.root = Me

        mParts = New QAPartCollection
        mParts.root = Me

        mWorksets = New QAWorksetCollection
        mWorksets.root = Me

        mAnalysis = New QAAnalysisCollection
        mAnalysis.root = Me
        mTraces = New QATraceCollection
        mTraces.root = Me
        mGages = New QAGageCollection
        mGages.root = Me
        mODBCs = New QAOdbcCollection
        mODBCs.root = Me
        mTasks = New QATaskCollection
        mTasks.root = Me
        mEvents = New EventCollection
        mEvents.DB = mDB
        mEmails = New QAEmailCollection
        mEmails.root = Me

        ' Without bAutoConnect, the settings stay as clsDBSupport created them until the caller
        ' sets the properties below or calls GetDatabaseFromConfig.
        If bAutoConnect Then
            GetDatabaseFromConfig()
        End If
    End Sub
    '----------------------------------------------------------------- Properties
    ' Public Read/Write
    Private mUsers As QAUserCollection
    Public ReadOnly Property Users() As QAUserCollection
        Get
            Users = mUsers
        End Get
    End Property

    Private mPrivs As QAPrivCollection
    Public ReadOnly Property Privileges() As QAPrivCollection
        Get
            Privileges = mPrivs
        End Get
    End Property

    Private mODBCs As QAOdbcCollection
    Public ReadOnly Property ODBCs() As QAOdbcCollection
        Get
            ODBCs = mODBCs
        End Get
    End Property

    Private mParts As QAPartCollection
    Public ReadOnly Property Parts() As QAPartCollection
        Get
            Parts = mParts
        End Get
    End Property

    Private mWorksets As QAWorksetCollection
    Public ReadOnly Property Worksets() As QAWorksetCollection
        Get
            Worksets = mWorksets
        End Get
    End Property

    Private mAnalysis As QAAnalysisCollection
    Public ReadOnly Property Analysis() As QAAnalysisCollection
        Get
            Analysis = mAnalysis
        End Get
    End Property

    Private mTraces As QATraceCollection
    Public ReadOnly Property Traces() As QATraceCollection
        Get
            Traces = mTraces
        End Get
    End Property

    Private mGages As QAGageCollection
    Public ReadOnly Property Gages() As QAGageCollection
        Get
            Gages = mGages
        End Get
    End Property

    Private mTasks As QATaskCollection
    Public ReadOnly Property Tasks() As QATaskCollection
        Get
            Tasks = mTasks
        End Get
    End Property

    Private mEvents As EventCollection
    Public ReadOnly Property Events() As EventCollection
        Get
            Events = mEvents
        End Get
    End Property

    Private mEmails As QAEmailCollection
    Public ReadOnly Property Emails() As QAEmailCollection
        Get
            Emails = mEmails
        End Get
    End Property

    Private mSundry As Sundry
    Public ReadOnly Property Sundry() As Sundry
        Get
            ' Every read calls Populate again before returning the object, so the reads in nDebug,
            ' GetDataUpload and PopulateDataset each trigger it.
            mSundry.Populate()
            Sundry = mSundry
        End Get
    End Property
    '---------------------------------------------------------------- Subroutines
    Public Function GetDBText() As String
        Dim strOut As String = ""
        ' Access shows the database file, and any other source shows the server and database
        ' names, each on its own line.
        If nDataSource = vistaDataSource.vMSAccess Then
            strOut += "MDB: " + strAccessDatabase + vbCrLf
        Else
            strOut += "SQLServer: " + strSQLServer + vbCrLf
            strOut += "SQLDatabase: " + strSQLDatabase + vbCrLf
        End If
        Return strOut
    End Function
    '--------------------------------------------------------------- Connectivity
    Public Function SQLServer() As Boolean
        Return mDB.SQLServer()
    End Function
    Public Function GetPassword() As Boolean
        ' True only on SQL Server when neither auto-login nor Windows authentication is set.
        Return SQLServer() And Not mDB.bSQLAutoLogin And Not mDB.bSQLWindowsAuthentication
    End Function
    Public Property nDataSource() As Integer
        Get
            nDataSource = mDB.nDataSource
        End Get
        Set(ByVal Value As Integer)
            mDB.nDataSource = Value
        End Set
    End Property

    Public Property strAccessDatabase() As String
        Get
            strAccessDatabase = mDB.strAccessDatabase
        End Get
        Set(ByVal Value As String)
            mDB.strAccessDatabase = Value
        End Set
    End Property

    Public Property strSQLServer() As String
        Get
            strSQLServer = mDB.strSQLServer
        End Get
        Set(ByVal Value As String)
            mDB.strSQLServer = Value
        End Set
    End Property

    Public Property strSQLUsername() As String
        Get
            strSQLUsername = mDB.strSQLUsername
        End Get
        Set(ByVal Value As String)
            mDB.strSQLUsername = Value
        End Set
    End Property

    Public Property strSQLPassword() As String
        Get
            strSQLPassword = mDB.strSQLPassword
        End Get
        Set(ByVal Value As String)
            mDB.strSQLPassword = Value
        End Set
    End Property

    Public Property strSQLDatabase() As String
        Get
            strSQLDatabase = mDB.strSQLDatabase
        End Get
        Set(ByVal Value As String)
            mDB.strSQLDatabase = Value
        End Set
    End Property

    Public Property bSQLWindowsAuthentication() As Boolean
        Get
            bSQLWindowsAuthentication = mDB.bSQLWindowsAuthentication
        End Get
        Set(ByVal Value As Boolean)
            mDB.bSQLWindowsAuthentication = Value
        End Set
    End Property

    Public Property bSQLAutoLogin() As Boolean
        Get
            bSQLAutoLogin = mDB.bSQLAutoLogin
        End Get
        Set(ByVal Value As Boolean)
            mDB.bSQLAutoLogin = Value
        End Set
    End Property

    Public Function GetDatabaseFromConfig() As Boolean
        On Error GoTo EH
        ' This wrapper and the ones below turn any exception into their default result: False, or
        ' an empty string for the connection string.
        GetDatabaseFromConfig = False

        Return mDB.GetDatabaseSettings
EH:
    End Function
    Public Function GetConnectionString() As String
        On Error GoTo EH
        GetConnectionString = ""

        Return mDB.GetConnectionString(True)
EH:
    End Function
    Public Function CheckDatabaseConnection2() As Boolean
        On Error GoTo EH
        CheckDatabaseConnection2 = False

        Return mDB.CheckDatabaseConnection()
EH:
    End Function
    Public Function CheckDatabaseConnection(Optional ByRef strError As String = Nothing) As Boolean
        On Error GoTo EH
        CheckDatabaseConnection = False

        Return mDB.CheckDatabaseConnection(strError)
EH:
    End Function
    '-------------------------------------------------------------------- Import
    Public Function ImportPCDMIS(strFile As String) As Boolean
        On Error GoTo EH
        ImportPCDMIS = False

        Dim cPCDMIS As New clsPCDMIS
        cPCDMIS.DB = mDB
        ' Passing Me makes the import use this object's Parts and Traces collections and its
        ' connection, rather than a newly built database object.
        Return cPCDMIS.Import(strFile, Me)
EH:
    End Function
    Public Function GetCharUpload(ByRef ds As System.Data.DataSet) As System.Data.DataSet
        On Error GoTo EH
        ' On an exception, the handler logs through dm and the function returns Nothing;
        ' GetDataUpload does the same.
        GetCharUpload = Nothing

        Dim strSQL As String
        strSQL = "SELECT [Characteristic].*, [Part].[PartName] "
        strSQL = strSQL & "FROM [Characteristic] INNER JOIN [Part] ON [Characteristic].[PartID] = [Part].[PartID] "
        ' Selects only characteristics not yet uploaded whose part is marked for upload.
        ' MarkCharUpload flags that same set with -1, so it has to run after this read or the rows
        ' are gone before they are fetched.
        strSQL = strSQL & "WHERE [Characteristic].[Upload]=0 AND [Part].[MarkUpload]<>0 "
        strSQL = strSQL & "ORDER BY [Characteristic].[CharName];"

        Return PopulateDataset(strSQL, ds)
EH:
        DB.dm("clsQADatabase::GetCharUpload::Error: " + Err.Description, True)
    End Function
    Public Function GetDataUpload(ByRef ds As System.Data.DataSet, Optional ByVal lCharID As Long = 0) As System.Data.DataSet
        On Error GoTo EH
        GetDataUpload = Nothing

        ' One aliased LEFT JOIN to Trace is added per trace slot, so the number of TraceName
        ' columns follows Sundry.TraceCount.
        Dim nTraces As Integer = Me.Sundry.TraceCount
        Dim strSQL As String = "SELECT Data.*, Part.PartName, Characteristic.CharName, [User].UserName"
        Dim strTables As String = "(((Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID) "
        strTables += "INNER JOIN Data ON Characteristic.CharID = Data.CharID) "
        strTables += "INNER JOIN [User] ON Data.UserID = [User].UserID) "
        Dim strFrom As String = " FROM "
        Dim strWhere As String = " WHERE Data.Upload=0 AND Part.MarkUpload<>0"

        If lCharID > 0 Then
            strWhere += " AND Characteristic.CharID=" + lCharID.ToString
        End If

        Dim strJoins As String
        Dim strTraces As String
        Dim nTrace As Integer
        strTraces = ""
        strJoins = ""
        ' Each join except the last adds an opening parenthesis to FROM and a closing one after
        ' itself. With two traces this gives FROM ( followed by the fixed joins, then LEFT JOIN
        ' Trace AS Trace1 ON Data.TraceID1 = Trace1.TraceID) LEFT JOIN Trace AS Trace2 ON
        ' Data.TraceID2 = Trace2.TraceID, plus the columns TraceName1 and TraceName2. With zero
        ' traces, neither parentheses nor trace joins are added.
        For nTrace = 1 To nTraces
            If nTrace < nTraces Then
                strFrom = strFrom + "("
            End If
            strTraces = strTraces + ", Trace" + nTrace.ToString + ".[TraceName] AS TraceName" + nTrace.ToString
            strJoins = strJoins + " LEFT JOIN Trace AS Trace" + nTrace.ToString + " ON Data.TraceID" + nTrace.ToString + " = Trace" + nTrace.ToString + ".TraceID"
            If nTrace < nTraces Then
                strJoins = strJoins + ")"
            End If
        Next nTrace
        strSQL = strSQL + strTraces + strFrom + strTables + strJoins + strWhere

        Return PopulateDataset(strSQL, ds)
EH:
        DB.dm("clsQADatabase::GetDataUpload::Error: " + Err.Description, True)
    End Function
    Public Function MarkCharUpload() As Boolean
        Dim strSQL As String
        strSQL = "UPDATE Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID SET Characteristic.Upload=-1 "
        strSQL = strSQL & "WHERE (((Characteristic.Upload)=0) AND (([Part].[MarkUpload])<>0));"
        ' Uses the same filter as GetCharUpload, so it flags exactly the characteristics that
        ' query returned.
        Return DB.Update(strSQL)
    End Function
    Public Function MarkDataUpload() As Boolean
        Dim strSQL As String
        strSQL = "UPDATE Part INNER JOIN (Characteristic INNER JOIN Data ON Characteristic.CharID = Data.CharID) ON Part.PartID = Characteristic.PartID SET Data.Upload=-1 "
        strSQL = strSQL & "WHERE [Data].[Upload]=0 AND [Part].[MarkUpload]<>0;"
        ' Flags all pending data of marked parts, even if GetDataUpload was narrowed to a single
        ' characteristic with lCharID.
        Return DB.Update(strSQL)
    End Function

    Public Function PopulateDataset(ByVal strSQL As String, ByRef ds As System.Data.DataSet) As System.Data.DataSet
        On Error GoTo EH
        PopulateDataset = Nothing
        ' The DataSet is named after the database before QASelect fills it, and the filled set
        ' replaces the caller's reference through the ByRef parameter.
        ds.DataSetName = Sundry.DatabaseName()

        Dim sel As QASelect
        sel = New QASelect(mDB)
        ds = sel.ExecuteNonQuery(strSQL, ds)
        PopulateDataset = ds
        sel.Close()
        Exit Function
EH:
        If sel IsNot Nothing Then sel.Close()
        DB.dm("clsQADatabase::PopulateDataset::Error: " + Err.Description + vbCrLf + "SQL: " + strSQL, True)
    End Function
    '------------------------------------------------------------------- Debugger
    Public ReadOnly Property bDebug() As Boolean
        Get
            bDebug = True
        End Get
    End Property
    Public ReadOnly Property nDebug() As Integer
        Get
            nDebug = Sundry.EventDetail
        End Get
    End Property
    Public Sub Log(ByVal str As String, ByVal bEventLog As Boolean, ByVal nDebug As Integer)
        mDB.Log(str, bEventLog, nDebug)
    End Sub
    Public Sub Log(ByVal str As String)
        ' Shorthand that writes to the event log at detail level 1.
        mDB.Log(str, True, 1)
    End Sub
    Public Sub dm(ByVal str As String)
        mDB.dm(str, True)
    End Sub
    '--------------------------------------------------------------------- Dates
    Public Function WrapSQLDate(ByVal sDate As String) As String
        ' Access gets #sDate#, and SQL Server or any other source gets 'sDate'; sDate is inserted
        ' as given.
        If mDB.Access Then
            WrapSQLDate = "#" + sDate + "#"
        ElseIf mDB.SQLServer Then
            WrapSQLDate = "'" + sDate + "'"
        Else
            WrapSQLDate = "'" + sDate + "'"
        End If
    End Function
    '-----------------------------------------------------------------------------
    Public Function ModifyRegionalDate(Optional ByVal strDate As String = "") As String
        Return mDB.ModifyRegionalDate(strDate)
    End Function
    '-----------------------------------------------------------------------------
    Public Function GetNodeType(strNode As String) As String
        ' Removes every digit and hyphen, so Part12 gives Part and Char-3 gives Char.
        Return System.Text.RegularExpressions.Regex.Replace(strNode, "[\d-]", String.Empty)
    End Function
    Public Function GetNodeID(strNode As String) As Integer
        Dim nNode As Integer = 0
        Dim strType As String = GetNodeType(strNode)
        ' The ID is whatever follows the type's length. Part12 gives 12, and Char-3 gives -3
        ' because the hyphen is kept in the remainder. A remainder that is not numeric, such as
        ' the empty text left by Part, gives 0.
        Dim strID As String = strNode.Substring(strType.Length)
        If IsNumeric(strID) Then
            nNode = CInt(strID)
        End If
        Return nNode
    End Function
End Class
