Imports System.Xml

Public Class XmlChartTests
    <Fact>
    Public Sub PartXmlExportsAndImportsItsCharacteristics()
        Dim api As New clsQADatabase(True)
        Dim prt As QAPart = DbSetup.NewPart(api, "Bore", "Depth")
        ' The part and its characteristics are reloaded so that getXML exports what the database
        ' holds.
        prt = api.Parts.Populate(prt.lPartID)
        prt.Characteristics.Populate()
        Dim xml As XmlElement = prt.getXML()
        Assert.Equal("Part", xml.Name)
        Assert.Equal(prt.strPartName, xml("PartName").InnerText)
        Assert.Equal({"Bore", "Depth"}, xml.SelectNodes("Characteristics/Characteristic/CharName").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        ' Import restores what was exported: the part's fields, and its characteristics' rows.
        prt.UpdateName(prt.strPartName & "x")
        ' The USL is kept before it is changed to 11. After the import, Bore's USL must equal this
        ' kept value, so setXML and Save rewrote the characteristic row from the XML.
        Dim dUSL As Double = prt.Characteristics(0).dUSL
        prt.Characteristics(0).UpdateUSL(11)
        ' A fresh QAPart on the same collection, filled only from the exported element.
        Dim copy As New QAPart(api.Parts)
        Assert.True(copy.setXML(xml))
        ' Save returns a positive value when the row was written.
        Assert.True(copy.Save() > 0)
        Assert.Equal(2, copy.Characteristics.Count)
        Dim back As QAPart = api.Parts.Populate(prt.lPartID)
        Assert.Equal(prt.strPartName, back.strPartName)
        Assert.Equal(dUSL, back.Characteristics.Populate("Bore").dUSL)

        Dim chars As XmlElement = api.Parts.GetPartCharsXML()
        ' GetPartCharsXML lists each part as a Part element with a PartName attribute. Its
        ' characteristics are Characteristic children that carry CharName attributes.
        Dim node As XmlNode = chars.SelectSingleNode("Part[@PartName='" & prt.strPartName & "']")
        Assert.Equal({"Bore", "Depth"}, node.SelectNodes("Characteristic/@CharName").Cast(Of XmlNode).Select(Function(n) n.Value))
    End Sub

    <Fact>
    Public Sub PartXmlKeepsMarkupCharactersOfAField()
        Dim api As New clsQADatabase(True)
        Dim prt As QAPart = api.Parts.Populate(DbSetup.NewPart(api).lPartID)
        ' An ampersand and angle brackets must come back unchanged after the getXML and setXML
        ' round trip.
        prt.Description = "Nut & bolt <M8>"
        Dim copy As New QAPart(api.Parts)
        Assert.True(copy.setXML(prt.getXML()))
        Assert.Equal(prt.Description, copy.Description)
    End Sub

    <Fact>
    Public Sub PartCharsXmlOfAnEmptyFolderIsAnEmptyList()
        ' The argument names a folder that has no parts. The result is still the root element
        ' Parts, just with no children.
        Dim chars As XmlElement = New clsQADatabase(True).Parts.GetPartCharsXML(987654)
        Assert.Equal("Parts", chars.Name)
        Assert.False(chars.HasChildNodes)
    End Sub

    <Fact>
    Public Sub ChartIsFilledFromTheData()
        Dim api As New clsQADatabase(True)
        Dim prt As QAPart = DbSetup.NewPart(api, "Bore")
        Dim chr As QACharacteristic = prt.Characteristics.Populate("Bore")
        For Each d As Double In {10.1, 9.9, 10.3}
            ' Each reading is timed d minutes from now, so the times come out as now+10.1, now+9.9
            ' and now+10.3 minutes.
            Assert.True(chr.AddData(d.ToString, Now.AddMinutes(d).ToString, "1", New ArrayList))
        Next
        ' The characteristic is reloaded so that the chart reads the stored data, not the object
        ' that added it.
        chr = prt.Characteristics.Populate("Bore")
        Dim xDraw As XDocument = Nothing, xStat As XDocument = Nothing
        ' PopulateChart fills both ByRef documents and returns the drawing document as text.
        Dim strDraw As String = chr.PopulateChart(xDraw, xStat)
        Assert.Equal(xDraw.ToString, strDraw)
        ' The values come out as 9.9, 10.1, 10.3, not in the order they were added. This matches
        ' the order of their time stamps.
        Assert.Equal({"9.9", "10.1", "10.3"}, xDraw.Descendants("Item").Select(Function(x) x.Value))
    End Sub
End Class
