' Copies pending rows from the local QA database to the remote QA web service, one kind of record
' at a time, and marks rows as uploaded only after the service accepts them. The single-kind entry
' points that take just a report string each open the database named in configuration and create a
' service client from its configured endpoint. They log source and target, ping the service in
' debug mode, then run the steps for that kind. Upload does this setup once and runs every kind in
' a fixed order over the same connection and client. Each step fetches a DataSet, counts it, sends
' it, calls the matching mark routine on success and appends a text report.
Imports MIMENO
Friend Class clsUpload
    ''' <summary>
    ''' Every log line goes through this manager, including the lines written by the error handlers,
    ''' so it must be set before any other method runs.
    ''' </summary>
    Private mMgr As clsQATaskManager

    Sub New(ByRef cMgr As clsQATaskManager)
        mMgr = cMgr
    End Sub
    ''' <summary>
    ''' Totals the rows of all tables in the DataSet, so a set with tables of 3 and 5 rows gives 8.
    ''' A Nothing DataSet counts as 0, which makes the calling worker skip the upload entirely.
    ''' </summary>
    Private Function RecordCount(ByRef ds As DataSet)
        On Error GoTo ErrHandler
        If ds Is Nothing Then Return 0
        Dim nRecords As Integer = 0
        Dim dt As DataTable

        For Each dt In ds.Tables
            nRecords += dt.Rows.Count
        Next
        Return nRecords

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::RecordCount::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Builds the debug listing by appending one line per row to the caller's report string, which
    ''' is why str is ByRef; rows from every table end up in one running text.
    ''' </summary>
    Private Sub DisplayRecords(ByRef ds As DataSet, ByRef str As String)
        On Error GoTo ErrHandler
        Dim dt As DataTable
        Dim dr As DataRow
        Dim j As Integer
        Dim dc As DataColumn
        Dim o As Object

        For Each dt In ds.Tables
            For Each dr In dt.Rows
                ' Only columns 0 through 3 are listed, whatever the table holds. A table with
                ' fewer than four columns raises an error at the missing index, which the handler
                ' logs, and the rows already appended stay in the report.
                For j = 0 To 3
                    dc = dt.Columns(j)
                    o = dr(j)
                    ' A DBNull cell prints as an empty string, since DBNull.ToString returns one.
                    str &= "  " & dc.ColumnName & ": " & o.ToString
                Next
                str &= vbCrLf
            Next
        Next

        Exit Sub
ErrHandler:     mMgr.Log("SPCServer::clsUpload::DisplayRecords::Error: " & Err.Description, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Runs a full upload with one database connection and one service client shared by all steps.
    ''' It returns True only when every step returns True; a step whose data the service refused
    ''' still returns True after noting FAILED in its report, so a refusal does not stop the run.
    ''' </summary>
    Public Function Upload() As Boolean
        ' Any run-time error jumps to ErrHandler, which logs it; the function then ends with
        ' Boolean's default of False.
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        ' Configuration decides whether the source is Access or SQL Server; with no usable
        ' database nothing is read and False is returned.
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        Dim db As String = " Database: "
        ' Access sources are described by the database file, SQL Server sources by server and
        ' database name.
        If api.nDataSource = QAConstants.vistaDataSource.vMSAccess Then
            db &= " (" & api.strAccessDatabase & ")"
        Else
            db &= " (" & api.strSQLServer & " - " & api.strSQLDatabase & ")"
        End If
        mMgr.Log("Upload Start: FROM: " & db, Nothing, 0)

        ' bInst becomes True only after the client constructor returns, so the error log shows
        ' whether a failure happened while creating the client (False) or later (True).
        Dim bInst As Boolean = False
        ' The parameterless constructor reads endpoint and binding from application configuration,
        ' and the resulting address is logged so the log records where data was sent.
        Dim sv As New QAService.QAServiceSoapClient

        bInst = True

        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("Upload Start: TO: " & str, Nothing, 0)

        ' In debug mode ServiceCheck runs before any table is read, so an unreachable service
        ' raises an error here, before any data has been touched.
        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        Dim strPrivs As String = ""
        ' Steps run in this order, and each must return True before the next starts. A step
        ' returns False only when its handler caught an error, and Return Nothing in a Boolean
        ' function yields False. A failing step therefore ends the run, skipping the remaining
        ' steps, the report and the end log line.
        If Not UploadPrivs(api, sv, strPrivs) Then
            Return Nothing
        End If

        Dim strUsers As String = ""
        If Not UploadUsers(api, sv, strUsers) Then
            Return Nothing
        End If

        Dim strTraces As String = ""
        If Not UploadTraces(api, sv, strTraces) Then
            Return Nothing
        End If

        Dim strParts As String = ""
        If Not UploadParts(api, sv, strParts) Then
            Return Nothing
        End If

        Dim strChars As String = ""
        If Not UploadChars(api, sv, strChars) Then
            Return Nothing
        End If

        Dim strData As String = ""
        ' lCharID 0 is passed to the data fetch here, the same value the public UploadData uses
        ' when none is given.
        If Not UploadData(api, sv, strData, 0) Then
            Return Nothing
        End If

        ' The per-step report strings are built on every run, but they are only written to the log
        ' in debug mode.
        If api.bDebug = True Then
            db = "Upload Report:" & vbCrLf
            db &= strPrivs
            db &= strUsers
            db &= strTraces
            db &= strParts
            db &= strChars
            db &= strData
            mMgr.Log(db, Nothing, 0)
        End If

        mMgr.Log("Upload End: " & Now.ToString, Nothing, 0)
        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::Upload::Error: " & Err.Description & vbCrLf & _
                  "WebService Instance: " & bInst, Nothing, 0)
    End Function

    ''' <summary>
    ''' Entry point that runs the same privilege steps inline instead of calling the Public overload
    ''' below. Apart from the log text the two bodies match, so a change made to one is not picked
    ''' up by the other.
    ''' </summary>
    Friend Function UploadPrivs(ByRef strPrivs As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        ' GetDBText supplies the source description here, where Upload builds its own from the
        ' data source type.
        Dim db As String = " Database: " & api.GetDBText
        mMgr.Log("UploadPrivs2 Start: FROM: " & db, Nothing, 0)

        Dim sv As New QAService.QAServiceSoapClient
        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("UploadPrivs2 Start: TO: " & str, Nothing, 0)

        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        ' privs---------------------------------------
        Dim nPrivs As Integer

        Dim dsPrivs As New DataSet

        ' The empty DataSet is handed to GetUpload and dsPrivs is replaced by whatever comes back,
        ' possibly Nothing, which RecordCount counts as zero rows.
        dsPrivs = api.Privileges.GetUpload(dsPrivs)
        nPrivs = RecordCount(dsPrivs)
        strPrivs &= "nPrivs: " & nPrivs.ToString & ":" & vbCrLf

        If api.bDebug And nPrivs > 0 Then
            DisplayRecords(dsPrivs, strPrivs)
        End If

        ' upload
        If nPrivs > 0 Then
            ' Upload the privileges set
            If sv.UploadPrivileges(dsPrivs) Then
                ' Rows are marked only after the service returns True; on False nothing is marked,
                ' so the refused set stays pending, and the method still returns True.
                api.Privileges.MarkUpload()
                strPrivs &= "  Priv Upload successful" & vbCrLf
            Else
                strPrivs &= "  Priv Upload FAILED" & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadPrivs2::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Worker for callers that already hold a database and client. strPrivs gains "nPrivs: n:",
    ''' then the optional row listing, then the outcome; for example, 2 accepted rows give "nPrivs:
    ''' 2:" followed by "  Priv Upload successful".
    ''' </summary>
    Public Function UploadPrivs(ByRef api As clsQADatabase, ByRef sv As QAService.QAServiceSoapClient, _
                 ByRef strPrivs As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        ' privs---------------------------------------
        Dim nPrivs As Integer
        Dim dsPrivs As New DataSet

        dsPrivs = api.Privileges.GetUpload(dsPrivs)
        nPrivs = RecordCount(dsPrivs)
        strPrivs &= "nPrivs: " & nPrivs.ToString & ":" & vbCrLf

        If api.bDebug And nPrivs > 0 Then
            DisplayRecords(dsPrivs, strPrivs)
        End If

        If nPrivs > 0 Then
            If sv.UploadPrivileges(dsPrivs) Then
                api.Privileges.MarkUpload()
                strPrivs &= "  Priv Upload successful" & vbCrLf
            Else
                strPrivs &= "  Priv Upload FAILED" & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
' Reached on any error in the steps above, including a failed service call; the function then
' returns False, which makes Upload stop.
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadPrivs::Error: " & Err.Description, Nothing, 0)
    End Function
#Region "Upload Content for QT_TRACE (in DataUpload)"
    ''' <summary>
    ''' Follows the same fetch, count, send and mark sequence as the privilege worker, reading from
    ''' api.Users; the second argument to GetUpload is passed as 0.
    ''' </summary>
    Private Function UploadUsers(ByRef api As clsQADatabase, ByRef sv As QAService.QAServiceSoapClient, _
   ByRef strUsers As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        ' user---------------------------------------
        Dim nUsers As Integer
        Dim dsUsers As New DataSet

        ' users has a method to get the rows and mark changed after upload
        dsUsers = api.Users.GetUpload(dsUsers, 0)
        nUsers = RecordCount(dsUsers)
        strUsers &= "nUsers: " & nUsers.ToString & ":" & vbCrLf

        If api.bDebug And nUsers > 0 Then
            DisplayRecords(dsUsers, strUsers)
        End If

        ' upload
        If nUsers > 0 Then
            ' Upload the users set
            If sv.UploadUsers(dsUsers) Then
                api.Users.MarkUpload()
                strUsers &= "  User Upload successful" & vbCrLf
            Else
                strUsers &= "  User Upload FAILED" & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadUsers::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Standalone entry point that opens its own database and client, so users can be sent without
    ''' running Upload. It returns False if configuration gives no database, and otherwise the
    ''' worker's result.
    ''' </summary>
    Public Function UploadUsers(ByRef strUsers As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        Dim db As String = " Database: " & api.GetDBText
        mMgr.Log("UploadUsers Start: FROM: " & db, Nothing, 0)

        Dim sv As New QAService.QAServiceSoapClient
        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("UploadPrivs2 Start: TO: " & str, Nothing, 0)

        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        ' The worker appends to the same ByRef string, so the caller receives the full report
        ' text.
        Return UploadUsers(api, sv, strUsers)

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadUsers::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Trace worker with the same sequence as the privilege worker, fetching from and marking
    ''' through api.Traces.
    ''' </summary>
    Private Function UploadTraces(ByRef api As clsQADatabase, ByRef sv As QAService.QAServiceSoapClient, _
                    ByRef strTraces As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        '-----------------------------
        ' traces---------------------------------------
        Dim nTraces As Integer
        Dim dsTraces As New DataSet

        dsTraces = api.Traces.GetUpload(dsTraces)
        nTraces = RecordCount(dsTraces)
        strTraces &= "nTraces: " & nTraces.ToString & ":" & vbCrLf

        If api.bDebug And nTraces > 0 Then
            DisplayRecords(dsTraces, strTraces)
        End If

        If nTraces > 0 Then
            ' Upload the traces set
            If sv.UploadTraces(dsTraces) Then
                api.Traces.MarkUpload()
                strTraces &= "  Trace Upload successful" & vbCrLf
            Else
                strTraces &= "  Trace Upload FAILED" & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadTraces::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Standalone trace upload; it performs the same setup as UploadUsers and then delegates to the
    ''' worker.
    ''' </summary>
    Public Function UploadTraces(ByRef strTraces As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        Dim db As String = " Database: " & api.GetDBText
        mMgr.Log("UploadTraces Start: FROM: " & db, Nothing, 0)

        Dim sv As New QAService.QAServiceSoapClient
        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("UploadPrivs2 Start: TO: " & str, Nothing, 0)

        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        Return UploadTraces(api, sv, strTraces)

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadTraces::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Standalone part upload; it performs the same setup and delegates to the worker, whose result
    ''' it returns.
    ''' </summary>
    Public Function UploadParts(ByRef strParts As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        Dim db As String = " Database: " & api.GetDBText
        mMgr.Log("UploadParts Start: FROM: " & db, Nothing, 0)

        Dim sv As New QAService.QAServiceSoapClient
        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("UploadParts Start: TO: " & str, Nothing, 0)

        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        Return UploadParts(api, sv, strParts)

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadParts::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Unlike the Boolean-based workers, this one judges success from the text the service returns.
    ''' </summary>
    Private Function UploadParts(ByRef api As clsQADatabase, ByRef sv As QAService.QAServiceSoapClient, _
                 ByRef strParts As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        ' parts---------------------------------------
        Dim nParts As Integer
        Dim dsParts As New DataSet
        Dim str As String

        dsParts = api.Parts.GetUpload(dsParts)
        nParts = RecordCount(dsParts)
        strParts &= "nParts: " & nParts.ToString & ":" & vbCrLf

        If api.bDebug And nParts > 0 Then
            DisplayRecords(dsParts, strParts)
        End If

        If nParts > 0 Then
            ' Upload the parts set
            str = sv.UploadParts(dsParts)     ' returnes true:list of new ids
            ' Only a reply whose first four characters are exactly true marks the parts. A reply
            ' "false" gives "fals" and is reported as FAILED with the whole reply appended. A
            ' reply shorter than four characters, or Nothing, raises an error here that the
            ' handler logs, and the resulting False stops Upload.
            If str.Substring(0, 4) = "true" Then
                api.Parts.MarkUpload()
                strParts &= "  Part Upload successful" & vbCrLf
            Else
                strParts &= "  Part Upload FAILED: " & str & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadParts::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Standalone characteristic upload with the same setup as the other entry points.
    ''' </summary>
    Public Function UploadChars(ByRef strChars As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        Dim db As String = " Database: " & api.GetDBText
        mMgr.Log("UploadChars Start: FROM: " & db, Nothing, 0)

        Dim sv As New QAService.QAServiceSoapClient
        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("UploadParts Start: TO: " & str, Nothing, 0)

        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        Return UploadChars(api, sv, strChars)

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadChars::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Uses the same reply-text test as the part worker, but fetches and marks through methods on
    ''' api itself rather than through a sub-object.
    ''' </summary>
    Private Function UploadChars(ByRef api As clsQADatabase, ByRef sv As QAService.QAServiceSoapClient, _
                 ByRef strChars As String) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        ' char---------------------------------------

        Dim nChars As Integer
        Dim dsChars As New DataSet
        Dim str As String

        ' GetCharUpload works like the other fetches: it receives an empty DataSet and returns the
        ' one to send.
        dsChars = api.GetCharUpload(dsChars)
        nChars = RecordCount(dsChars)
        strChars &= "nChars: " & nChars.ToString & ":" & vbCrLf

        If api.bDebug And nChars > 0 Then
            DisplayRecords(dsChars, strChars)
        End If

        If nChars > 0 Then
            ' Upload the chars set
            str = sv.UploadChars(dsChars)
            If str.Substring(0, 4) = "true" Then
                api.MarkCharUpload()
                strChars &= "  Char Upload successful" & vbCrLf
            Else
                strChars &= "  Char Upload FAILED: " & str & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadChars::Error: " & Err.Description, Nothing, 0)
    End Function
#End Region ' Upload Content for QT_TRACE

    ''' <summary>
    ''' lCharID is optional and passed unchanged to the data fetch; Upload always uses 0.
    ''' </summary>
    Public Function UploadData(ByRef strData As String, Optional ByVal lCharID As Long = 0) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::Upload - Error connecting to database", Nothing, 0)
            Return bRet
        End If

        Dim db As String = " Database: " & api.GetDBText
        mMgr.Log("UploadData Start: FROM: " & db, Nothing, 0)

        Dim sv As New QAService.QAServiceSoapClient
        Dim str As String = sv.Endpoint.Address.ToString
        mMgr.Log("UploadData Start: TO: " & str, Nothing, 0)

        If api.bDebug = True Then
            ' run a quick serviceCheck
            Dim strResponse As String = sv.ServiceCheck
            mMgr.Log("Web Service Response:" & vbCrLf & strResponse, Nothing, 0)
        End If

        Return UploadData(api, sv, strData, lCharID)

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadData::Error: " & Err.Description, Nothing, 0)
    End Function

    ''' <summary>
    ''' Data rows are never listed in the report, even in debug mode; only the count and the outcome
    ''' are appended.
    ''' </summary>
    Private Function UploadData(ByRef api As clsQADatabase, ByRef sv As QAService.QAServiceSoapClient, _
                 ByRef strData As String, Optional ByVal lCharID As Long = 0) As Boolean
        On Error GoTo ErrHandler
        Dim bRet As Boolean = False

        ' qat_data
        Dim nData As Integer
        Dim dsData As New DataSet

        ' lCharID reaches only the fetch; MarkDataUpload is called later with no arguments.
        dsData = api.GetDataUpload(dsData, lCharID)
        nData = RecordCount(dsData)
        strData &= "nData: " & nData.ToString & ":" & vbCrLf

        If nData > 0 Then
            ' Upload the data set
            If sv.UploadData(dsData) Then
                ' Marking happens only after the service returns True, matching the other workers.
                api.MarkDataUpload()
                strData &= "  Data Upload successful" & vbCrLf
            Else
                strData &= "  Data Upload FAILED" & vbCrLf
            End If
        End If
        '-----------------------------

        Return True

        Exit Function
ErrHandler:     mMgr.Log("SPCServer::clsUpload::UploadData::Error: " & Err.Description, Nothing, 0)
    End Function

End Class
