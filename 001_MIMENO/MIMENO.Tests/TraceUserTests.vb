''' <summary>
''' Exercises traces and their codes, characteristic slots, privileges, users and the service seat.
''' Traces and privileges made here are found again by name, by ID or through an XML round trip. The
''' upload tests copy their rows into the second database, QAServer, expecting one new item per row
''' in row order. GetSlot links a trace to a characteristic's next slot. Users get a privilege ID
''' and distinct default passwords, and the service seat can be taken, refreshed and released, after
''' which a refresh fails.
''' </summary>
Public Class TraceUserTests
    <Fact>
    Public Sub AddsAndFindsTracesAndTheirCodes()
        Dim api = DbSetup.Api()
        Dim t = DbSetup.NewTrace(api)
        Assert.True(t.lTraceID > 0)
        Assert.Equal(t.lTraceID, api.Traces.Populate(t.strTraceName).lTraceID)
        Dim t2 As New QATrace(api.Traces)
        t2.Load(t.lTraceID)
        Assert.Equal(t.strTraceName, t2.strTraceName)

        For Each strCode In {"Red", "Blue"}
            Dim code As New clsTraceCode
            code.strCodeName = strCode
            t.TraceCodes.Add(code)
            ' Add gives each code its new ID at once.
            Assert.True(code.lTraceCodeID > 0)
        Next
        t.TraceCodes.Populate()
        ' Populate with no argument lists the codes in the order they were added. With a name it
        ' keeps only the matching code, and none for an unknown name.
        Assert.Equal({"Red", "Blue"}, t.TraceCodes.Cast(Of clsTraceCode).Select(Function(c) c.strCodeName))
        t.TraceCodes.Populate("Blue")
        Assert.Equal("Blue", t.TraceCodes.Cast(Of clsTraceCode).Single().strCodeName)
        t.TraceCodes.Populate("Green")
        Assert.Equal(0, t.TraceCodes.Count)
    End Sub

    ''' <summary>The web site's data upload links each trace to a characteristic through GetSlot.</summary>
    <Fact>
    Public Sub GetSlotLinksANewTraceToTheNextSlot()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "X")
        Dim c = p.Characteristics(0)
        Dim t1 = DbSetup.NewTrace(api), t2 = DbSetup.NewTrace(api)
        ' Without the second argument GetSlot only looks up, so an unlinked trace gives 0. With
        ' True it links the trace: t1 takes slot 1 and t2 slot 2.
        Assert.Equal(0, c.GetSlot(t1.lTraceID))
        Assert.Equal(1, c.GetSlot(t1.lTraceID, True))
        Assert.Equal(2, c.GetSlot(t2.lTraceID, True))

        c = p.Characteristics.Populate(CInt(c.ID))
        Assert.Equal(2, c.GetTraceCount())
        ' After reloading, asking again for t2 returns its slot 2 and the count stays 2, so no
        ' second link is made.
        Assert.Equal(2, c.GetSlot(t2.lTraceID, True))
        Assert.Equal(2, c.GetTraceCount())
    End Sub

    <Fact>
    Public Sub UploadAddsEachTraceRowAsItsOwnTrace()
        Dim api = DbSetup.Api()
        Dim t1 = DbSetup.NewTrace(api), t2 = DbSetup.NewTrace(api)
        Dim ds = api.Traces.PopulateDataset("SELECT * FROM [Trace] WHERE TraceID IN (" & t1.lTraceID & "," & t2.lTraceID & ") ORDER BY TraceID", New DataSet)
        Dim srv = DbSetup.Api("QAServer")
        ' Upload returns how many rows it stored and leaves srv.Traces holding the uploaded traces
        ' in row order.
        Assert.Equal(2, srv.Traces.Upload(ds))
        Assert.Equal({t1.strTraceName, t2.strTraceName}, srv.Traces.Cast(Of QATrace).Select(Function(t) t.strTraceName))
    End Sub

    <Fact>
    Public Sub AddsAPrivilegeAndAUserHoldingIt()
        Dim api = DbSetup.Api()
        Dim priv As New QAPriv(api.Privileges)
        priv.Name = DbSetup.Unique("PR")
        priv("Admin") = 1
        api.Privileges.Add(priv)
        Dim found = api.Privileges.Populate(priv.Name)
        Assert.True(found.ID > 0)
        ' PopulateAdmin is expected to return a positive number once a privilege with Admin set to
        ' 1 exists.
        Assert.True(api.Privileges.PopulateAdmin() > 0)

        Dim u As New QAUser(api)
        u.Defaults()
        u.UserName = DbSetup.Unique("U")
        u.PrivID = found.ID
        u.UserID = u.Save(True)
        Assert.Equal(found.ID, api.Users.Populate(u.UserName).PrivID)
        ' Populate by ID returns True and fills the list, so Users(0) is that user.
        Assert.True(api.Users.Populate(u.UserID))
        Assert.Equal(u.UserName, api.Users(0).UserName)
    End Sub

    <Fact>
    Public Sub PrivilegesReadBackTheXmlTheyWrite()
        Dim api = DbSetup.Api()
        Dim priv As New QAPriv(api.Privileges)
        priv.Name = DbSetup.Unique("PR")
        api.Privileges.Add(priv)
        Dim xml = api.Privileges.LoadXML()
        ' Clearing first means that whatever the list holds after PopulateXML came from the XML.
        api.Privileges.Clear()
        Assert.Equal(1, api.Privileges.PopulateXML(xml))
        Assert.Equal(priv.Name, api.Privileges(0).Name)
    End Sub

    <Fact>
    Public Sub UploadAddsEachPrivilegeRowAsItsOwnPrivilege()
        Dim api = DbSetup.Api()
        Dim astrNames = {DbSetup.Unique("PR"), DbSetup.Unique("PR")}
        For Each strName In astrNames
            Dim priv As New QAPriv(api.Privileges)
            priv.Name = strName
            api.Privileges.Add(priv)
        Next
        Dim ds = api.Privileges.PopulateDataset("SELECT * FROM [Privilege] WHERE PrivName IN ('" & String.Join("','", astrNames) & "') ORDER BY PrivID", New DataSet)
        Dim srv = DbSetup.Api("QAServer")
        Assert.Equal(2, srv.Privileges.Upload(ds))
        Assert.Equal(astrNames, srv.Privileges.Cast(Of QAPriv).Select(Function(p) p.Name))
    End Sub

    <Fact>
    Public Sub NewUsersShareNoPassword()
        Dim api = DbSetup.Api()
        Dim u1 As New QAUser(api), u2 As New QAUser(api)
        u1.Defaults()
        u2.Defaults()
        Assert.NotEqual(u1("Password"), u2("Password"))
    End Sub

    ''' <summary>The task manager's seat: one Service row, Running while held.</summary>
    <Fact>
    Public Sub TakesUpdatesAndReleasesTheServiceSeat()
        Dim api = DbSetup.Api()
        Assert.True(api.Users.AddServerLicense())
        Assert.True(api.Users.UpdateServerLicense())
        Assert.True(api.Users.ClearServerLicense())
        ' Once the seat is cleared there is nothing to refresh, so UpdateServerLicense returns
        ' False.
        Assert.False(api.Users.UpdateServerLicense())

        Assert.True(api.Users.AddServerLicense())
        api.Users.Populate()
        ' While the seat is held, exactly one user row has both Service and Running nonzero.
        Assert.Single(api.Users.Cast(Of QAUser).Where(Function(u) CInt(u("Service")) <> 0 And CInt(u("Running")) <> 0))
        Assert.True(api.Users.ClearServerLicense())
    End Sub
End Class
