Imports System.Configuration
Imports System.Data.SqlClient

' All tests share the QA database on the stand-in, and IDs of new rows are read back as the
' table's highest ID, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Shared set-up for the tests: the configured database and unique names.</summary>
Friend NotInheritable Class DbSetup
    Shared Function Api(Optional ByVal strDatabase As String = Nothing) As clsQADatabase
        Dim a As New clsQADatabase(True)
        If strDatabase IsNot Nothing Then a.strSQLDatabase = strDatabase
        Return a
    End Function

    Shared Function Unique(ByVal strPrefix As String) As String
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A part added through Parts.Add with one characteristic per name.</summary>
    Shared Function NewPart(ByVal api As clsQADatabase, ParamArray astrChars() As String) As QAPart
        Dim p As New QAPart(api.Parts)
        p.strPartName = Unique("P")
        api.Parts.Add(p)
        For Each strChar In astrChars
            Dim c As New QACharacteristic(p.Characteristics)
            c.Defaults()
            c.lPartID = p.lPartID
            c.strCharName = strChar
            p.Characteristics.Add(c)
        Next
        Return p
    End Function

    Shared Function NewTrace(ByVal api As clsQADatabase) As QATrace
        Dim t As New QATrace(api.Traces)
        t.strTraceName = Unique("T")
        api.Traces.Add(t)
        Return t
    End Function

    ''' <summary>Rows the desktop program writes and MIMENO only reads (AnalysisChars, WorksetChars).</summary>
    Shared Sub Exec(ByVal strSQL As String, ParamArray aValues() As Object)
        Dim cfg = ConfigurationManager.AppSettings
        Using cnn As New SqlConnection("Data Source=" & cfg("SQLServer") & ";Database=" & cfg("SQLDatabase") & ";UID=" & cfg("SQLUser") & ";PWD=" & cfg("SQLPassword"))
            cnn.Open()
            Dim cmd As New SqlCommand(strSQL, cnn)
            For i = 0 To aValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, aValues(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

Public Class DatabaseTests
    <Fact>
    Public Sub ReadsItsSettingsFromConfig()
        Dim api As New clsQADatabase(True)
        Assert.True(api.SQLServer())
        Assert.Equal("QA", api.strSQLDatabase)
        Assert.Equal(ConfigurationManager.AppSettings("SQLServer"), api.strSQLServer)
    End Sub

    <Fact>
    Public Sub ChecksTheConnection()
        Dim api = DbSetup.Api()
        Dim strError As String = Nothing
        Assert.True(api.CheckDatabaseConnection(strError))
        Assert.Equal("", strError)

        ' Nothing listens on port 1; the short timeout only keeps SqlClient from retrying for 15 s.
        api.strSQLServer = "127.0.0.1,1;Connect Timeout=1"
        Assert.False(api.CheckDatabaseConnection(strError))
        Assert.NotEqual("", strError)

        ' A failed load is logged (Debug is 1) and returns: the log's own failed write is not logged again.
        Dim load = Threading.Tasks.Task.Run(Function() api.Parts.Populate(DbSetup.Unique("P")))
        Assert.True(load.Wait(60000))
        Assert.Null(load.Result)
    End Sub

    <Fact>
    Public Sub PartSavedThroughQAPartComesBack()
        Dim api = DbSetup.Api()
        Dim p As New QAPart(api.Parts)
        p.Defaults()
        p.strPartName = DbSetup.Unique("P")
        Dim lID As Integer = p.Save(True)
        Assert.True(lID > 0)
        Assert.Equal(p.strPartName, api.Parts.Populate(lID).strPartName)
    End Sub

    ''' <summary>QASelect's typed getters need the column's own SQL Server type.</summary>
    <Fact>
    Public Sub ReadsSmallintBitFloatAndDatetimeColumns()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api)
        Dim c As New QACharacteristic(p.Characteristics)
        c.Defaults()
        c.lPartID = p.lPartID
        c("ShowUSL") = 1 : c("ODBCData") = True : c("ODBCImportID") = 7 : c("UCL") = 1.25
        c("LastEditDate") = New Date(2024, 3, 4, 5, 6, 7)
        p.Characteristics.Add(c)

        Dim r = p.Characteristics.Populate(CInt(c.ID))
        Assert.Equal(1, r.nShowUSL)
        Assert.True(r.bODBCData)
        Assert.Equal(1.25, r.dFixedUCL)
        Assert.Equal(New Date(2024, 3, 4, 5, 6, 7), r.LastEditDate)
        Assert.IsType(Of Short)(r("ShowUSL"))
    End Sub

    ''' <summary>A statement handed in with a DataSet runs once, through the adapter's Fill.</summary>
    <Fact>
    Public Sub StatementGivenWithADataSetRunsOnce()
        Dim api = DbSetup.Api()
        Dim strBody As String = DbSetup.Unique("E")
        Dim strSQL As String = "INSERT INTO EventTrail (Body) VALUES ('" & strBody & "')"
        api.PopulateDataset(strSQL, New DataSet)
        api.ODBCs.PopulateDataset(strSQL, New DataSet)
        api.Events.Populate()
        Assert.Equal(2, api.Events.Cast(Of EventItem).Count(Function(x) x.strBody = strBody))
    End Sub

    <Fact>
    Public Sub DataUploadRunsWithNoTraces()
        Dim api = DbSetup.Api()
        Dim nTraces As Integer = api.Sundry.TraceCount
        DbSetup.Exec("UPDATE Sundry SET TraceCount=0")
        Try
            Assert.NotNull(api.GetDataUpload(New DataSet))
        Finally
            DbSetup.Exec("UPDATE Sundry SET TraceCount=@p0", nTraces)
        End Try
    End Sub
End Class
