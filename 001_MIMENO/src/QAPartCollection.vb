' Holds QAPart objects in the base collection's list and fills it from the Part table through
' several Populate variants. Each variant builds a SQL query and passes it to PopulateParts, which
' reads every row into a new part through QASelect. All of them except PopulateCharID clear the
' list first. Other methods read joined part/characteristic rows straight into a ListView,
' TreeView or XML, and export or import part lists as XML. An upload cycle also runs here:
' GetUpload fetches rows marked for upload, MarkUpload then flags those same rows as uploaded, and
' Upload writes incoming DataSet rows into this database, matching parts by SourceID. Add writes
' to the database before listing a part, while AddToCollection only lists it.
Imports System.Data
Imports System.Xml
Imports System.Windows.Forms

Partial Public Class QAPartCollection
    Inherits clsQACollection

    ''' <summary>
    ''' The group table and column names set here are required by GetPartCharsXML, which returns
    ''' Nothing if any of them is empty.
    ''' </summary>
    Public Sub New()
        mstrTable = "Part"
        mstrFieldID = "PartID"
        mstrFieldName = "PartName"
        mstrTableGroup = "PartGroup"
        mstrFieldGroupID = "PartGroupID"
        mstrFieldGroupName = "PartGroupName"
        mstrSQLALL = "SELECT * FROM [Part];"
    End Sub

    ''' <summary>
    ''' Adds to the in-memory list only. It is used for parts that already exist in the database.
    ''' </summary>
    Friend Sub AddToCollection(ByVal aPart As QAPart)
        Me.List.Add(aPart)
    End Sub

    ''' <summary>
    ''' The database insert runs first and has no error handler, so if it throws, the part is not
    ''' added to the list.
    ''' </summary>
    Public Sub Add(ByVal aPart As QAPart)
        DB.AddPartToDatabase(aPart)
        AddToCollection(aPart)
    End Sub

    ''' <summary>
    ''' An out-of-range index only writes a console message. A valid one removes the part from the
    ''' list and leaves its database row untouched.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)

        If (index > (Me.Count - 1)) Or (index < 0) Then 'Item doesn't exist
            Console.WriteLine("Can't remove this item")
            Exit Sub
        End If
        List.RemoveAt(index)

    End Sub

    ''' <summary>
    ''' An index outside 0..Count-1 raises from the underlying list.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal index As Integer) As QAPart
        Get
            Return CType(Me.List.Item(index), QAPart)
        End Get
    End Property

    ''' <summary>
    ''' Parts are appended without clearing. Parts and characteristics are matched by name, and
    ''' those this database lacks are added. Returns the number of parts read; a missing ID or Name
    ''' node or a non-integer ID ends the loop and returns 0, though parts already read stay in the
    ''' collection.
    ''' </summary>
    Public Function setXML(ByVal xmlParts As System.Xml.XmlElement) As Integer
        On Error GoTo L0
        Dim lValue As Integer = 0

        ' now the parts
        Dim i As Integer = 0
        For Each nodePart As XmlNode In xmlParts.SelectNodes("Part")
            '' fields
            Dim strID As String = nodePart.SelectSingleNode("ID").InnerText
            Dim strName As String = nodePart.SelectSingleNode("Name").InnerText
            ' The parse only checks that the ID is an integer; the exported number is not used
            ' afterwards. The part's ID comes from a name lookup in this database, so an entry
            ' with ID 12 named Shaft takes whatever ID Shaft has here.
            Dim plngID As Integer = Integer.Parse(strID)
            Dim prt As New QAPart(Me)
            prt.Name = strName
            prt.ID = DB.GetPartIDFromPartName(strName)
            ' An ID above zero means the name already exists, so the part is only listed.
            ' Otherwise Add inserts it into the database first.
            If prt.ID > 0 Then AddToCollection(prt) Else Add(prt)
            i += 1

            ' setup characteristics
            For Each xmlChar As XmlNode In nodePart.SelectNodes(".//Characteristics/Characteristic")
                Dim qaChar As New QACharacteristic(prt.Characteristics)
                Dim xmlName As XmlNode = xmlChar.SelectSingleNode(".//Name")
                ' A characteristic without a Name node is skipped.
                If xmlName IsNot Nothing Then
                    ' Characteristic IDs are resolved by name within this part, using the part ID
                    ' just resolved above.
                    qaChar.ID = DB.GetCharIDFromCharName(prt.ID, xmlName.InnerText)
                    qaChar.lPartID = prt.ID
                    qaChar.Name = xmlName.InnerText
                    prt.Characteristics.Add(qaChar)
                End If
            Next

        Next

        Return i

        Exit Function
L0:
        Return lValue
    End Function

    ''' <summary>
    ''' Produces &lt;PARTS&gt; with one &lt;Part&gt; per listed part, each holding ID, Name and a
    ''' Characteristics/Characteristic list of ID and Name. This is the per-part shape that setXML
    ''' reads from its "Part" children. There is no error handler, so exceptions reach the caller.
    ''' </summary>
    Public Function getXML(Optional ByVal lFolderID As Long = 0) As System.Xml.XmlElement

        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ChrW(9)
        settings.OmitXmlDeclaration = False

        Dim sb As New System.Text.StringBuilder
        Dim writer As XmlWriter = XmlWriter.Create(sb, settings)

        writer.WriteStartDocument()
        writer.WriteStartElement("PARTS")

        ' now the parts
        For Each prt As QAPart In Me.List

            writer.WriteStartElement("Part")

            '' fields
            writer.WriteElementString("ID", prt.ID.ToString)
            writer.WriteElementString("Name", prt.Name)

            ' setup characteristics
            writer.WriteStartElement("Characteristics")
            ' The part's characteristics are loaded here, before they are written.
            prt.Characteristics.Populate()
            For Each qaChar As QACharacteristic In prt.Characteristics
                writer.WriteStartElement("Characteristic")
                writer.WriteElementString("ID", qaChar.ID.ToString)
                writer.WriteElementString("Name", qaChar.Name)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()

            writer.WriteEndElement()

        Next

        writer.WriteEndElement()

        ' end document
        writer.WriteEndDocument()

        writer.Flush()

        Dim doc As New XmlDocument()
        doc.LoadXml(sb.ToString())

        Return doc.DocumentElement

    End Function

    ''' <summary>
    ''' Loads every part using the SQL from DB.GetPartSQL(0). If an error occurs, it falls through
    ''' and returns False.
    ''' </summary>
    Public Function Populate() As Boolean
        On Error GoTo L0
        Clear()
        Dim strSQL As String = DB.GetPartSQL(0)
        Return PopulateParts(strSQL)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' A folder of 0 or less matches every GroupID up to that value, so 0 also picks up parts with
    ''' GroupID -1. A positive folder matches exactly; for example, 5 gives "...WHERE Formula = 0
    ''' AND GroupID = 5 ORDER BY PartName;". Only rows with Formula 0 are loaded.
    ''' </summary>
    Public Overrides Function PopulateFolder(ByVal lFolderID As Long) As Boolean
        On Error GoTo L0
        Clear()
        Dim strSQL As String = "SELECT Part.* FROM Part WHERE Formula = 0 "
        If (lFolderID <= 0) Then
            strSQL &= "AND GroupID <= " & lFolderID & " "
        Else
            strSQL &= "AND GroupID = " & lFolderID & " "
        End If
        strSQL &= "ORDER BY PartName;"
        Return PopulateParts(strSQL)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Uses the same folder rule as PopulateFolder, limited to one CompanyID.
    ''' </summary>
    Public Function PopulateCompany(ByVal lCompanyID As Long, ByVal lFolderID As Long) As Boolean
        On Error GoTo L0
        Clear()
        Dim strSQL As String = "SELECT Part.* FROM Part WHERE Formula=0 AND CompanyID=" & lCompanyID
        If (lFolderID <= 0) Then
            strSQL &= " AND GroupID <= " & lFolderID
        Else
            strSQL &= " AND GroupID = " & lFolderID
        End If
        strSQL &= " ORDER BY PartName;"
        Return PopulateParts(strSQL)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Formula &gt;= 0 admits every row whose Formula is not negative. A lPartID of 0 means all
    ''' such parts; any other value means that single part.
    ''' </summary>
    Private Function GetPartSQL(Optional ByVal lPartID As Long = 0) As String
        Dim strSQL As String = "SELECT * FROM Part WHERE Formula >= 0 "
        If lPartID <> 0 Then
            strSQL &= "AND PartID = " & lPartID & " "
        End If
        strSQL &= "ORDER BY PartName;"
        Return strSQL
    End Function

    ''' <summary>
    ''' CInt raises an overflow for values outside the Integer range. This overload has no error
    ''' handler, so that exception reaches the caller.
    ''' </summary>
    Public Function Populate(ByVal lPartID As Long) As QAPart
        Return Populate(CInt(lPartID))
    End Function

    ''' <summary>
    ''' Returns the first loaded part, or Nothing. With lPartID 0 every part loads, and the first by
    ''' PartName is returned.
    ''' </summary>
    Public Function Populate(ByVal lPartID As Integer) As QAPart
        On Error GoTo L0
        Dim prt As QAPart = Nothing
        Dim strSQL As String
        Clear()
        strSQL = GetPartSQL(lPartID)
        If PopulateParts(strSQL) And Me.Count > 0 Then
            prt = CType(Me.List.Item(0), QAPart)
        End If
L0:
        Return prt
    End Function

    ''' <summary>
    ''' Unlike the other lookups, this one does not clear the list. Item 0 is the part that owns
    ''' lCharID only when the collection starts out empty.
    ''' </summary>
    Public Function PopulateCharID(ByVal lCharID As Integer, Optional ByVal bLoadChar As Boolean = True, Optional ByRef chr As QACharacteristic = Nothing) As QAPart
        On Error GoTo L0
        Dim prt As QAPart = Nothing
        Dim strSQL As String
        strSQL = "SELECT Part.* FROM Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID WHERE Characteristic.CharID=" & lCharID.ToString & ";"
        If PopulateParts(strSQL) And Me.Count > 0 Then
            prt = CType(Me.List.Item(0), QAPart)
            If bLoadChar = True Then
                With CType(Me.List.Item(0), QAPart)
                    .Characteristics.Populate(lCharID)
                    ' chr is filled only when the caller passes an existing object. That reference
                    ' is then replaced by the first characteristic that Populate(lCharID) loaded,
                    ' and passing Nothing leaves it Nothing.
                    If Not chr Is Nothing Then
                        chr = .Characteristics(0)
                    End If
                End With
            End If
        End If
L0:
        Return prt
    End Function

    Public Function PopulateSourceID(ByVal lSourceID As Integer) As QAPart
        On Error GoTo L0
        Dim prt As QAPart = Nothing
        Dim strSQL As String
        Clear()
        ' Finds the part that owns the characteristic carrying the given SourceID. If several rows
        ' match, the first one returned is used.
        strSQL = "SELECT Part.* FROM Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID WHERE Characteristic.SourceID=" & lSourceID.ToString & ";"
        If PopulateParts(strSQL) And Me.Count > 0 Then
            prt = CType(Me.List.Item(0), QAPart)
        End If
L0:
        Return prt
    End Function

    Public Function Populate(ByVal strPart As String) As QAPart
        On Error GoTo L0
        Dim prt As QAPart = Nothing
        Dim strSQL As String
        Clear()

        ' The name is resolved to an ID first, and the SQL is built from that ID.
        Dim lPartID As Integer = CInt(DB.GetPartIDFromPartName(strPart))

        strSQL = DB.GetPartSQL(lPartID)
        If PopulateParts(strSQL) And Me.Count > 0 Then
            prt = CType(Me.List.Item(0), QAPart)
        End If
L0:
        Return prt
    End Function

    ''' <summary>
    ''' The query must return Part rows that QAPart.Load can read. Errors give False.
    ''' </summary>
    Public Function PopulateSQL(ByVal strSQL As String) As Boolean
        On Error GoTo L0
        Clear()
        Return PopulateParts(strSQL)
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' With a DataSet supplied, PopulateParts fills only ds and creates no parts, so the collection
    ''' stays empty after Clear. ds must not be Nothing, because its name is set from the root's
    ''' database name.
    ''' </summary>
    Public Overrides Function PopulateDataset(ByVal strSQL As String, ByRef ds As DataSet) As DataSet
        Clear()
        ds.DataSetName = root.Sundry.DatabaseName
        PopulateParts(strSQL, ds)
        Return ds
    End Function

    ''' <summary>
    ''' Fills ds with the single Part row for lPartID, leaving the collection empty.
    ''' </summary>
    Public Overrides Function PopulateDataset(ByVal lPartID As Integer, ByRef ds As DataSet) As DataSet
        Clear()
        Dim strSQL As String = "SELECT * FROM [Part] WHERE [Part].[PartID]=" & lPartID.ToString
        ds.DataSetName = root.Sundry.DatabaseName
        PopulateParts(strSQL, ds)
        Return ds
    End Function

    ''' <summary>
    ''' Appends one item per part/characteristic pair without clearing lv. Because of the inner
    ''' join, parts that have no characteristics are left out. Each item's Tag holds the CharID as a
    ''' string, and an error returns False.
    ''' </summary>
    Public Function PopulateListView(ByRef lv As ListView) As Boolean
        On Error GoTo L0
        Dim strSQL As String
        strSQL = "SELECT Part.PartID, Part.PartName, Characteristic.CharID, Characteristic.CharName FROM Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID ORDER BY Part.PartName, Characteristic.CharName"
        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, Nothing)
        While sel.Read
            Dim lPartID As Integer = sel.Reader("PartID")
            Dim strPartName As String = sel.Reader("PartName")
            Dim lCharID As Integer = sel.Reader("CharID")
            Dim strCharName As String = sel.Reader("CharName")
            Dim oItem As New ListViewItem

            oItem.Text = strPartName
            oItem.SubItems.Add(strCharName)
            oItem.Tag = lCharID.ToString

            lv.Items.Add(oItem)
        End While
        sel.Close()
        Return True
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Appends to tv without clearing it. A part node already present is reused, and because of the
    ''' inner join, parts without characteristics get no node.
    ''' </summary>
    Public Function PopulateTreeView(ByRef tv As TreeView) As Boolean
        On Error GoTo L0
        Dim lValue As Boolean = False
        Dim strSQL As String
        strSQL = "SELECT Part.PartID, Part.PartName, Characteristic.CharID, Characteristic.CharName FROM Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID ORDER BY Part.PartName, Characteristic.CharName"
        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, Nothing)
        While sel.Read
            Dim lPartID As Integer = sel.Reader("PartID")
            Dim strPartName As String = sel.Reader("PartName")
            Dim lCharID As Integer = sel.Reader("CharID")
            Dim strCharName As String = sel.Reader("CharName")
            ' One node per part, keyed PART<id>, holding one CHAR<id> node per characteristic.
            If Not tv.Nodes.ContainsKey(TREE_PART & lPartID) Then tv.Nodes.Add(TREE_PART & lPartID, strPartName)
            tv.Nodes(TREE_PART & lPartID).Nodes.Add(TREE_CHAR & lCharID, strCharName)
        End While
        sel.Close()
        Return True
        Exit Function
L0:
        Return lValue
    End Function

    ' upload
    Public Function GetUpload(ByRef ds As DataSet) As DataSet
        On Error GoTo L0
        Dim strSQL As String = "SELECT * FROM [Part] WHERE [Part].[MarkUpload]<>0 AND [Part].[Upload]=0;"
        Return PopulateDataset(strSQL, ds)
        Exit Function
L0:
        DB.dm("clsQAPartCollection::GetUpload::Error: " & Err.Description, True)
    End Function

    ''' <summary>
    ''' Flags the same rows that GetUpload selects, so after this call GetUpload no longer returns
    ''' them. Call it only after the fetched data has been sent.
    ''' </summary>
    Public Function MarkUpload() As Boolean
        On Error GoTo L0
        Dim lValue As Boolean = False
        ' Assigning Now to a String formats it with the current culture before DB.WrapSQLDate
        ' wraps it for the SQL text.
        Dim strNow As String = Now()
        strNow = DB.WrapSQLDate(strNow)
        Dim strSQL As String = "UPDATE [Part] SET [Part].[Upload]=1, [Part].[UploadDate]=" & strNow & " WHERE [Part].[MarkUpload]<>0 AND [Part].[Upload]=0;"
        Return DB.Update(strSQL)
        Exit Function
L0:
        Return lValue
    End Function

    ''' <summary>
    ''' The shared loader behind every Populate variant; callers clear the list first where needed.
    ''' Without ds, each row becomes a new QAPart through Load and is appended. With ds, Execute
    ''' fills the DataSet and no parts are made. On error the reader is closed and False is
    ''' returned, and any parts already appended stay in the list.
    ''' </summary>
    Private Function PopulateParts(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        On Error GoTo L0
        Dim lValue As Boolean = False
        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, ds)
        If ds Is Nothing Then
            While sel.Read
                Dim prt As New QAPart(Me)
                prt.Load(sel)
                AddToCollection(prt)
                prt = Nothing
            End While
        End If
        sel.Close()
        Return True
        Exit Function
L0:
        sel.Close()
        Return lValue
    End Function

    ''' <summary>
    ''' Treats each row's PartID as the sender's ID and matches it against the local SourceID. For
    ''' example, incoming PartID 40 with a local row whose SourceID is 40 and PartID is 7 becomes
    ''' PartID 7 with SourceID 40 and is saved as an edit. With no match, SourceID is set to 40 and
    ''' the row is saved as an add. Rows that fail Load are skipped. The result is True only if at
    ''' least one save succeeded, and an error stops the loop with earlier saves kept.
    ''' </summary>
    Public Function Upload(ByVal ds As DataSet, ByRef strError As String) As Boolean
        On Error GoTo L0
        Dim lValue As Boolean = False

        Dim lCount As Integer = 0

        Dim prt As QAPart

        For Each dt As DataTable In ds.Tables
            For Each dr As DataRow In dt.Rows

                prt = New QAPart(Me)
                If prt.Load(dt, dr) Then

                    ' save the source ID
                    Dim lPartID As Long = prt.lPartID

                    ' if the item that comes in with a partid alraedy
                    ' has a sourceid equal to the partid here it is an edit
                    Dim bAdd As Boolean = True

                    Dim strSQL As String = "SELECT PartID FROM [Part] WHERE SourceID=" & lPartID.ToString
                    Dim sel As New QASelect(DB)
                    sel.Execute(strSQL, Nothing)
                    If sel.HasRecords Then
                        sel.Read()
                        ' reset the current part id to what is in the db table
                        Dim lSourceID As Long = lPartID
                        lPartID = sel.Value("PartID")
                        prt("PartID") = lPartID
                        prt("SourceID") = lSourceID
                        DB.dm("Upload: (Edit) PartID: " & lPartID.ToString & " SourceID: " & lSourceID.ToString, True)
                        bAdd = False
                    Else
                        ' else we are adding
                        prt("SourceID") = lPartID
                        DB.dm("Upload: (Add) PartID: " & lPartID.ToString, True)
                    End If
                    sel.Close()

                    If prt.Save(bAdd) Then
                        AddToCollection(prt)
                        lCount += 1
                        DB.Log("clsQAPartCollection::Upload: " & prt.strPartName, True, 1)
                    Else
                        DB.Log("clsQAPartCollection::Upload: call to clsQAPart::Save returned FALSE", True, 1)
                    End If
                End If
            Next
        Next

        prt = Nothing

        Return lCount > 0

        Exit Function
L0:
        DB.Log("Error in clsQAPartCollection::Upload: " & Err.Description, True, 1)
        Return lValue
    End Function

    Public Function GetPartCharsXML(Optional ByVal lFolderID As Integer = 0) As XmlElement
        On Error GoTo L0
        Dim lValue As XmlElement = Nothing

        ' Returns Nothing if any group name is empty, before any query runs.
        If (mstrTableGroup.Length < 1 Or mstrFieldGroupID.Length < 1 Or mstrFieldGroupName.Length < 1) Then Return lValue

        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ChrW(9)
        settings.OmitXmlDeclaration = False

        Dim sb As New System.Text.StringBuilder
        Dim writer As XmlWriter = XmlWriter.Create(sb, settings)

        writer.WriteStartDocument()
        writer.WriteStartElement("Parts")

        Dim strSQL As String = "SELECT Part.PartID, Part.PartName, Characteristic.CharID, Characteristic.CharName FROM Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID "
        ' Only a folder of exactly 0 uses "<=", so it includes negative GroupIDs. Any other value,
        ' including -1, must match exactly. This differs from PopulateFolder, where every value of
        ' 0 or less uses "<=".
        If lFolderID = 0 Then
            strSQL &= "WHERE Part.GroupID <= " & lFolderID.ToString & " "
        Else
            strSQL &= "WHERE Part.GroupID = " & lFolderID.ToString & " "
        End If
        strSQL &= "ORDER BY Part.PartName, Characteristic.CharName"

        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, Nothing)

        Dim lPartIDLast As Integer = 0
        Dim lCount As Integer = 0

        While sel.Read
            Dim lPartID As Integer = sel.ValueInt32("PartID")
            Dim strPartName As String = sel.Value("PartName")
            Dim lCharID As Integer = sel.ValueInt32("CharID")
            Dim strCharName As String = sel.Value("CharName")

            ' only create the HDR if this is a new folder
            If lPartIDLast <> lPartID Then
                ' end the hdr first IF THIS IS NOT THE VERY FIRST PASS
                If lPartIDLast > 0 Then
                    writer.WriteEndElement()
                End If

                ' create the HDR
                writer.WriteStartElement("Part")
                writer.WriteAttributeString("PartID", lPartID.ToString)
                writer.WriteAttributeString("PartName", strPartName)

            End If

            ' this is actually always an element
            writer.WriteStartElement("Characteristic")
            writer.WriteAttributeString("CharID", lCharID.ToString)
            writer.WriteAttributeString("CharName", strCharName)
            writer.WriteEndElement()

            lPartIDLast = lPartID
            lCount += 1
        End While
        sel.Close()

        ' end the last hdr
        If lPartIDLast > 0 Then writer.WriteEndElement()

        writer.WriteEndElement()
        writer.WriteEndDocument()
        writer.Flush()

        Dim doc As New XmlDocument()
        doc.LoadXml(sb.ToString())
        lValue = doc.DocumentElement
' The error path lands here as well and returns Nothing.
L0:
        Return lValue
    End Function

End Class
