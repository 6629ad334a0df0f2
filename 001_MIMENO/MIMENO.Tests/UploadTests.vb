Imports System.Collections

''' <summary>
''' The task manager reads the rows not yet sent (GetUpload), the web site stores them in its own
''' database (Upload), and the task manager then marks them sent (MarkUpload).
''' </summary>
Public Class UploadTests
    ''' <summary>
    ''' Filters the first table to rows whose strColumn text equals strValue, since the shared
    ''' database also gives back other tests' rows. CStr throws on a DBNull cell, so the column must
    ''' be filled in every row.
    ''' </summary>
    Private Shared Function Mine(ByVal ds As DataSet, ByVal strColumn As String, ByVal strValue As String) As DataRow()
        Return ds.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) CStr(r(strColumn)) = strValue).ToArray()
    End Function

    ''' <summary>A privilege, a user, a trace, and a part marked for upload with one value.</summary>
    Private Shared Sub NewRows(ByVal api As clsQADatabase, ByRef priv As QAPriv, ByRef u As QAUser, ByRef t As QATrace, ByRef p As QAPart)
        ' ByRef lets the caller keep all four objects. Each gets a unique name so that Mine can
        ' find its rows.
        priv = New QAPriv(api.Privileges)
        priv.Name = DbSetup.Unique("PR")
        api.Privileges.Add(priv)
        u = New QAUser(api)
        u.Defaults()
        u.UserName = DbSetup.Unique("U")
        u.Save(True)
        t = New QATrace(api.Traces)
        t.strTraceName = DbSetup.Unique("T")
        api.Traces.Add(t)
        ' The part is reloaded through Parts.Populate, so Save(False) below updates the stored row
        ' with MarkUpload set.
        p = api.Parts.Populate(DbSetup.NewPart(api, "X").lPartID)
        p("MarkUpload") = 1
        Assert.True(p.Save(False) > 0)
        ' One value with trace t and lot L9 gives GetDataUpload one row to offer, which is read
        ' back at the end of the test.
        p.Characteristics.Populate(0).AddData("1.5", "2024-05-06 07:08:09", New ArrayList From {New clsDataTrace(t.lTraceID, "L9")})
    End Sub

    <Fact>
    Public Sub UploadsMarkedRowsIntoASecondDatabase()
        Dim api = DbSetup.Api(), priv As QAPriv = Nothing, u As QAUser = Nothing, t As QATrace = Nothing, p As QAPart = Nothing
        NewRows(api, priv, u, t, p)

        Dim dsPriv = api.Privileges.GetUpload(New DataSet), dsUser = api.Users.GetUpload(New DataSet)
        Dim dsTrace = api.Traces.GetUpload(New DataSet), dsPart = api.Parts.GetUpload(New DataSet)
        ' All six reads come from the first database before anything is marked, and each new item
        ' shows up in exactly one row.
        Dim dsChar = api.GetCharUpload(New DataSet), dsData = api.GetDataUpload(New DataSet)
        Assert.Single(Mine(dsPriv, "PrivName", priv.Name))
        Assert.Single(Mine(dsUser, "UserName", u.UserName))
        Assert.Single(Mine(dsTrace, "TraceName", t.strTraceName))
        Assert.Single(Mine(dsPart, "PartName", p.strPartName))
        Dim rowChar = Mine(dsChar, "PartName", p.strPartName).Single()
        Dim rowData = Mine(dsData, "PartName", p.strPartName).Single()
        ' The data row names its characteristic, and the trace in slot 1, by name, so the second
        ' database can match them to its own IDs.
        Assert.Equal({"X", t.strTraceName}, {rowData("CharName"), rowData("TraceName1")})

        Dim srv = DbSetup.Api("QAServer")
        Assert.True(srv.Privileges.Upload(dsPriv) > 0)
        Assert.True(srv.Users.Upload(dsUser) > 0)
        Assert.True(srv.Traces.Upload(dsTrace) > 0)
        ' Parts.Upload returns True or False, while the other uploads return a count.
        Assert.True(srv.Parts.Upload(dsPart, ""))
        Dim strOnePart = "SELECT * FROM Part WHERE PartName='" & p.strPartName & "'"
        Assert.True(srv.Parts.PopulateSQL(strOnePart))
        Dim sp = srv.Parts.Item(0)
        ' SourceID carries the first database's PartID, and the later upload matches on it.
        Assert.Equal(p.lPartID, CInt(sp("SourceID")))
        Assert.NotNull(srv.Privileges.Populate(priv.Name))

        ' As the web site does: the rows take the second database's IDs, traces their slot there.
        rowChar("PartID") = sp.lPartID
        Assert.Equal(1, sp.Characteristics.Upload(dsChar.Tables(0), rowChar))
        Dim sc = sp.Characteristics.Populate("X")
        rowData("CharID") = sc.lCharID
        rowData("UserID") = srv.Users.Populate(CStr(rowData("UserName"))).UserID
        Dim st = srv.Traces.Populate(t.strTraceName)
        ' GetSlot(..., True) links the trace to the new characteristic and returns its slot, here
        ' 1, so the ID goes into column TraceID1.
        rowData("TraceID" & sc.GetSlot(st.lTraceID, True)) = st.lTraceID
        ' One data row is stored; reloading the characteristic then reads it back with its lot
        ' text.
        Assert.Equal(1, sc.UploadData(dsData.Tables(0), rowData))
        sc = sp.Characteristics.Populate("X")
        sc.Data.PopulateDataset()
        Assert.Equal(1.5, sc.Data(0))
        Assert.Equal("L9", sc.Data.strTrace(0))

        ' An upload of a row already sent edits it (matched on SourceID) instead of adding it.
        Assert.True(srv.Parts.Upload(dsPart, ""))
        Assert.True(srv.Parts.PopulateSQL(strOnePart))
        ' There is still only one part of that name after the second upload.
        Assert.Equal(1, srv.Parts.Count)
    End Sub

    <Fact>
    Public Sub MarkedRowsAreNotOfferedAgain()
        Dim api = DbSetup.Api(), priv As QAPriv = Nothing, u As QAUser = Nothing, t As QATrace = Nothing, p As QAPart = Nothing
        NewRows(api, priv, u, t, p)
        ' And, not AndAlso, makes all four MarkUpload calls run even when one returns False.
        Assert.True(api.Privileges.MarkUpload() And api.Users.MarkUpload() And api.Traces.MarkUpload() And api.Parts.MarkUpload())
        Assert.Empty(Mine(api.Parts.GetUpload(New DataSet), "PartName", p.strPartName))
        Assert.Empty(Mine(api.Traces.GetUpload(New DataSet), "TraceName", t.strTraceName))
        Assert.Empty(Mine(api.Users.GetUpload(New DataSet), "UserName", u.UserName))
        Assert.Empty(Mine(api.Privileges.GetUpload(New DataSet), "PrivName", priv.Name))
    End Sub

    ''' <summary>One table whose rows each hold one value of strColumn.</summary>
    Private Shared Function Rows(ByVal strColumn As String, ParamArray aValues() As Object) As DataSet
        ' Columns.Add with only a name makes a String column, and each value becomes one row.
        Dim ds As New DataSet
        ds.Tables.Add().Columns.Add(strColumn)
        For Each v In aValues : ds.Tables(0).Rows.Add(v) : Next
        Return ds
    End Function

    ' Each uploaded row becomes an item of its own, not the last row's data listed again.
    <Fact>
    Public Sub EmailUploadListsEachRow()
        Dim srv = DbSetup.Api("QAServer"), a = DbSetup.Unique("M"), b = DbSetup.Unique("M")
        Assert.True(srv.Emails.Upload(Rows("Subject", a, b)))
        ' The items come back in row order, each with its own subject.
        Assert.Equal({a, b}, srv.Emails.Cast(Of QAEmail).Select(Function(x) x.strSubject))
    End Sub

    <Fact>
    Public Sub GageUploadListsEachRow()
        Dim srv = DbSetup.Api("QAServer"), a = DbSetup.Unique("G"), b = DbSetup.Unique("G")
        Assert.Equal(2, srv.Gages.Upload(Rows("UserGageID", a, b)))
        ' Each row's UserGageID text becomes a gage's Name, and the upload returns the row count.
        Assert.Equal({a, b}, srv.Gages.Cast(Of QAGage).Select(Function(x) x.Name))
    End Sub

    <Fact>
    Public Sub AnalysisUploadListsEachRow()
        Dim srv = DbSetup.Api("QAServer"), a = DbSetup.Unique("A"), b = DbSetup.Unique("A")
        Assert.Equal(2, srv.Analysis.Upload(Rows("AnalysisName", a, b)))
        ' Each row's AnalysisName text becomes an analysis's Name.
        Assert.Equal({a, b}, srv.Analysis.Cast(Of QAAnalysis).Select(Function(x) x.Name))
    End Sub

    <Fact>
    Public Sub PartUploadListsEachRow()
        Dim api = DbSetup.Api(), a = DbSetup.NewPart(api), b = DbSetup.NewPart(api), srv = DbSetup.Api("QAServer")
        ' These are real Part rows from the first database, ordered by PartID so that a comes
        ' before b.
        Dim ds = api.Parts.PopulateDataset("SELECT * FROM Part WHERE PartID IN (" & a.lPartID & "," & b.lPartID & ") ORDER BY PartID", New DataSet)
        Assert.True(srv.Parts.Upload(ds, ""))
        Assert.Equal({a.strPartName, b.strPartName}, srv.Parts.Cast(Of QAPart).Select(Function(x) x.strPartName))
    End Sub
End Class
