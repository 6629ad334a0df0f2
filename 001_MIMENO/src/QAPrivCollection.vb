''' <summary>
''' Keeps rows of the Privilege table as a list of QAPriv objects and moves them between the
''' database, DataSets and XML. Each Populate variant clears the list, builds a SELECT and passes it
''' to PopulatePrivs. PopulatePrivs either fills a caller's DataSet or reads rows one at a time into
''' new QAPriv items. LoadXML writes the PRIVS/Priv/ID/Name shape that PopulateXML reads back. The
''' upload path runs in order: GetUpload returns rows with Upload=0, MarkUpload flags them as sent,
''' and Upload merges rows from another database by matching the sender's PrivID against the local
''' SourceID.
''' </summary>
Public Class QAPrivCollection
    Inherits clsQACollection
    Public Sub New()
        ' These table and field names are reused by the SQL strings built below, so they must
        ' match the database columns.
        mstrTable = "Privilege"
        mstrFieldID = "PrivID"
        mstrFieldName = "PrivName"
        mstrSQLALL = "SELECT * FROM [Privilege];"
    End Sub
#Region "QAPrivCollection"
    ''' <summary>
    ''' Only adds to the in-memory list and writes nothing to the database, which is why the loaders
    ''' use it for rows that already exist.
    ''' </summary>
    Friend Sub AddToCollection(obj As QAPriv)
        List.Add(obj)
    End Sub

    ''' <summary>
    ''' Parent is set before Save so the object belongs to this collection while saving. The item
    ''' joins the list whatever Save returns.
    ''' </summary>
    Public Sub Add(obj As QAPriv)
        obj.Parent = Me
        obj.Save(True)
        AddToCollection(obj)
    End Sub

    ' Public Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As QAPriv
        Get
            ' Throws if index is outside the list or the element is not a QAPriv.
            Return CType(List(index), QAPriv)
        End Get
    End Property
    ' Public Function
    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean
        ' Clearing first makes a repeated call replace earlier results rather than add to them.
        Clear()
        ' An ID of zero or less, the default, selects every row; lID=7 gives "SELECT * FROM
        ' Privilege WHERE PrivID=7;".
        Dim strSQL As String = "SELECT * FROM " & mstrTable + IIf(lID > 0, " WHERE " & mstrFieldID & "=" & lID.ToString & ";", ";")
        Return PopulatePrivs(strSQL)
    End Function
    'Public Function
    Public Function Populate(strName As String) As QAPriv
        ' Any error jumps to the exit label and returns Nothing, the same result as no match.
        On Error GoTo PopulateName_Exit
        Dim ret As QAPriv = Nothing
        Clear()
        ' Doubling single quotes keeps a name such as Admin's inside the literal:
        ' PrivName='Admin''s'.
        Dim strSQL As String = "SELECT * FROM " & mstrTable & " WHERE " & mstrFieldName & "='" & Replace(strName, "'", "''") & "';"

        ' When several rows share the name, the first row read is returned, and the list still
        ' holds all of them.
        If PopulatePrivs(strSQL) And (Count > 0) Then
            ret = CType(List(0), QAPriv)
        End If

PopulateName_Exit:
        Return ret
    End Function
#End Region
#Region "QAPrivCollection"
    Public Function PopulateAdmin() As Int64
        On Error GoTo L0
        Dim lPriv As Int64 = 0
        Clear()
        ' Ordering by PrivID makes the result the lowest-numbered privilege with a nonzero Admin
        ' flag; 0 comes back when there is none or on error.
        Dim strSQL As String = "SELECT * FROM " & mstrTable & " WHERE Admin<>0 ORDER BY " & mstrFieldID
        If PopulatePrivs(strSQL) AndAlso (Count > 0) Then
            lPriv = Me(0).ID
        End If
L0:
        Return lPriv
    End Function
    ''' <summary>
    ''' Runs the caller's SQL unchanged, and each returned row is loaded as a QAPriv.
    ''' </summary>
    Public Function PopulateSQL(strSQL As String) As Boolean
        Clear()
        Return PopulatePrivs(strSQL)
    End Function
    ''' <summary>
    ''' Fills ds instead of the list, which is cleared and left empty. ds must not be Nothing
    ''' because its name is set before the query. Nothing is returned on error.
    ''' </summary>
    Public Overrides Function PopulateDataset(strSQL As String, ByRef ds As System.Data.DataSet) As System.Data.DataSet
        On Error GoTo L0
        Clear()
        ds.DataSetName = root.Sundry.DatabaseName
        PopulatePrivs(strSQL, ds)
        Return ds
L0:
        DB.dm("clsQAPrivCollection::PopulateDataset::Error: " & Err.Description, True)
        Return Nothing
    End Function
    ''' <summary>
    ''' Appends without clearing the list. Returns the count of Priv nodes added, or 0 on any error,
    ''' such as a missing ID or Name child or a non-numeric ID. Items added before such an error
    ''' stay in the list.
    ''' </summary>
    Public Function PopulateXML(xmlParts As System.Xml.XmlElement) As Integer
        On Error GoTo PopulateXML_Error
        Dim iRet As Integer = 0
        Dim cnt As Integer = 0
        Dim node As System.Xml.XmlNode
        For Each node In xmlParts.SelectNodes("Priv")
            Dim strID As String = node.SelectSingleNode("ID").InnerText
            Dim strName As String = node.SelectSingleNode("Name").InnerText
            Dim lID As Integer = Integer.Parse(strID)
            Dim obj As New QAPriv(Me)
            obj.ID = lID
            obj.Name = strName
            AddToCollection(obj)
            cnt += 1
        Next
        Return cnt
PopulateXML_Error:
        Return iRet
    End Function

    ''' <summary>
    ''' Serialises the current list with tab indentation into a string. It then reparses that string
    ''' so callers get an XmlElement in the shape PopulateXML reads.
    ''' </summary>
    Public Function LoadXML(Optional lFolderID As Long = 0) As System.Xml.XmlElement
        Dim xsSubmit As New System.Xml.XmlWriterSettings()
        xsSubmit.Indent = True
        xsSubmit.IndentChars = ChrW(9)
        xsSubmit.OmitXmlDeclaration = False
        Dim sbFolder As New System.Text.StringBuilder()
        Dim xwFolder As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sbFolder, xsSubmit)
        With xwFolder
            .WriteStartDocument()
            .WriteStartElement("PRIVS")
            For Each obj As QAPriv In List
                .WriteStartElement("Priv")
                .WriteElementString("ID", obj.ID.ToString())
                .WriteElementString("Name", obj.Name)
                .WriteEndElement()
            Next
            .WriteEndElement()
            .WriteEndDocument()
            .Flush()
        End With
        Dim xmlFolder As New System.Xml.XmlDocument()
        xmlFolder.LoadXml(sbFolder.ToString())
        Return xmlFolder.DocumentElement
    End Function
#End Region
#Region "QAPrivCollection - UPLOAD"
    ''' <summary>
    ''' Rows with PrivID&gt;0 and Upload=0 are the ones not yet sent; they are loaded into ds, not
    ''' into the list.
    ''' </summary>
    Public Function GetUpload(ByRef ds As DataSet) As System.Data.DataSet
        On Error GoTo L0
        Dim strSQL As String = _
            "SELECT * " & _
            "FROM [Privilege] " & _
            "WHERE [Privilege].[PrivID]>0 " & _
            "AND [Privilege].[Upload]=0;"
        Return PopulateDataset(strSQL, ds)
L0:
        DB.dm("clsQAPrivCollection::GetUpload::Error: " & Err.Description, True)
        Return Nothing
    End Function
    ''' <summary>
    ''' Flags every row still at Upload=0, including any added after GetUpload ran, so call it only
    ''' once the GetUpload rows have been sent. Returns DB.Update's result, or False on error.
    ''' </summary>
    Public Function MarkUpload() As Boolean

        On Error GoTo L0
        Dim strDate As String

        Dim bRet As Boolean = False

        strDate = CStr(Now())
        strDate = DB.WrapSQLDate(strDate)
        Dim strSQL As String = "UPDATE [Privilege] SET [Privilege].[Upload]=1, [Privilege].[UploadDate]=" & strDate & " WHERE [Privilege].[Upload]=0;"
        Return DB.Update(strSQL)
L0:
        DB.Log("Error in clsQAUserCollection::MarkUpload: " + Err.Description, True, 1)
        Return bRet

    End Function
    ''' <summary>
    ''' Merges every row of every table in ds and returns how many rows were saved. On error it
    ''' returns 0, although rows saved before the error stay saved.
    ''' </summary>
    Public Function Upload(ds As System.Data.DataSet, Optional ByRef strDebug As String = Nothing) As Integer
        On Error GoTo L0
        Dim iRet As Integer = 0
        Dim strMessage As String = ""
        Dim cnt As Integer = 0
        Dim obj As QAPriv
        Dim table As System.Data.DataTable
        Dim row As System.Data.DataRow

        For Each table In ds.Tables
            For Each row In table.Rows
                obj = New QAPriv(Me)
                If obj.Load(table, row) Then
                    ' need a priv to know if we update or add records
                    Dim lPrivID As Long = obj.ID
                    Dim bAdd As Boolean = True
                    ' create an SQL statement to use the appropriate primary key
                    Dim strSQL As String = "SELECT PrivID FROM Privilege WHERE SourceID=" & lPrivID.ToString()
                    Dim sel As New QASelect(DB)
                    sel.Execute(strSQL)
                    ' Suppose sender PrivID 12 is already stored locally as PrivID 40 with
                    ' SourceID 12. The object then takes PrivID 40 and SourceID 12 and goes down
                    ' the edit path.
                    If sel.HasRecords Then
                        ' editing existing Privilege
                        sel.Read()
                        Dim lSourceID As Long = lPrivID
                        lPrivID = sel.Value("PrivID")
                        obj.Item("PrivID") = lPrivID
                        obj.Item("SourceID") = lSourceID
                        strMessage = "Upload: (Edit) PrivID: " + lPrivID.ToString + " SourceID: " + lSourceID.ToString
                        If strDebug IsNot Nothing Then strDebug += strMessage
                        DB.dm(strMessage, True)
                        bAdd = False
                    Else
                        ' adding a new Privilege
                        obj.Item("SourceID") = lPrivID
                        strMessage = "Upload: (Add) PrivID: " & lPrivID.ToString
                        If strDebug IsNot Nothing Then strDebug += strMessage
                        DB.dm(strMessage, True)
                    End If
                    sel.Close()
                    ' save the record to the database
                    If obj.Save(bAdd) Then
                        ' if successful, add the saved privilege to the collection
                        AddToCollection(obj)
                        cnt += 1
                        strMessage = "clsQAPrivCollection::Upload: " & obj.Name
                        If strDebug IsNot Nothing Then strDebug += strMessage
                        DB.Log(strMessage, True, 1)
                    Else
                        strMessage = "clsQAPrivCollection::Upload: call to clsQAPriv::Save returned FALSE"
                        If strDebug IsNot Nothing Then strDebug += strMessage
                        DB.Log(strMessage, True, 1)
                    End If
                End If
            Next
        Next

        obj = Nothing
        Return cnt
L0:
        strMessage = "Error in clsQAPrivCollection::Upload: " + Err.Description
        If strDebug IsNot Nothing Then strDebug += strMessage
        DB.Log(strMessage, True, 1)
        Return iRet
    End Function
#End Region
#Region "QAPrivCollection - Private"
    ''' <summary>
    ''' Hook for the base class; it routes straight to PopulatePrivs.
    ''' </summary>
    Friend Overrides Function PopulateItems(strSQL As String, Optional ByVal ds As System.Data.DataSet = Nothing) As Boolean
        Return PopulatePrivs(strSQL, ds)
    End Function

    ''' <summary>
    ''' With a DataSet, QASelect fills it and no QAPriv objects are built. Without one, each row
    ''' read becomes a QAPriv in the list. Returns True on success, or False after logging an error.
    ''' </summary>
    Private Function PopulatePrivs(strSQL As String, Optional ByVal ds As System.Data.DataSet = Nothing) As Boolean
        On Error GoTo L2
        Dim ret As Boolean = False
        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, ds)
        If ds IsNot Nothing Then
            sel.Close()
            Return True
        End If
        While sel.Read()
            Dim obj As New QAPriv(Me)
            obj.Load(sel)
            AddToCollection(obj)
            obj = Nothing
        End While
        sel.Close()
        Return True
L2:
        ' The reader is closed on the error path as well.
        sel.Close()
        DB.dm("clsQAPrivCollection::PopulatePrivs::Error: " + Err.Description, True)
        Return ret
    End Function
#End Region
End Class
