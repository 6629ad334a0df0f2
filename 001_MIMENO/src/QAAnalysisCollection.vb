'==========================================================================
Public Class QAAnalysisCollection
    Inherits clsQACollection
    ''' <summary>
    ''' These names drive the base-class query builders and GetIDFromName.
    ''' </summary>
    Public Sub New()
        mstrTable = "Analysis"
        mstrFieldID = "AnalysisID"
        mstrFieldName = "AnalysisName"
        mstrSQLALL = "SELECT * FROM [Analysis];"
    End Sub

    Friend Sub AddToCollection(ByVal obj As QAAnalysis)
        Call List.Add(obj)
    End Sub

    ''' <summary>
    ''' Parent is set before Save so the object saves against this collection. A new object (ID 0)
    ''' is inserted and takes its new ID. The result of Save is not checked, and the object is
    ''' always added.
    ''' </summary>
    Public Sub Add(ByVal obj As QAAnalysis)
        'saves in the database
        'and adds to our collection
        obj.Parent = Me
        If obj.ID <= 0 Then obj.ID = obj.Save(True) Else obj.Save(False)
        Call AddToCollection(obj)
    End Sub

    Public Default ReadOnly Property Item(ByVal index As Integer) As QAAnalysis
        Get
            Item = CType(Me.List(index), QAAnalysis)
        End Get
    End Property

    Public Function Populate() As Boolean
        Dim strSQL As String
        Call Clear()
        strSQL = "SELECT * FROM " & Me.mstrTable & " ORDER BY AnalysisName;"
        Populate = PopulateAnalysis(strSQL)
    End Function

    Public Function Populate(ByVal lID As Long) As QAAnalysis
        Dim strSQL As String
        Populate = Nothing
        Call Clear()
        strSQL = "SELECT * FROM " & mstrTable & " WHERE " & mstrFieldID & "=" & lID.ToString & ";"
        ' And evaluates both sides, so Count is tested even when PopulateAnalysis fails.
        If PopulateAnalysis(strSQL) And Me.Count > 0 Then
            Populate = CType(Me.List(0), QAAnalysis)
        End If
    End Function

    Public Function Populate(ByVal strName As String) As QAAnalysis
        'if there is AT LEAST ONE ANALYSIS with matching name
        'this returns the first one found
        On Error GoTo Populate_Err
        Dim lID As Integer
        Dim strSQL As String
        Populate = Nothing
        Call Clear()

        ' IDs below 1 mean no match, so Nothing is returned without a query.
        lID = CInt(Me.DB.GetIDFromName(strName, mstrTable, mstrFieldID, mstrFieldName))
        If lID < 1 Then Exit Function

        strSQL = "SELECT * FROM [" & Me.mstrTable & "] WHERE " & mstrFieldID & "=" & lID.ToString & ";"
        If PopulateAnalysis(strSQL) And Me.Count > 0 Then
            Populate = CType(Me.List(0), QAAnalysis)
        End If

Populate_Exit:
        Exit Function
Populate_Err:
        Resume Populate_Exit
    End Function

    Public Function PopulateSQL(ByVal strSQL As String) As Boolean
        'this will run our own strings
        Call Clear()
        PopulateSQL = PopulateAnalysis(strSQL)

    End Function

    Public Overrides Function PopulateDataset(ByVal strSQL As String, ByRef ds As DataSet) As DataSet
        'overriden from base

        Call Clear()
        ds.DataSetName = Me.root.Sundry.DatabaseName
        Call PopulateAnalysis(strSQL, ds)
        PopulateDataset = ds

    End Function

    ''' <summary>
    ''' Loads each row of every table and saves only names not already in the table. Returns the
    ''' number saved, or 0 on any error.
    ''' </summary>
    Public Function Upload(ByVal ds As DataSet) As Integer
        'UPLOADS a companies to this customers database
        Dim nCount As Integer
        Dim nTotal As Integer
        Dim tbl As DataTable
        Dim row As DataRow
        Dim objAnalysis As QAAnalysis

        On Error GoTo Upload_Err

        nCount = 0
        nTotal = 0
        For Each tbl In ds.Tables
            For Each row In tbl.Rows
                objAnalysis = New QAAnalysis(Me)
                If objAnalysis.Load(tbl, row) Then
                    If Me.DB.UniqueName(mstrTable, mstrFieldName, objAnalysis.Name, "") Then
                        'if unique then save to db
                        objAnalysis.Save(True)
                        Call AddToCollection(objAnalysis)
                        nTotal += 1
                    End If
                End If
            Next row
        Next tbl
        objAnalysis = Nothing

Upload_Exit:
        Upload = nTotal
        Exit Function
Upload_Err:
        Upload = 0

    End Function

    ''' <summary>
    ''' With ds given, QASelect fills ds and the list stays empty. Without it, each row becomes
    ''' a QAAnalysis in the list. Errors close qasel and return False.
    ''' </summary>
    Private Function PopulateAnalysis(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean

        'call this one, to build the list
        '==========='
        Dim qasel As QASelect
        Dim objAnalysis As QAAnalysis
        On Error GoTo Populate_Err
        PopulateAnalysis = False
        qasel = New QASelect(Me.DB)
        qasel.Execute(strSQL, ds)
        If ds Is Nothing Then
            While qasel.Read
                objAnalysis = New QAAnalysis(Me)
                objAnalysis.Load(qasel)
                Call AddToCollection(objAnalysis)
                objAnalysis = Nothing
            End While
        End If
        qasel.Close()
        PopulateAnalysis = True
        Exit Function
Populate_Err:
        qasel.Close()
    End Function


End Class
