''' <summary>
''' Base for the typed collections. Derived classes set the table and field-name strings, and their
''' PopulateItems override fills the list from a query; the base PopulateItems does nothing and
''' returns False. root must be assigned before DB is used, because DB is read through it. The
''' folder helpers read the group table named by mstrTableGroup, where each row points to its parent
''' through GroupID. They return child folders as an XML element or a comma-separated string, or
''' return a folder's name or parent ID. LoadXML_Base fills the list from one folder and serialises
''' each item's ID and Name.
''' </summary>
Public Class clsQACollection
    Inherits System.Collections.CollectionBase

    Private mroot As clsQADatabase

    ''' <summary>
    ''' Derived classes set these table and column names in their constructors, and every query here
    ''' joins them into SQL. The three group names must be non-empty for the folder listing methods
    ''' to run.
    ''' </summary>
    Friend mstrTable As String
    Friend mstrTableGroup As String
    Friend mstrFieldID As String
    Friend mstrFieldName As String
    Friend mstrFieldGroupID As String
    Friend mstrFieldGroupName As String
    Friend mstrSQLALL As String

    Friend Property root() As clsQADatabase
        Get
            root = mroot
        End Get
        Set(ByVal value As clsQADatabase)
            mroot = value
        End Set
    End Property

    Friend ReadOnly Property DB() As clsDBSupport
        Get
            ' This throws if root was never assigned.
            DB = root.DB
        End Get
    End Property

    Public Overridable Function PopulateDataset(ByVal strSQL As String, ByRef ds As DataSet) As DataSet
        Clear()
        ' The DataSet is named after the database name held in the root's Sundry settings.
        ds.DataSetName = root.Sundry.DatabaseName
        PopulateItems(strSQL, ds)
        PopulateDataset = ds
    End Function

    Public Overridable Function PopulateDataset(ByVal lID As Integer, ByRef ds As DataSet) As DataSet
        Dim strSQL As String
        Clear()
        ' For example, table Analysis, field AnalysisID and ID 7 give SELECT * FROM [Analysis]
        ' WHERE [Analysis].[AnalysisID]=7.
        strSQL = "SELECT * FROM [" & mstrTable & "] WHERE [" & mstrTable & "].[" & mstrFieldID & "]=" & lID.ToString
        ds.DataSetName = root.Sundry.DatabaseName     ' DatabaseName
        PopulateItems(strSQL, ds)
        PopulateDataset = ds
    End Function

    Public Overridable Function PopulateFolder(ByVal lFolderID As Long) As Boolean
        'This function to be overridden
        'by companies, documents, characteristics
        'sharenames, & analyses
        'being the classes that may break out db folders
        'into a sub-tree structure
        Dim strSQL As String
        On Error GoTo PopulateFolder_Err
        Clear()
        ' Only the ID and name columns are queried.
        strSQL = "SELECT " & mstrFieldID & ", " & mstrFieldName & " FROM [" & mstrTable & "] " & "WHERE "
        ' A folder ID of zero or below selects every row with GroupID at or below that value, so 0
        ' covers root-level rows and negative groups; a positive ID must match exactly. For
        ' example, 0 gives GroupID <= 0 and 12 gives GroupID = 12.
        If lFolderID <= 0 Then
            strSQL &= "GroupID <= " & CStr(lFolderID) & " "
        Else
            strSQL &= "GroupID = " & CStr(lFolderID) & " "
        End If
        strSQL &= "ORDER BY " & mstrFieldName & ";"
        PopulateFolder = PopulateItems(strSQL, Nothing)
        Exit Function
PopulateFolder_Err:
        Exit Function

    End Function

    Friend Overridable Function PopulateItems(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        'each derived class must override this

        On Error GoTo PopulateItems_Err
        ' This exits at once with the default False, so without an override PopulateFolder returns
        ' False and leaves the list empty.
        Exit Function
PopulateItems_Err:
        Exit Function
    End Function

    Public Function GetFolderName(ByVal lFolderID As Integer) As String
        Dim strSQL As String
        Dim sel As QASelect
        On Error GoTo GetFolderName_Err
        GetFolderName = ""
        ' IDs below 1 are treated as the root and return an empty name without a query.
        If lFolderID >= 1 Then
            strSQL = "SELECT * FROM " & mstrTableGroup & " WHERE " & mstrFieldGroupID & "=" & lFolderID.ToString & ";"
            sel = New QASelect(DB)
            sel.Execute(strSQL)
            If sel.Read Then
                GetFolderName = CStr(sel.Value(mstrFieldGroupName))
            End If
            sel.Close()
        End If
GetFolderName_Exit:
        Exit Function
GetFolderName_Err:
        If sel IsNot Nothing Then sel.Close()
        Resume GetFolderName_Exit

    End Function

    Public Function GetParentFolderID(ByVal lFolderID As Integer) As Integer
        Dim strSQL As String
        Dim sel As QASelect
        On Error GoTo GetParentFolderID_Err
        GetParentFolderID = 0
        If lFolderID >= 1 Then
            strSQL = "SELECT GroupID FROM " & mstrTableGroup & " WHERE " & mstrFieldGroupID & "=" & lFolderID.ToString & ";"
            sel = New QASelect(DB)
            sel.Execute(strSQL)
            If sel.Read Then
                ' The parent is the folder row's GroupID; if the row is missing, the result stays
                ' 0.
                GetParentFolderID = sel.ValueInt32("GroupID")
            End If
            sel.Close()
        End If
GetParentFolderID_Exit:
        Exit Function
GetParentFolderID_Err:
        Resume GetParentFolderID_Exit

    End Function

    Public Function GetCompanyFolders(ByVal lCompanyID As Integer, Optional ByVal lFolderID As Integer = 0) As Xml.XmlElement
        'generates the Folders that are stored for a specific Company
        'WE DO NOT RETURN FOLDERS FOR ALL COMPANIES, just this company!
        Dim settings As Xml.XmlWriterSettings
        Dim builder As System.Text.StringBuilder
        Dim write As Xml.XmlWriter
        Dim strSQL As String
        Dim sel As QASelect
        Dim nFolderID As Integer
        Dim strFolderName As String
        Dim nPtr As Integer
        Dim xmldoc As Xml.XmlDocument
        On Error GoTo GetCompanyFolders_Err
        GetCompanyFolders = Nothing
        ' Without the group table and field names, the method returns Nothing before touching the
        ' database.
        If mstrTableGroup.Length < 1 _
            Or mstrFieldGroupID.Length < 1 _
            Or mstrFieldGroupName.Length < 1 Then Exit Function
        settings = New Xml.XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ControlChars.Tab
        settings.OmitXmlDeclaration = False

        builder = New System.Text.StringBuilder()
        write = Xml.XmlWriter.Create(builder, settings)
        write.WriteStartDocument()              '<?xml version="1.0" encoding="UTF-8" ?>
        write.WriteStartElement("Folders")      '<Root>
        ' Only direct children of lFolderID that belong to the given company are listed, sorted by
        ' folder name.
        strSQL = "SELECT * FROM " & mstrTableGroup & " WHERE GroupID=" & lFolderID.ToString & " AND CompanyID=" & lCompanyID.ToString & " ORDER BY " & mstrFieldGroupName & ";"
        sel = New QASelect(DB)
        sel.Execute(strSQL)
        nPtr = 0
        ' Each row becomes a Folder element with ID and Name attributes under the Folders root.
        Do While sel.Read
            nFolderID = sel.ValueInt32(mstrFieldGroupID)
            strFolderName = CStr(sel.Value(mstrFieldGroupName))
            write.WriteStartElement("Folder")  '<Item>
            write.WriteAttributeString("ID", nFolderID.ToString)
            write.WriteAttributeString("Name", strFolderName)
            write.WriteEndElement()             '</Item>
            nPtr += 1
        Loop
        sel.Close()
        write.WriteEndElement()                 '</Root>
        write.WriteEndDocument()
        write.Flush()
        ' The writer's text is parsed into a new XmlDocument so the caller gets an element. Two
        ' matching folders give a Folders element with two Folder children.
        xmldoc = New Xml.XmlDocument()
        xmldoc.LoadXml(builder.ToString())
        GetCompanyFolders = xmldoc.DocumentElement
GetCompanyFolders_Exit:
        Exit Function
GetCompanyFolders_Err:
        ' The reader is closed on error, and the result stays Nothing.
        If sel IsNot Nothing Then sel.Close()
        Resume GetCompanyFolders_Exit

    End Function

    Public Function GetFolders(Optional ByVal lFolderID As Integer = 0) As Xml.XmlElement
        'generates the Folders that are stored for the QA database, sharename, document, or analyses
        Dim settings As Xml.XmlWriterSettings
        Dim builder As System.Text.StringBuilder
        Dim write As Xml.XmlWriter
        Dim strSQL As String
        Dim sel As QASelect
        Dim nFolderID As Integer
        Dim strFolderName As String
        Dim nPtr As Integer
        Dim xmldoc As Xml.XmlDocument
        On Error GoTo GetFolders_Err
        GetFolders = Nothing
        If mstrTableGroup.Length < 1 _
            Or mstrFieldGroupID.Length < 1 _
            Or mstrFieldGroupName.Length < 1 Then Exit Function
        settings = New Xml.XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ControlChars.Tab
        settings.OmitXmlDeclaration = False

        builder = New System.Text.StringBuilder()
        write = Xml.XmlWriter.Create(builder, settings)
        write.WriteStartDocument()              '<?xml version="1.0" encoding="UTF-8" ?>
        write.WriteStartElement("Folders")      '<Root>
        ' This is the same query as the company version but without the CompanyID filter.
        strSQL = "SELECT * FROM " & mstrTableGroup & " WHERE GroupID=" & lFolderID.ToString & " ORDER BY " & mstrFieldGroupName & ";"
        sel = New QASelect(DB)
        sel.Execute(strSQL)
        nPtr = 0
        Do While sel.Read
            nFolderID = sel.ValueInt32(mstrFieldGroupID)
            strFolderName = CStr(sel.Value(mstrFieldGroupName))
            write.WriteStartElement("Folder")  '<Item>
            write.WriteAttributeString("ID", nFolderID.ToString)
            write.WriteAttributeString("Name", strFolderName)
            write.WriteEndElement()             '</Item>
            nPtr += 1
        Loop
        sel.Close()
        write.WriteEndElement()                 '</Root>
        write.WriteEndDocument()
        write.Flush()
        xmldoc = New Xml.XmlDocument()
        xmldoc.LoadXml(builder.ToString())
        GetFolders = xmldoc.DocumentElement
GetFolders_Exit:
        Exit Function
GetFolders_Err:
        If sel IsNot Nothing Then sel.Close()
        Resume GetFolders_Exit

    End Function

    Public Function GetFoldersSTRING(Optional ByVal lFolderID As Integer = 0) As String
        'generates the folder structure
        Dim strSQL As String
        Dim sel As QASelect
        Dim nFolderID As Integer
        Dim nCount As Integer
        Dim str As String
        On Error GoTo GetFoldersSTRING_Err
        GetFoldersSTRING = ""
        If mstrTableGroup.Length < 1 _
            Or mstrFieldGroupID.Length < 1 _
            Or mstrFieldGroupName.Length < 1 Then Exit Function

        strSQL = "SELECT * FROM " & mstrTableGroup & " WHERE GroupID=" & lFolderID.ToString
        sel = New QASelect(DB)
        sel.Execute(strSQL)
        nCount = 0
        str = ""
        Do While sel.Read
            nFolderID = sel.ValueInt32(mstrFieldGroupID)
            ' Entries take the form Name[ID] joined by commas, for example North[3],South[5], in
            ' the order the query returns them, since there is no ORDER BY.
            str += IIf(str.Length > 0, ",", "") + sel.Value(mstrFieldGroupName) + "[" + nFolderID.ToString + "]"
            nCount += 1
        Loop
        sel.Close()
        GetFoldersSTRING = str
GetFoldersSTRING_Exit:
        Exit Function
GetFoldersSTRING_Err:
        If sel IsNot Nothing Then sel.Close()
        Resume GetFoldersSTRING_Exit

    End Function

    '=============================================================================='
    'XML EXPORT'
    '==========='
    Private Function SerializeDELETE() As Xml.XmlElement
        Dim settings As Xml.XmlWriterSettings
        Dim builder As System.Text.StringBuilder
        Dim write As Xml.XmlWriter
        Dim xmldoc As Xml.XmlDocument
        settings = New Xml.XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ControlChars.Tab
        settings.OmitXmlDeclaration = False

        builder = New System.Text.StringBuilder()
        write = Xml.XmlWriter.Create(builder, settings)
        write.WriteStartDocument()      '<?xml version="1.0" encoding="UTF-8" ?>
        write.WriteStartElement(mstrTable) '<Root>

        write.WriteEndElement()         '</Root>
        write.WriteEndDocument()
        write.Flush()
        xmldoc = New Xml.XmlDocument()
        xmldoc.LoadXml(builder.ToString())
        SerializeDELETE = xmldoc.DocumentElement

    End Function 'SerializeDELETE

    Public Overridable Function LoadXML_Base(Optional ByVal lFolderID As Long = 0) As Xml.XmlElement
        Dim settings As Xml.XmlWriterSettings
        Dim builder As System.Text.StringBuilder
        Dim write As Xml.XmlWriter
        Dim nCount As Integer
        Dim obj As QAObject
        Dim xmldoc As Xml.XmlDocument
        settings = New Xml.XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ControlChars.Tab
        settings.OmitXmlDeclaration = False

        builder = New System.Text.StringBuilder()
        write = Xml.XmlWriter.Create(builder, settings)
        write.WriteStartDocument()      '<?xml version="1.0" encoding="UTF-8" ?>
        ' The root is the upper-cased table name plus S (table Part gives PARTS), and each item
        ' element uses the table name as given.
        write.WriteStartElement(mstrTable.ToUpper & "S") '<Root>
        ' PopulateFolder clears the list first, so the output holds only items from lFolderID.
        nCount = CInt(IIf(PopulateFolder(lFolderID), List.Count, 0))
        ' For Each casts every entry to QAObject, so the list must hold only QAObject instances.
        For Each obj In List
            write.WriteStartElement(mstrTable) '<Item>
            write.WriteElementString("ID", obj.ID.ToString)
            write.WriteElementString("Name", obj.Name)
            write.WriteEndElement() '</Item>

        Next obj                        '</Root>
        write.WriteEndElement()
        write.WriteEndDocument()
        write.Flush()
        xmldoc = New Xml.XmlDocument()
        xmldoc.LoadXml(builder.ToString())
        LoadXML_Base = xmldoc.DocumentElement
    End Function

End Class
