' Keeps an in-memory list of QACharacteristic objects tied to at most one owner (a part, a workset
' or an analysis), which is chosen by the constructor and then tested by Populate. Every loading
' path clears the list and sends one SQL query through the private PopulateChars, which either
' builds a characteristic per row or, when a DataSet is passed, only fills that DataSet. Add and
' Upload save an item before appending it, and Upload matches incoming rows first by SourceID and
' then by name within the part. The root property must be set before any database call, since DB
' is read through it. clsDataTrace is a plain pair of trace ID and code name.
Option Explicit On

Public Class QACharCollection
    Inherits CollectionBase
    '####################################################################
    Private mPart As QAPart = Nothing                                   'Needed for lPartID data for Part
    ''' <summary>
    ''' Only one owner field is set by any constructor; Populate checks part, then workset, then
    ''' analysis, and Upload and the name lookup read mPart directly, so they need the part
    ''' constructor.
    ''' </summary>
    Private mWork As QAWorkset = Nothing
    Private mAnys As QAAnalysis = Nothing
	Private mroot As clsQADatabase
    Const STR_TABLE As String = "Characteristic"
    Const STR_FIELD_ID As String = "CharID"
    Const STR_FIELD_NAME As String = "CharName"
    Const STR_SQLALL As String = "SELECT * FROM [Characteristic];"
    '===[Constructor]==================================================
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal oPart As QAPart)
        MyBase.New()
        mPart = oPart
    End Sub
    Public Sub New(ByVal oWork As QAWorkset)
        MyBase.New()
        mWork = oWork
    End Sub
    Public Sub New(ByVal oAnys As QAAnalysis)
        MyBase.New()
        mAnys = oAnys
    End Sub
    '====[PROPERTIES]==================================================
	Friend Property root() As clsQADatabase
		Get
			root = Me.mroot
		End Get
		Set(value As clsQADatabase)
			mroot = value
		End Set
    End Property
	''' <summary>
	''' Reads through root without a check, so a collection whose root was never assigned fails on
	''' its first database access.
	''' </summary>
	Friend ReadOnly Property DB() As clsDBSupport
		Get
			DB = Me.root.DB
		End Get
    End Property
    ' ==[Methods]======================================================
    Friend Sub AddToCollection(ByVal aChar As QACharacteristic)
		aChar.Parent = Me
		List.Add(aChar)
    End Sub
    Public Sub Add(ByVal aChar As QACharacteristic)
        aChar.Parent = Me
        ' The item is saved before it joins the collection: a new one (ID 0) is inserted and takes
        ' its new ID, an existing one is updated.
        If aChar.ID <= 0 Then aChar.ID = aChar.Save(True) Else aChar.Save(False)
        Me.AddToCollection(aChar)
    End Sub
    ''' <summary>
    ''' An out-of-range index only writes a console message; nothing is thrown and the list is
    ''' unchanged.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        ' Check to see if there is an item 
        ' to remove.
        If index > Count - 1 Or index < 0 Then
            System.Console.WriteLine("Can't remove this item")
        Else
            List.RemoveAt(index)
        End If
    End Sub
    ''' <summary>
    ''' Loads one incoming row and decides between update and insert. If a local row already has
    ''' SourceID equal to the incoming CharID, the item takes the local CharID and keeps the
    ''' incoming one as SourceID. For example, incoming CharID 42 with a local row CharID 7,
    ''' SourceID 42 becomes CharID 7, SourceID 42 and is saved with False. Otherwise a name already
    ''' used in this part also saves with False, and a new name is stamped with SourceID and saved
    ''' with True. The return value is 1 on success, else 0.
    ''' </summary>
    Public Function Upload(ByVal dt As DataTable, ByVal dr As DataRow) As Integer
		' Any error jumps past the assignment of nRecs, so the function returns the 0 set on the
		' next line.
		On Error GoTo L0
		Upload = 0
		Dim nRecs As Integer = 0
		Dim aChar As New QACharacteristic(Me)

		If aChar.Load(dt, dr) Then
			Dim lCharID As Long = aChar.lCharID
			Dim bSave As Boolean = True
			Dim strSQL As String = "SELECT CharID FROM [Characteristic] WHERE SourceID=" & lCharID.ToString
			Dim qs As New QASelect(Me.DB)
			qs.Execute(strSQL, Nothing)
			If qs.HasRecords Then
				qs.Read()
				Dim lSourceID As Long = lCharID
				lCharID = CLng(qs.Value(STR_FIELD_ID))
				aChar.Item(STR_FIELD_ID) = lCharID
				aChar.Item("SourceID") = lSourceID
				Me.DB.dm("Upload: (Edit) CharID: " & lCharID.ToString & " SourceID: " & lSourceID.ToString, True)
				bSave = False
			Else
				Dim strWhere As String = " AND PartID=" & Me.mPart.lPartID.ToString
				If Not Me.DB.UniqueName(STR_TABLE, STR_FIELD_NAME, aChar.strCharName, strWhere) Then
					bSave = False
					Me.DB.Log("UPLOAD: Existing Characteritic: " & aChar.strCharName, True, 1)

				Else
					DB.Log("UPLOAD: New Characteritic: " & aChar.strCharName & " (lCharID: " & lCharID.ToString & ")", True, 1)
					aChar.Item("SourceID") = lCharID
				End If
			End If
			qs.Close()
			' Saving with True is the path Add uses for new items (ID 0 or less), and saving with
			' False is the path it uses for existing ones.
			If aChar.Save(bSave) Then
                Me.AddToCollection(aChar)
                nRecs = nRecs + 1
				Me.DB.Log("clsQACharCollection::Upload: " & aChar.strCharName, True, 1)

            Else
				Me.DB.Log("clsQACharCollection::Upload: call to clsQAChar::Save returned FALSE", True, 1)
            End If
        Else
            Me.DB.Log("Unable to upload Char dataset into Part(ID): " & mPart.lPartID.ToString, False, 1)
        End If
        aChar = Nothing
        Upload = nRecs
L0:
        Exit Function
    End Function

	''' <summary>
	''' Walks every row of every table in the DataSet. A row is inserted only when its name is
	''' unique in the whole Characteristic table, since the where clause is empty and no part filter
	''' applies, and duplicates are skipped without a log.
	''' </summary>
	Public Function Upload_OLD(ByVal ds As DataSet) As Integer
		On Error GoTo L0
		Upload_OLD = 0
		Dim nRecs As Integer = 0
		Dim aChar As QACharacteristic
		Dim dt As DataTable
		Dim dr As DataRow
		For Each dt In ds.Tables
			For Each dr In dt.Rows
				aChar = New QACharacteristic(Me)
				If aChar.Load(dt, dr) Then
					If Me.DB.UniqueName(STR_TABLE, STR_FIELD_NAME, aChar.strCharName, "") Then
						aChar.Save(True)
						Me.AddToCollection(aChar)
						nRecs = nRecs + 1
					End If
				End If
			Next
		Next
		aChar = Nothing
		Upload_OLD = nRecs
L0:
		Exit Function
	End Function
	'====[Item]=============================================================
	Default Public ReadOnly Property Item(ByVal index As Integer) As QACharacteristic
		Get
			' The index is not range-checked, so a bad index raises the list's own error.
			Return List.Item(index)
		End Get
	End Property
	'================================================================
	Public Function Populate() As Boolean
		' Stays False when no owner was given to the constructor.
		Populate = False
		If mPart IsNot Nothing Then
			Populate = PopulatePart()
		ElseIf mWork IsNot Nothing Then
			Populate = PopulateWorkset()
		ElseIf mAnys IsNot Nothing Then
			Populate = PopulateAnalysis()
		End If
	End Function
	'----[Populate from Workset]------------------------------------
	Public Function PopulateWorkset() As Boolean
		On Error GoTo L0
		' Clearing first means that after an error the collection is left empty or partly filled,
		' and the result stays False.
		Me.Clear()
		Dim lWorkID As Integer = mWork.ID
		Dim strSQL As String = "SELECT Characteristic.* " & _
			"FROM Workset, WorksetChars, Characteristic " & _
			"WHERE Workset.WorksetID = WorksetChars.WorksetID " & _
			"AND WorksetChars.CharID = Characteristic.CharID " & _
			"AND Workset.WorksetID = " & lWorkID & " ORDER BY Characteristic.CharName"
		PopulateWorkset = PopulateChars(strSQL)
L0:
	End Function
	'----[Populate from Analysis]------------------------------------
	Public Function PopulateAnalysis() As Boolean
		On Error GoTo L0
		Me.Clear()
		Dim lAnysID As Integer = mAnys.ID
		Dim strSQL As String = "SELECT Characteristic.* " & _
			"FROM Analysis, AnalysisChars, Characteristic " & _
			"WHERE Analysis.AnalysisID = AnalysisChars.AnalysisID " & _
			"AND AnalysisChars.CharID = Characteristic.CharID " & _
			"AND Analysis.AnalysisID = " & lAnysID & " ORDER BY Characteristic.CharName"
		PopulateAnalysis = PopulateChars(strSQL)
L0:
	End Function
	'----[Populate from Part]---------------------------------------------------
	Private Function PopulatePart() As Boolean
		On Error GoTo L0
		Me.Clear()
		Dim lPartID As Integer = mPart.lPartID
		Dim strSQL As String = "SELECT * FROM Characteristic WHERE PartID = " & lPartID & " ORDER BY CharName"
		PopulatePart = PopulateChars(strSQL)
L0:
    End Function
    Public Function Populate(ByVal lCharID As Integer) As QACharacteristic
        On Error GoTo L0
        Populate = Nothing
        Me.Clear()
        Dim strSQL As String = "SELECT * FROM Characteristic WHERE CharID = " & lCharID
        ' An ID of 0 or less loads all of the part's characteristics. The first row is returned;
        ' Nothing is returned when there is no match or an error occurs.
        If If(lCharID <= 0, PopulatePart(), Me.PopulateChars(strSQL)) And Me.Count > 0 Then
            Populate = List.Item(0)
        End If
L0:
    End Function
    '-----[Populate Single Char]------------------------------------------------------
    Public Function Populate(ByVal strChar As String) As QACharacteristic
        On Error GoTo L0
        Populate = Nothing
        Dim lCharID As Integer
        Dim lPartID As Integer
        Me.Clear()
        lPartID = mPart.lPartID
		lCharID = CInt(Me.DB.GetCharIDFromCharName(lPartID, strChar))
        Dim strSQL As String = "SELECT * FROM Characteristic WHERE CharID = " & lCharID.ToString
        If Me.PopulateChars(strSQL) And Me.Count > 0 Then
            Populate = List.Item(0)
        End If
L0:
    End Function
    '-----[Populate Arbitrary Character List based upon SQL]--------------------------
    Public Function PopulateSQL(ByVal strSQL As String) As Boolean
        On Error GoTo L0
        Me.Clear()
        PopulateSQL = Me.PopulateChars(strSQL)
L0:
    End Function
	

	'-----[New Populate for Characteristic]-------------------------------------------
	Friend Function PopulateChars(ByRef pCollection As QACharCollection, ByVal lPartID As Integer, ByVal strChar As String) As Boolean
		Me.Clear()
		Dim lCharID As Integer = CInt(Me.DB.GetCharIDFromCharName(lPartID, strChar))
		Dim strSQL As String = "SELECT * FROM Characteristic WHERE CharID = " & lCharID.ToString
		PopulateChars = PopulateChars(strSQL)
    End Function
    '====[Populate with dataset]==================================
    Public Function PopulateDataset(ByVal strSQL As String, ByRef ds As DataSet) As DataSet
        Me.Clear()
        ds.DataSetName = Me.root.Sundry.DatabaseName
        PopulateChars(strSQL, ds)
        PopulateDataset = ds
    End Function
    '----[Get if not in Local Database]---------------
	Public Function PopulateDataset(ByRef ds As DataSet) As DataSet
	    On Error GoTo L0
		Const strSQLall As String = "SELECT [Characteristic].*, [Part].[PartName] FROM [Characteristic] INNER JOIN [Part] ON [Characteristic].[PartID] = [Part].[PartID]"
        Dim strSQL As String
        Dim strWhere As String
        strWhere = ""
        For Each aChar As QACharacteristic In Me.List
            If strWhere.Length > 0 Then
                strWhere = strWhere & " OR "
            Else
                strWhere = " WHERE"
            End If
            strWhere = strWhere & " [Characteristic].[CharID]=" & aChar.ID.ToString
        Next
        strSQL = strSQLall & strWhere
        strSQL = strSQL & " ORDER BY [Characteristic].[CharName];"
        ds.DataSetName = Me.root.Sundry.DatabaseName
        PopulateChars(strSQL, ds)
        Return ds
' Only reached through an error, since the normal path returns above; the error is logged and the
' result is Nothing.
L0:
        Me.DB.dm("clsQADatabase::GetCharUpload::Error: " & Err.Description, True)
    End Function
	'-----[Get Char by Source ID]-------------------------------------------------------------
	Public Function PopulateSourceID(ByVal lSourceID As Integer) As QACharacteristic
        On Error GoTo L0
        PopulateSourceID = Nothing
        Me.Clear()
        Dim strSQL As String = "SELECT * FROM Characteristic WHERE SourceID = " & lSourceID
        If Me.PopulateChars(strSQL) And Me.Count > 0 Then
            PopulateSourceID = List.Item(0)
        End If
L0:
    End Function
	''' <summary>
	''' Shared loader behind every Populate method. Because the result is set to False first, an
	''' error routes to L2, closes the query and returns False, while any rows already added stay in
	''' the list.
	''' </summary>
	Private Function PopulateChars(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
		' used for everything else that would be 1 to Many
		On Error GoTo L2
		PopulateChars = False
		Dim qs As New QASelect(Me.DB)
		qs.Execute(strSQL, ds)
		' With a DataSet the query has already filled it, so no objects are built.
		If ds IsNot Nothing Then
			qs.Close()
			Return True
		End If
		Do While qs.Read
			Dim aChar As New QACharacteristic(Me)
			aChar.Load(qs)
			Me.AddToCollection(aChar)
			aChar = Nothing
		Loop
		qs.Close()
		Return True
L2:
		qs.Close()
		Return PopulateChars
	End Function

End Class

#Region "Support Classes"
	''' <summary>
	''' Holds a trace ID with its code name. The constructor narrows the Long ID with CInt, which
	''' raises an overflow for values outside the Integer range.
	''' </summary>
	Public Class clsDataTrace
		Public Sub New(ByVal lTraceID As Long, ByVal strTraceValue As String)
			mlTraceID = CInt(lTraceID)
			mstrCodeName = strTraceValue
		End Sub

		Private mlTraceID As Integer

		Private mstrCodeName As String

		Public Property strCodeName() As String
			Get
				Return mstrCodeName

			End Get
			Set(ByVal Value As String)
				mstrCodeName = Value
			End Set
		End Property

		Public Property lTraceID() As Integer
			Get
				Return mlTraceID
			End Get
			Set(ByVal Value As Integer)
				mlTraceID = Value
			End Set
		End Property

	End Class
#End Region
