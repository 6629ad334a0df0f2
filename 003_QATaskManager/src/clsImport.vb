Imports MIMENO
''' <summary>
''' Runs the database's ODBC imports (ODBCImports rows): on each CheckImports every auto import whose
''' NextRefresh is unset or past, and, once the watchers are started, an import whenever a file
''' arrives in its FSWPath folder. The import itself (QAOdbc.ImportNewData) stamps the refresh dates.
''' </summary>
Friend Class clsImport
    Private mMgr As clsQATaskManager
    Private maWatchers As New ArrayList
    Private mbWatching As Boolean = False

    ''' <summary>
    ''' The manager is only used here as the log sink.
    ''' </summary>
    Sub New(ByRef cMgr As clsQATaskManager)
        mMgr = cMgr
    End Sub

    ''' <summary>
    ''' The watchers are started by the first call, so an importer that never runs an import task
    ''' watches nothing.
    ''' </summary>
    Public Sub CheckImports()
        On Error GoTo ErrHandler
        Dim api As New clsQADatabase(False)
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::CheckImports - Error connecting to database")
            Exit Sub
        End If
        mMgr.Log("clsImport::CheckImports", api, 3)
        If Not mbWatching Then StartWatchers(api)

        Dim odbc As QAOdbc
        api.ODBCs.Populate()
        For Each odbc In api.ODBCs
            If odbc.AutoImport AndAlso (IsDBNull(odbc("NextRefresh")) OrElse odbc("NextRefresh") < Now) Then
                mMgr.Log("clsImport::CheckImports: " & odbc.strOdbcName & " imported " & odbc.ImportNewData().ToString, api, 1)
            End If
        Next
        Exit Sub
ErrHandler:
        mMgr.Log("Error in clsImport::CheckImports: " & Err.Description)
    End Sub

    Private Sub StartWatchers(ByRef api As clsQADatabase)
        mbWatching = True
        api.ODBCs.Populate()
        For Each odbc As QAOdbc In api.ODBCs
            If odbc.FSWPath <> "" Then
                Try
                    Dim fsw As New IO.FileSystemWatcher(odbc.FSWPath)
                    AddHandler fsw.Created, Sub(sender As Object, e As IO.FileSystemEventArgs) FileArrived(odbc, e.FullPath)
                    fsw.EnableRaisingEvents = True
                    maWatchers.Add(fsw)
                    mMgr.Log("clsImport: watching " & odbc.FSWPath & " for " & odbc.strOdbcName, api, 1)
                Catch ex As Exception
                    mMgr.Log("Error in clsImport::StartWatchers: " & odbc.strOdbcName & ": " & ex.Message, api)
                End Try
            End If
        Next
    End Sub

    Private Sub FileArrived(ByVal odbc As QAOdbc, ByVal strFile As String)
        On Error GoTo ErrHandler
        mMgr.Log("clsImport: " & strFile & " arrived, " & odbc.strOdbcName & " imported " & odbc.ImportNewData().ToString)
        If odbc.bFSWDelete Then IO.File.Delete(strFile)
        Exit Sub
ErrHandler:
        mMgr.Log("Error in clsImport::FileArrived: " & Err.Description)
    End Sub

    Public Sub KillWatchers()
        For Each fsw As IO.FileSystemWatcher In maWatchers
            fsw.EnableRaisingEvents = False
            fsw.Dispose()
        Next
        maWatchers.Clear()
    End Sub
End Class
