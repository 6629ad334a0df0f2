Imports System.Windows.Forms

Public Class ViewTests
    <Fact>
    Public Sub ListViewGetsOneItemPerCharacteristic()
        ' Each Fact builds its own clsQADatabase and part, so no test depends on rows another one
        ' adds.
        Dim api As New clsQADatabase(True)
        Dim prt As QAPart = DbSetup.NewPart(api, "Bore", "Depth")
        Dim lv As New ListView
        Assert.True(api.Parts.PopulateListView(lv))
        ' The list may also hold rows of other parts, so only rows whose first column is this
        ' part's name are kept. Each characteristic gives one such row, in the order Bore, Depth.
        Dim items = lv.Items.Cast(Of ListViewItem).Where(Function(i) i.Text = prt.strPartName).ToList
        Assert.Equal({"Bore", "Depth"}, items.Select(Function(i) i.SubItems(1).Text))
        ' A row's Tag holds its characteristic ID as text, so the first row maps back to
        ' Characteristics(0).
        Assert.Equal(prt.Characteristics(0).ID.ToString, items(0).Tag)
    End Sub

    <Fact>
    Public Sub TreeViewGetsPartNodesWithCharacteristicNodes()
        Dim api As New clsQADatabase(True)
        Dim prt As QAPart = DbSetup.NewPart(api, "Bore", "Depth")
        Dim tv As New TreeView
        Assert.True(api.Parts.PopulateTreeView(tv))
        ' Nodes are found by key. A part node's Name is the part's Node() string, and its children
        ' are named by their characteristics' Node().
        Dim node As TreeNode = tv.Nodes(prt.Node())
        Assert.Equal(prt.strPartName, node.Text)
        Assert.Equal({"Bore", "Depth"}, node.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal(prt.Characteristics(1).Node(), node.Nodes(1).Name)
        ' GetNodeID turns a node name back into the part ID that built it.
        Assert.Equal(prt.lPartID, api.GetNodeID(node.Name))
    End Sub

    <Fact>
    Public Sub FolderXmlHoldsOnlyItemElements()
        Dim api As New clsQADatabase(True)
        Dim prt As QAPart = DbSetup.NewPart(api)
        Dim xml As Xml.XmlElement = api.Parts.LoadXML_Base()
        Assert.Contains(prt.strPartName, xml.SelectNodes("Part/Name").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
        ' Equal counts mean every child of the returned element is a Part element.
        Assert.Equal(xml.SelectNodes("Part").Count, xml.ChildNodes.Count)
    End Sub
End Class
