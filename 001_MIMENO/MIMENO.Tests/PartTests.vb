''' <summary>
''' Exercises parts and characteristics through their list objects. A new part gets an ID and is
''' found by name and by ID; after UpdateName, the old name finds nothing. A characteristic's
''' limits, target and name are written with the Update methods and read back after reloading by ID.
''' Delete removes it and leaves only the other one. Populate(0) lists the part's characteristics by
''' name, so B, C, A come back as A, B, C. Add on a loaded characteristic updates it rather than
''' copying it, and PopulateCharID leaves the variable passed in holding the requested
''' characteristic.
''' </summary>
Public Class PartTests
    <Fact>
    Public Sub AddsFindsAndRenamesAPart()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api)
        Assert.True(p.lPartID > 0)
        Assert.Equal(p.lPartID, api.Parts.Populate(p.strPartName).lPartID)

        Dim strName = DbSetup.Unique("R")
        Assert.True(p.UpdateName(strName))
        Assert.Equal(strName, api.Parts.Populate(p.lPartID).strPartName)
        Assert.Null(api.Parts.Populate(p.strPartName))
    End Sub

    <Fact>
    Public Sub AddsFindsLimitsAndDeletesCharacteristics()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "Width", "Bore")
        Dim c = p.Characteristics.Populate("Bore")
        Assert.Equal(p.lPartID, c.lPartID)
        Assert.Equal("Bore", p.Characteristics.Populate(CInt(c.ID)).strCharName)

        ' And, rather than AndAlso, makes all three updates run even if one fails.
        Assert.True(c.UpdateUSL(10.5) And c.UpdateLSL(9.5) And c.UpdateTarget(10))
        Assert.True(c.UpdateName("Bore2"))
        c = p.Characteristics.Populate(CInt(c.ID))
        Assert.Equal({10.5, 9.5, 10.0}, {c.dUSL, c.dLSL, c.dTarget})
        Assert.Equal("Bore2", c.strCharName)

        Assert.True(c.Delete())
        Assert.Null(p.Characteristics.Populate(CInt(c.ID)))
        Assert.Equal("Width", p.Characteristics.Populate(0).strCharName)
        Assert.Equal(1, p.Characteristics.Count)
    End Sub

    ''' <summary>Populate(0) is how the web site lists a part's characteristics.</summary>
    <Fact>
    Public Sub PopulateZeroListsAllOfThePartsCharacteristicsByName()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "B", "C", "A")
        p.Characteristics.Populate(0)
        Assert.Equal({"A", "B", "C"}, p.Characteristics.Cast(Of QACharacteristic).Select(Function(c) c.strCharName))
    End Sub

    <Fact>
    Public Sub AddingALoadedCharacteristicUpdatesIt()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "X")
        Dim c = p.Characteristics.Populate("X")
        c.dTarget = 4.5
        p.Characteristics.Add(c)
        Assert.Equal(4.5, p.Characteristics.Populate(0).dTarget)
        Assert.Equal(1, p.Characteristics.Count)
    End Sub

    <Fact>
    Public Sub PopulateCharIDHandsBackTheCharacteristic()
        Dim api = DbSetup.Api()
        Dim p = DbSetup.NewPart(api, "A", "B")
        Dim c = p.Characteristics.Populate("A"), lB = p.Characteristics.Populate("B").lCharID
        Assert.NotNull(api.Parts.PopulateCharID(lB, True, c))
        Assert.Equal("B", c.strCharName)
    End Sub
End Class
