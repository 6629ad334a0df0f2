Imports System.Collections

''' <summary>
''' Each test makes its own part with a unique name through DbSetup, so rows that other tests leave
''' in the shared database do not disturb the reads below.
''' </summary>
Public Class DataTests
    <Fact>
    Public Sub AddsDataWithTracesAndReadsItBack()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "X")
        Dim c = p.Characteristics(0)
        Dim t = DbSetup.NewTrace(api)
        Dim strLot = "Lot-2024-01-02-0123456789"   ' longer than 20 characters
        ' One clsDataTrace pairs the trace's ID with the lot text. The same list is passed for
        ' both points, so both carry the same trace and lot.
        Dim arr As New ArrayList From {New clsDataTrace(t.lTraceID, strLot)}
        ' AddData takes the value and the time as text and returns True on success. The second
        ' point is an hour later, so the two rows read back in that order.
        Assert.True(c.AddData("10.5", "2024-01-02 10:00:00", arr))
        Assert.True(c.AddData("10.75", "2024-01-02 11:00:00", arr))

        ' Reloading by ID makes the trace name and the data below come from the database, not from
        ' the object that wrote them.
        c = p.Characteristics.Populate(CInt(c.ID))
        Assert.Equal(t.strTraceName, c.GetTraceName(0))
        ' PopulateDataset leaves the reader on the first row. Data(0) is that row's value,
        ' strTrace(0) is its first trace text, and GetNextRow moves on one row.
        Assert.True(c.Data.PopulateDataset())
        Assert.Equal(New Date(2024, 1, 2, 10, 0, 0), c.Data.DateTime.Value)
        Assert.Equal(10.5, c.Data(0))
        ' The whole lot text comes back, so the stored trace text is not cut to 20 characters.
        Assert.Equal(strLot, c.Data.strTrace(0))
        Assert.True(c.Data.GetNextRow())
        Assert.Equal(10.75, c.Data(0))
        ' False after the second row shows that the new characteristic holds exactly the two
        ' points added above.
        Assert.False(c.Data.GetNextRow())
    End Sub

    ''' <summary>Trace links give their connections back, so repeated calls reuse a few pooled sockets.</summary>
    <Fact>
    Public Sub LinkingTracesGivesBackItsConnections()
        Dim api = DbSetup.Api()
        ' Connection pools are keyed by the whole connection string, so a unique Application Name
        ' keeps other tests' pooled sockets out of this pool.
        api.strSQLServer &= ";Application Name=" & DbSetup.Unique("A")   ' a pool of its own
        Dim c = DbSetup.NewPart(api, "X").Characteristics(0)
        Dim t = DbSetup.NewTrace(api)
        ' The baseline is taken after the part and trace exist, so the difference counts only
        ' sockets added by the loop.
        Dim nBefore = SqlSockets()
        For i = 1 To 3
            ' Each pass stores one point at a different hour (11, 12, 13), all linked to trace t.
            Assert.True(c.AddData(CStr(i), "2024-01-03 1" & i & ":00:00", New ArrayList From {New clsDataTrace(t.lTraceID, "L")}))
            ' Each pass links a fresh trace with GetSlot(..., True), which is expected to take the
            ' next free slot. Pass 1 gets 2, pass 2 gets 3 and pass 3 gets 4, since slot 1 holds
            ' t.
            Assert.Equal(i + 1, c.GetSlot(DbSetup.NewTrace(api).lTraceID, True))
        Next
        ' Nine database calls in the loop may add at most two established sockets. The test reads
        ' this as each call giving its connection back to the pool instead of keeping it open.
        Assert.InRange(SqlSockets() - nBefore, 0, 2)
    End Sub

    ''' <summary>
    ''' Counts established TCP connections on the whole machine whose remote port is the port taken
    ''' after the first comma of the SQLServer app setting. A setting with no comma throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function SqlSockets() As Integer
        Dim nPort = CInt(Configuration.ConfigurationManager.AppSettings("SQLServer").Split(","c)(1))
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(
            Function(x) x.RemoteEndPoint.Port = nPort AndAlso x.State = Net.NetworkInformation.TcpState.Established)
    End Function

    <Fact>
    Public Sub DuplicateDataFindsTheSamePointOnly()
        Dim api = DbSetup.Api()
        Dim c = DbSetup.NewPart(api, "X").Characteristics(0)
        c.AddData("3.25", "2024-02-01 08:00:00", New ArrayList)
        ' The same value and the same time as the stored point give True. Changing the value by
        ' 0.25, or the time by one second, gives False, so both fields take part in the match.
        Assert.True(c.DuplicateData("3.25", "2024-02-01 08:00:00", "", New ArrayList))
        Assert.False(c.DuplicateData("3.5", "2024-02-01 08:00:00", "", New ArrayList))
        Assert.False(c.DuplicateData("3.25", "2024-02-01 08:00:01", "", New ArrayList))
    End Sub

    <Fact>
    Public Sub EditsAStoredValue()
        Dim api = DbSetup.Api()
        Dim c = DbSetup.NewPart(api, "X").Characteristics(0)
        c.AddData("1", "2024-02-01 08:00:00", New ArrayList)
        ' PopulateDataset must run first, because it loads the row whose ID is handed to
        ' EditDataValue.
        c.Data.PopulateDataset()
        Assert.True(c.EditDataValue(c.Data.ID, 2.5))
        ' Reading again shows that the edit reached the database, not only the loaded row.
        c.Data.PopulateDataset()
        Assert.Equal(2.5, c.Data(0))
    End Sub

    ''' <summary>Item 0 opens a subgroup; later items take its DataID as their lock and read back together.</summary>
    <Fact>
    Public Sub SubgroupItemsReadBackAsOneSubgroup()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "X")
        ' Populate by name returns the stored characteristic, and Add of a loaded one updates its
        ' row, so the subgroup size of 3 is saved.
        Dim c = p.Characteristics.Populate("X")
        c.nSubGroupSize = 3
        p.Characteristics.Add(c)
        For i = 0 To 2
            ' The last argument is the item's place in the subgroup. Items 0, 1 and 2 share one
            ' time and take the values 1, 2 and 3.
            c.AddData(CStr(i + 1), "2024-03-01 09:00:00", "", New ArrayList, i)
        Next
        ' Item 0 again opens a second subgroup, which holds only the value 7.
        c.AddData("7", "2024-03-01 10:00:00", "", New ArrayList, 0)

        ' PopulateQAS reads one subgroup per row, so the first row has three values, Data(0) to
        ' Data(2).
        Assert.True(c.Data.PopulateQAS())
        Assert.Equal(3, c.Data.nValueCount)
        Assert.Equal({1.0, 2.0, 3.0}, {c.Data(0), c.Data(1), c.Data(2)})
        Assert.True(c.Data.GetNextRow())
        Assert.Equal(7.0, c.Data(0))
        ' The last subgroup ends with the reader, and a DataSet row holds one value.
        Assert.Equal(1, c.Data.nValueCount)
        Assert.True(c.Data.PopulateDataset())
        Assert.Equal(1, c.Data.nValueCount)
    End Sub

    ''' <summary>A date before the first region's start belongs to the first region.</summary>
    <Fact>
    Public Sub DateBeforeTheRegionsFallsInTheFirst()
        Dim p = DbSetup.NewPart(DbSetup.Api(), "X")
        Dim c = p.Characteristics(0)
        For nMonth = 1 To 2
            ' Two regions are written straight to CharRegions, each running from the 1st to the
            ' 28th of one of two consecutive months, so region 0 is the earlier month.
            DbSetup.Exec("INSERT INTO CharRegions (CharID, Date1, Date2) VALUES (@p0, @p1, @p2)", c.ID, New Date(2024, nMonth, 1), New Date(2024, nMonth, 28))
        Next
        ' Reloading lets the characteristic read the regions just inserted.
        c = p.Characteristics.Populate(CInt(c.ID))
        ' A date a month before region 0 starts still maps to index 0. A date inside the second
        ' month's range maps to 1.
        Assert.Equal(0, c.GetRegionIndex(New Date(2023, 12, 1)))
        Assert.Equal(1, c.GetRegionIndex(New Date(2024, 2, 10)))
    End Sub

    ''' <summary>The formula characteristic (CharDataID -1) is worked out from its equation with NCalc.</summary>
    <Fact>
    Public Sub AnalysisDataFillsTheFormulaCharacteristic()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "A", "B", "Sum")
        Dim a = p.Characteristics.Populate("A"), b = p.Characteristics.Populate("B"), f = p.Characteristics.Populate("Sum")
        ' lCharDataID -1 marks Sum as the formula characteristic, and Add of the loaded object
        ' saves that change.
        f.lCharDataID = -1
        p.Characteristics.Add(f)
        ' A and B get points at the same two times, so the analysis can pair them as 3+4 and
        ' 5+6.5.
        a.AddData("3", "2024-04-01 08:00:00", New ArrayList) : b.AddData("4", "2024-04-01 08:00:00", New ArrayList)
        a.AddData("5", "2024-04-01 09:00:00", New ArrayList) : b.AddData("6.5", "2024-04-01 09:00:00", New ArrayList)

        Dim anys As New QAAnalysis(api.Analysis)
        anys.Name = DbSetup.Unique("AN")
        api.Analysis.Add(anys)
        For Each ch In {a, b}
            ' A and B join the analysis with empty equations; only Sum gets one.
            DbSetup.Exec("INSERT INTO AnalysisChars (AnalysisID, CharID, Equation) VALUES (@p0, @p1, '')", anys.ID, ch.ID)
        Next
        ' The equation names its inputs as C followed by their characteristic IDs, for example
        ' =C12+C13 when A and B have IDs 12 and 13.
        DbSetup.Exec("INSERT INTO AnalysisChars (AnalysisID, CharID, Equation) VALUES (@p0, @p1, @p2)", anys.ID, f.ID, "=C" & a.ID & "+C" & b.ID)

        Dim ds As New DataSet
        ' Populate by name loads the analysis again, so its Data reads the AnalysisChars rows just
        ' inserted. The result columns are named after the characteristics.
        Assert.True(api.Analysis.Populate(anys.Name).Data.GetDataset(ds))
        Dim rows = ds.Tables(0).Rows
        Assert.Equal(2, rows.Count)
        ' There is one row per time: 3+4 gives 7 and 5+6.5 gives 11.5.
        Assert.Equal({7.0, 11.5}, {rows(0)("Sum"), rows(1)("Sum")})
    End Sub

    ''' <summary>Series are merged into one row per time; a series without a value there stays empty.</summary>
    <Fact>
    Public Sub WorksetDataMergesItsCharacteristicsByTime()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "A", "B")
        Dim a = p.Characteristics.Populate("A"), b = p.Characteristics.Populate("B")
        ' A has points at 8 and 9 o'clock; B has one only at 9.
        a.AddData("1", "2024-04-02 08:00:00", New ArrayList) : a.AddData("2", "2024-04-02 09:00:00", New ArrayList)
        b.AddData("3", "2024-04-02 09:00:00", New ArrayList)

        Dim ws As New QAWorkset(api.Worksets)
        ws.WorksetName = DbSetup.Unique("WS")
        ' Save(True) returns the new workset's ID, which the WorksetChars rows below need.
        ws.WorksetID = ws.Save(True)
        For Each ch In {a, b}
            DbSetup.Exec("INSERT INTO WorksetChars (WorksetID, CharID) VALUES (@p0, @p1)", ws.WorksetID, ch.ID)
        Next

        Dim ds As New DataSet
        Assert.True(ws.Data.GetDataset(ds))
        Dim rows = ds.Tables(0).Rows
        Assert.Equal(2, rows.Count)
        ' At 8 o'clock only A has a value, so B's cell is DBNull, not 0.
        Assert.Equal({1.0, DBNull.Value}, {rows(0)("A"), rows(0)("B")})
        Assert.Equal({2.0, 3.0}, {rows(1)("A"), rows(1)("B")})
    End Sub

    <Fact>
    Public Sub PartDataKeepsEveryTime()
        Dim p = DbSetup.NewPart(DbSetup.Api(), "A")
        For i = 0 To 101
            ' 102 points go straight into Data, one minute apart, with the values 0 to 101.
            DbSetup.Exec("INSERT INTO Data (CharID, [DateTime], Value) VALUES (@p0, @p1, @p2)", p.Characteristics(0).ID, New Date(2024, 5, 1).AddMinutes(i), i)
        Next
        Dim ds As New DataSet
        Assert.True(p.Data.GetDataset(ds))
        Assert.Equal(102, ds.Tables(0).Rows.Count)
        ' The last row, index 101, holds the value 101, so the rows come back in time order with
        ' none dropped.
        Assert.Equal(101.0, ds.Tables(0).Rows(101)("A"))
    End Sub

    <Fact>
    Public Sub ImportsPCDMISReports()
        Dim api = DbSetup.Api()
        Dim strPart = DbSetup.Unique("P"), strTrace = DbSetup.Unique("T")
        Dim strFile = IO.Path.Combine(IO.Path.GetTempPath(), DbSetup.Unique("pcd") & ".txt")
        ' Going by the asserts below, D1's line gives target 10.0, limits of 10.0 plus and minus
        ' 0.05, and the value 10.02. D2's dashes leave it with no USL.
        IO.File.WriteAllLines(strFile, {"FILE: " & strPart & " x 2024-01-02 10:00:00", "TRACE: " & strTrace & " : L1",
                                        "DIM2: D1 10.0 0.05 0.05 10.02", "DIM2: D2 5.0 - - 5.1"})
        Assert.True(api.ImportPCDMIS(strFile))
        ' A successful import renames the report to the .1 extension, which frees the path for the
        ' second report written next.
        Assert.True(IO.File.Exists(IO.Path.ChangeExtension(strFile, ".1")))

        ' The task manager's way in; the characteristic now exists and keeps its limits.
        IO.File.WriteAllLines(strFile, {"FILE: " & strPart & " x 2024-01-02 11:00:00", "DIM2: D1 9.0 1 1 10.04"})
        ' clsPCDMIS is built from the same connection settings. This import renames its report
        ' with .002 instead of .1.
        Dim pcd As New clsPCDMIS("", api.strSQLServer, api.strSQLDatabase, False, False, api.strSQLUsername, api.strSQLPassword, False, 2)
        Assert.True(pcd.Import(strFile))
        Assert.True(IO.File.Exists(IO.Path.ChangeExtension(strFile, ".002")))

        Dim p = api.Parts.Populate(strPart)
        Dim d1 = p.Characteristics.Populate(0)
        ' The second report adds no characteristic. D1 keeps the first report's target and limits
        ' even though this report gives 9.0 and tolerances of 1.
        Assert.Equal(2, p.Characteristics.Count)
        Assert.Equal(10.0, d1.dTarget)
        ' The 9-digit precision lets a stored 10.05 match even if its last binary digits differ.
        Assert.Equal(10.05, d1.dUSL, 9)
        Assert.Equal(9.95, d1.dLSL, 9)
        Assert.Equal("", p.Characteristics(1).strUSL)
        Assert.Equal(strTrace, d1.GetTraceName(0))
        d1.Data.PopulateDataset()
        ' The second value is read only if GetNextRow finds a row; otherwise the 0 makes the
        ' comparison fail.
        Assert.Equal({10.02, 10.04}, {d1.Data(0), If(d1.Data.GetNextRow(), d1.Data(0), 0)})
        ' Both reports were renamed, so only the .1 and .002 copies are left to delete.
        For Each strExt In {".1", ".002"}
            IO.File.Delete(IO.Path.ChangeExtension(strFile, strExt))
        Next
    End Sub

    <Fact>
    Public Sub FailedPCDMISImportReleasesTheFile()
        Dim strFile = IO.Path.Combine(IO.Path.GetTempPath(), DbSetup.Unique("pcd") & ".txt")
        ' The DIM2 line holds only a name and a nominal, and ImportPCDMIS is expected to return
        ' False for it.
        IO.File.WriteAllLines(strFile, {"FILE: " & DbSetup.Unique("P") & " x 2024-01-02 10:00:00", "DIM2: D1 10.0"})
        Assert.False(DbSetup.Api().ImportPCDMIS(strFile))
        IO.File.WriteAllText(strFile, "")   ' a file still open for reading refuses writers
        IO.File.Delete(strFile)
    End Sub
End Class
