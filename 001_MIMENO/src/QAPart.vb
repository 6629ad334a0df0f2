' Represents one row of the Part table as an object whose field values sit in a field table set up
' by the base class, with typed properties that read and write those fields by column name. The
' constructor takes the owning collection and shares its database handle and root. Init then sets
' the table and column names, creates the characteristics child collection, builds the field table
' and finally the multi-data holder, in that order. Defaults seeds a new record, UpdateName writes
' the name straight to the database by ID, and setXML and getXML move fields and child
' characteristics to and from XML.
Imports System.Xml

Partial Public Class QAPart
    Inherits QAObject

    Friend mParent As QAPartCollection
    Private mChars As QACharCollection
    Private mData As QAMultiData = Nothing

#Region " Const "
    Private Const STR_FIELD_DESCRIPTION As String = "PartDescription"
    Private Const STR_FIELD_NOTE As String = "Note"
    Private Const STR_FIELD_IMAGE As String = "Image"
    Private Const STR_FIELD_WORKSETID As String = "WorksetID"
    Private Const STR_FIELD_ACTIVESTATUS As String = "ActiveStatus"
    Private Const STR_FIELD_COMPANYID As String = "CompanyID"
    Private Const STR_FIELD_GROUPID As String = "GroupID"
    Private Const STR_FIELD_PARTCHARLOADER As String = "PartCharLoader"
#End Region

    ''' <summary>
    ''' Gives the tree key for this part: the TREE_PART prefix followed by the ID. If that fails,
    ''' the function falls through to End Function and returns Nothing.
    ''' </summary>
    Public Overrides Function Node() As String
        On Error GoTo L0
        Return TREE_PART + ID.ToString
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' cParent must not be Nothing, because its DB is read here and its root is read in Init.
    ''' </summary>
    Public Sub New(ByVal cParent As QAPartCollection)
        mParent = cParent
        DB = mParent.DB
        Init()
    End Sub

    Private Sub Init()

        ' mstrTable also names the root element that getXML writes, so it must match the element
        ' name that callers of setXML supply.
        mstrTable = "Part"
        mstrFieldID = "PartID"
        mstrFieldName = "PartName"

        ' child elements
        mChars = New QACharCollection(Me)
        ' The characteristics share the owning collection's root object instead of holding a
        ' separate one.
        mChars.root = mParent.root

        ' build the collecton of fields from the database
        BuildTable()

        ' Created last, after BuildTable has set up the field table for this part.
        mData = New QAMultiData
        mData.Init(Me)

    End Sub

    ''' <summary>
    ''' Gives a new part a blank name and description and zero for every flag. If any SetValue
    ''' fails, the rest are silently left unset.
    ''' </summary>
    Public Sub Defaults()
        On Error GoTo L0
        mTable.SetValue("PartName", "")
        mTable.SetValue(STR_FIELD_DESCRIPTION, "")
        ' A GroupID of -1 puts the part outside every positive folder. PopulateFolder(0) still
        ' finds it, because a folder of 0 or less uses "GroupID <= folder", and -1 <= 0.
        mTable.SetValue(STR_FIELD_GROUPID, -1)
        mTable.SetValue(STR_FIELD_ACTIVESTATUS, 0)
        mTable.SetValue("Formula", 0)
        mTable.SetValue("Archive", 0)
        mTable.SetValue("Upload", 0)
        mTable.SetValue("MarkUpload", 0)
        mTable.SetValue("PartAccessControl", 0)
        mTable.SetValue(STR_FIELD_PARTCHARLOADER, 0)
        Exit Sub
L0:
    End Sub

#Region " Properties "

    Friend Property Parent() As QAPartCollection
        Get
            Return mParent
        End Get
        Set(ByVal value As QAPartCollection)
            mParent = value
        End Set
    End Property

    Public ReadOnly Property Characteristics() As QACharCollection
        Get
            Return mChars
        End Get
    End Property

    Public ReadOnly Property Data() As QAMultiData
        Get
            Return mData
        End Get
    End Property

    Public Property strPartName() As String
        Get
            Return Name
        End Get
        Set(ByVal Value As String)
            Name = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            ' Appending "" makes an unset (Nothing) field come back as an empty string rather than
            ' Nothing.
            Return Me(STR_FIELD_DESCRIPTION) + ""
        End Get
        Set(ByVal Value As String)
            Me(STR_FIELD_DESCRIPTION) = Value
        End Set
    End Property

    Public Property strNote() As String
        Get
            Return Me(STR_FIELD_NOTE) + ""
        End Get
        Set(ByVal Value As String)
            Me(STR_FIELD_NOTE) = Value
        End Set
    End Property

    Public Property strImage() As String
        Get
            Return Me(STR_FIELD_IMAGE) + ""
        End Get
        Set(ByVal Value As String)
            Me(STR_FIELD_IMAGE) = Value
        End Set
    End Property

    Public Property lWorksetID() As Integer
        Get
            ' These Integer properties depend on the stored field value converting implicitly to
            ' Integer.
            Return Me(STR_FIELD_WORKSETID)
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_WORKSETID) = Value
        End Set
    End Property

    Public Property lCompanyID() As Integer
        Get
            Return Me(STR_FIELD_COMPANYID)
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_COMPANYID) = Value
        End Set
    End Property

    Public Property lGroupID() As Integer
        Get
            Return Me(STR_FIELD_GROUPID)
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_GROUPID) = Value
        End Set
    End Property

    Public Property ActiveStatus() As Integer
        Get
            Return Me(STR_FIELD_ACTIVESTATUS)
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_ACTIVESTATUS) = Value
        End Set
    End Property

    Public Property lPartID() As Integer
        Get
            Return ID
        End Get
        Set(ByVal Value As Integer)
            ID = Value
        End Set
    End Property

    Public Property PartCharLoader() As Integer
        Get
            Return Me(STR_FIELD_PARTCHARLOADER)
        End Get
        Set(ByVal Value As Integer)
            Me(STR_FIELD_PARTCHARLOADER) = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes only the database row for lPartID and leaves the in-memory Name unchanged. Single
    ''' quotes are doubled so a name such as Bob's Part becomes 'Bob''s Part' in the SQL. It returns
    ''' True once DB.Update returns without error, whatever Update itself reports; any error is
    ''' logged and gives False.
    ''' </summary>
    Public Function UpdateName(ByVal strName As String) As Boolean
        On Error GoTo L0
        Dim lValue As Boolean = False
        Dim strSQL As String = "UPDATE [Part] SET PartName='" & Replace(strName, "'", "''") & "' WHERE PartID=" & lPartID.ToString
        DB.Update(strSQL)
        Return True
        Exit Function
L0:
        DB.Log("MIMENO::clsQAPart::UpdateName(): " & Err.Description, True, 1)
        Return lValue
    End Function

    ''' <summary>
    ''' For each field in the table, looks for a child element with exactly that field's name;
    ''' fields with no matching element keep their current value. Characteristics are appended to
    ''' the existing collection without clearing it, so a second call adds them again. It returns
    ''' False only when an error stops it, and values set before the error stay set.
    ''' </summary>
    Public Overrides Function setXML(ByVal xmlEl As System.Xml.XmlElement) As Boolean
        On Error GoTo L0
        Dim lValue As Boolean = False

        ' fields
        For Each i As QAField In mTable.FieldArray
            Dim strField As String = i.strField
            Dim nodeField As XmlNode = xmlEl.SelectSingleNode(strField)
            If nodeField IsNot Nothing Then
                ' InnerText is always a string, so the field takes the text form of the value.
                Me(strField) = nodeField.InnerText
            End If
        Next

        ' setup characteristics
        Dim lCount As Integer = 0
        For Each nodeChar As XmlNode In xmlEl.SelectNodes("Characteristics/Characteristic")
            ' Each characteristic is built with this part's collection as its parent, filled from
            ' its XML, then added.
            Dim qaChar As New QACharacteristic(Characteristics)
            qaChar.setXML(nodeChar)
            Characteristics.Add(qaChar)
            lCount += 1
        Next

        Return True

        Exit Function
L0:
        Return lValue
    End Function

    ''' <summary>
    ''' Writes a full document into a StringBuilder, re-parses it into a new XmlDocument and returns
    ''' that document's root. The caller therefore gets &lt;Part&gt; with the serialized fields and
    ''' a Characteristics/Characteristic list, the same shape setXML reads. There is no error
    ''' handler here, so exceptions reach the caller.
    ''' </summary>
    Public Overrides Function getXML() As System.Xml.XmlElement

        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = ChrW(9)
        settings.OmitXmlDeclaration = False

        Dim sb As New System.Text.StringBuilder
        Dim writer As XmlWriter = XmlWriter.Create(sb, settings)

        writer.WriteStartDocument()

        ' start with the parent tag AS IT'S BEING CALLED
        writer.WriteStartElement(mstrTable)

        ' write the guts
        mTable.Serialize(writer)

        ' now the characteristics
        writer.WriteStartElement("Characteristics")
        Dim qaChar As QACharacteristic
        ' Writes only the characteristics already loaded in memory. QAPartCollection.getXML, by
        ' contrast, calls Populate on each part's characteristics first.
        For Each qaChar In Characteristics
            writer.WriteStartElement("Characteristic")
            qaChar.getXML(writer)
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        ' end with root tag
        writer.WriteEndElement()

        ' end document
        writer.WriteEndDocument()

        ' Flush pushes buffered output into sb before it is read. Without it the text could be
        ' incomplete and LoadXml would fail.
        writer.Flush()

        Dim doc As New XmlDocument()
        doc.LoadXml(sb.ToString())

        Return doc.DocumentElement

    End Function

End Class
