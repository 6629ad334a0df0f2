''' <summary>
''' Holds the current data record of one characteristic and walks through its records in one of two
''' modes. PopulateDataset loads all rows into a DataSet and steps through them by row index, while
''' PopulateQAS reads rows from a QASelect reader. Init must be called first, because every other
''' member reaches the characteristic through mChar. GetFields decodes the current position into the
''' private fields that the properties return. In reader mode one record spans several rows, and
''' GetFields may leave the next record's first row already read; mbSkipRead tells GetNextRow not to
''' read past that row. GetUploadDataset separately builds a joined query for records with Upload=0.
''' </summary>
Public Class QAData

    Private mChar As QACharacteristic
    Private mDS As DataSet = Nothing          'NULL until we need it...
    Private mQAS As QASelect = Nothing        'NULL until we need it...
    Private mnDataRows As Integer = 0         ''used WITH mDS only
    Private mnDataRow As Integer = 0          ''used WITH mDS only
    Private mbEOF As Boolean = False          ''used WITH mQAS only
    Private mbSkipRead As Boolean = False     ''used WITH mQAS only
    Private mdte As Date?
    Private mlID As Integer
    Private mnSampleSize As Integer
    Private mstrAC As String
    Private mstrCA As String
    Private mstrNote As String
    Private mnRegion As Integer
    ''' <summary>
    ''' Subgroup values, indexed from 0; GetFields sizes this array so that its upper bound equals
    ''' the number of values read.
    ''' </summary>
    Private mdValue() As Double
    Private mstrTrace() As String
    ''' <summary>
    ''' Fixed column positions in the data query. Trace columns run one per trace from
    ''' nColumn_Trace, so with 3 traces they are columns 8, 9 and 10.
    ''' </summary>
    Private nColumn_ID As Integer = 0
    Private nColumn_DateTime As Integer = 1
    Private nColumn_Value As Integer = 2
    Private nColumn_SampleSize As Integer = 3
    Private nColumn_SubGroupItem As Integer = 4
    Private nColumn_AC As Integer = 5
    Private nColumn_CA As Integer = 6
    Private nColumn_Note As Integer = 7
    Private nColumn_Trace As Integer = 8


    Public Sub Init(ByVal c As QACharacteristic)
        mChar = c
    End Sub

    Friend ReadOnly Property DB() As clsDBSupport
        Get
            DB = mChar.DB
        End Get
    End Property

    Friend ReadOnly Property EOF() As Boolean
        Get
            EOF = mbEOF
        End Get
    End Property

    Friend ReadOnly Property RecordCount() As Integer
        Get
            RecordCount = mnDataRows
        End Get
    End Property

    Public ReadOnly Property DataSet() As DataSet
        Get
            DataSet = mDS
        End Get
    End Property

    Public ReadOnly Property DateTime() As Date?
        Get
            DateTime = mdte
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            ID = mlID
        End Get
    End Property

    Public ReadOnly Property nValueCount() As Integer
        Get
            On Error GoTo nValueCount_Err
            nValueCount = 1
            ' GetFields leaves one spare slot, so UBound is the value count: a full subgroup of 5
            ' gives 5, and dataset mode gives 1. If the array was never allocated, the handler
            ' keeps the preset 1.
            nValueCount = UBound(mdValue)
nValueCount_Exit:
            Exit Property
nValueCount_Err:
            Resume nValueCount_Exit
        End Get
    End Property

    Default Public ReadOnly Property dValue(ByVal nZeroBasedIndex As Integer) As Double
        Get
            On Error GoTo dValue_Err
            ' An index out of range falls into the handler and returns NaN instead of throwing.
            dValue = Double.NaN
            dValue = mdValue(nZeroBasedIndex)
dValue_Exit:
            Exit Property
dValue_Err:
            Resume dValue_Exit
        End Get
    End Property

    Public ReadOnly Property strTrace(ByVal nZeroBasedIndex As Integer) As String
        Get
            On Error GoTo strTrace_Err
            ' An index out of range returns the preset empty string.
            strTrace = ""
            strTrace = mstrTrace(nZeroBasedIndex)
strTrace_Exit:
            Exit Property
strTrace_Err:
            Resume strTrace_Exit
        End Get
    End Property

    Public ReadOnly Property nSampleSize() As Integer
        Get
            On Error GoTo nSampleSize_Err
            nSampleSize = 0
            nSampleSize = mnSampleSize
nSampleSize_Exit:
            Exit Property
nSampleSize_Err:
            Resume nSampleSize_Exit
        End Get
    End Property

    Public ReadOnly Property strAC() As String
        Get
            On Error GoTo strAC_Err
            strAC = ""
            strAC = mstrAC

strAC_Exit:
            Exit Property
strAC_Err:
            Resume strAC_Exit
        End Get
    End Property

    Public ReadOnly Property strCA() As String
        Get
            On Error GoTo strCA_Err
            strCA = ""
            strCA = mstrCA
strCA_Exit:
            Exit Property
strCA_Err:
            Resume strCA_Exit
        End Get
    End Property

    Public ReadOnly Property strNote() As String
        Get
            On Error GoTo strNote_Err
            strNote = ""
            strNote = mstrNote

strNote_Exit:
            Exit Property
strNote_Err:
            Resume strNote_Exit
        End Get
    End Property

    Public ReadOnly Property nRegion() As Integer
        Get
            On Error GoTo nRegion_Err
            nRegion = 0
            ' The region is recomputed from the record's date on each read rather than taken from
            ' mnRegion.
            nRegion = mChar.GetRegionIndex(mdte)
nRegion_Exit:
            Exit Property
nRegion_Err:
            Resume nRegion_Exit
        End Get
    End Property

    Public Function PopulateDataset() As Boolean
        'populates DataSet
        On Error GoTo PopulateDataSet_Err
        PopulateDataset = False
        mbEOF = False
        ' The DataSet is reused across calls and cleared so that rows from an earlier load do not
        ' remain.
        If mDS Is Nothing Then mDS = New DataSet()
        mDS.Clear()
        ' The characteristic fills mDS, and only table 0 is read after this.
        mChar.PopulateCharDataset(mDS)
        If mDS.Tables.Count >= 1 Then
            mnDataRows = mDS.Tables.Item(0).Rows.Count
            mnDataRow = 0
            ' An empty result sets EOF at once; GetFields still runs, and its handler absorbs the
            ' missing row 0, leaving the fields cleared.
            mbEOF = (mnDataRows = 0)
            GetFields()
            PopulateDataset = True
        End If
PopulateDataset_Exit:
        Exit Function
PopulateDataset_Err:
        ' Any failure leaves the result False.
        On Error GoTo 0
        Resume PopulateDataset_Exit
    End Function

    Public Function PopulateQAS() As Boolean
        Dim strSQL As String
        'populates QAS Object
        On Error GoTo PopulateQAS_Err
        PopulateQAS = False
        mbEOF = False
        mbSkipRead = False
        strSQL = mChar.GetDataSQL
        ' The reader object is created once and reused for later executions.
        If mQAS Is Nothing Then mQAS = New QASelect(DB)
        mQAS.Execute(strSQL)
        ' The first Read positions the reader on row one before GetFields decodes it; if there are
        ' no rows, EOF is set and the result is False.
        If Not mQAS.Read Then
            mbEOF = True
        Else
            GetFields()
            PopulateQAS = True
        End If
PopulateQAS_Exit:
        Exit Function
PopulateQAS_Err:
        On Error GoTo 0
        Resume PopulateQAS_Exit
    End Function

    Public Function GetNextRow() As Boolean
        'gets the next row
        'if GETNEXTROW is called without invoking POPULATEXXX
        'then ignore and return null
        On Error GoTo GetNextRow_Err
        GetNextRow = False

        If mDS IsNot Nothing Then
            ' In dataset mode the index advances. With 3 rows, moving from index 2 to 3 sets EOF
            ' and returns False.
            mnDataRow += 1
            mbEOF = (mnDataRow >= mnDataRows)
            GetNextRow = (mnDataRow < mnDataRows)
        ElseIf mQAS IsNot Nothing Then
            '''
            'Default: Go to next record
            'But if we were previously advanced to the
            'next record then DONT go to the next record
            ''
            Dim bRead As Boolean = True
            ' If GetFields already read the first row of the next subgroup, the reader is already
            ' positioned there, so this Read is skipped to keep that row.
            If Not mbSkipRead Then
                bRead = mQAS.Read
            End If
            mbSkipRead = False
            mbEOF = Not bRead
            GetNextRow = bRead
        End If
        ' This runs even past the end. In dataset mode the index is then out of range, and
        ' GetFields' handler leaves the fields cleared.
        GetFields()
GetNextRow_Exit:
        Exit Function
GetNextRow_Err:
        On Error GoTo 0
        Resume GetNextRow_Exit
    End Function

    Friend Sub ClearFields()
        mdte = Nothing
        mlID = 0
        mnSampleSize = 0
        mstrAC = ""
        mstrCA = ""
        mstrNote = ""
        mnRegion = 0
        ReDim mstrTrace(0)
        ReDim mdValue(0)
        ' A negative lCharDataID forces EOF each time the fields are cleared, which happens at the
        ' start of every GetFields.
        If mChar.lCharDataID < 0 Then mbEOF = True

    End Sub

    Private Function GetFields() As Boolean
        Dim nR As Integer
        Dim nMaxSubGroupSize As Integer, nTraceCount As Integer
        Dim nRow As Integer

        On Error GoTo GetFields_Err

        GetFields = False
        ClearFields()
        ' The characteristic sets the array sizes: subgroup size 5 gives mdValue(0 to 5), and 2
        ' traces give mstrTrace(0 to 2).
        nMaxSubGroupSize = mChar.nSubGroupSize
        nTraceCount = mChar.GetTraceCount
        ReDim mdValue(nMaxSubGroupSize)
        ReDim mstrTrace(nTraceCount)

        If Me.mDS IsNot Nothing Then

            ' Each column is copied only when it is not DBNull or not a valid date, so null
            ' columns keep the cleared defaults.
            If Not IsDBNull(Me.mDS.Tables(0).Rows.Item(mnDataRow)(nColumn_ID)) Then mlID = CInt(Me.mDS.Tables(0).Rows.Item(mnDataRow)(nColumn_ID))
            If IsDate(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_DateTime)) Then mdte = CDate(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_DateTime))
            If Not IsDBNull(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_SampleSize)) Then
                mnSampleSize = CInt(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_SampleSize))
            End If
            If Not IsDBNull(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_AC)) Then mstrAC = CStr(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_AC))
            If Not IsDBNull(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_CA)) Then mstrCA = CStr(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_CA))
            If Not IsDBNull(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_Note)) Then mstrNote = CStr(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_Note))
            For nR = 0 To nTraceCount - 1
                If Not IsDBNull(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_Trace + nR)) Then
                    mstrTrace(nR) = CStr(Me.mDS.Tables(0).Rows.Item(mnDataRow).Item(nColumn_Trace + nR))
                Else
                    mstrTrace(nR) = ""
                End If
            Next nR

            ' In DataSet mode each row holds one value, so only mdValue(0) is filled and the array
            ' is trimmed to UBound 1. A value that is not numeric leaves 0.
            ReDim Preserve mdValue(1)
            If IsNumeric(Me.mDS.Tables(0).Rows(mnDataRow).Item(nColumn_Value)) Then
                mdValue(0) = CDbl(Me.mDS.Tables(0).Rows(mnDataRow).Item(nColumn_Value))
            End If

        ElseIf Me.mQAS IsNot Nothing Then
            ' In reader mode the header fields come from the current row, which is the first row
            ' of the subgroup.
            mlID = mQAS.ValueInt32(nColumn_ID)
            mdte = mQAS.ValueDateTime(nColumn_DateTime)
            mnSampleSize = mQAS.ValueInt32(nColumn_SampleSize)
            mstrAC = mQAS.ValueString(nColumn_AC)
            mstrCA = mQAS.ValueString(nColumn_CA)
            mstrNote = mQAS.ValueString(nColumn_Note)
            mnRegion = mChar.GetRegionIndex(mdte)

            For nR = 0 To nTraceCount - 1
                mstrTrace(nR) = Me.mQAS.ValueString(nColumn_Trace + nR)
            Next

            Dim nPreviousItem = 0
            Dim nCurrentItem = 0

            ' One subgroup spans up to nMaxSubGroupSize consecutive rows, one value per row. With
            ' size 3 and items 1, 2, 3, the rows at nRow 0 to 2 are consumed and the fourth row is
            ' left for the next GetNextRow.
            For nRow = 0 To nMaxSubGroupSize - 1

                If (nRow > 0) Then
                    Dim bResultRead = mQAS.Read
                    ' If the reader runs out, the subgroup ends early and the array is trimmed
                    ' to the nRow values read.
                    If Not bResultRead Then
                        ReDim Preserve mdValue(nRow)
                        Exit For
                    End If
                End If

                Dim nItem = mQAS.ValueInt16(nColumn_SubGroupItem)

                ' An item number lower than the previous one means this row starts the next
                ' subgroup. The flag keeps the row for the next call, and the array is trimmed.
                ' For example, items 1, 2 then 1 at nRow 2 give mdValue(2) holding two values.
                If nItem < nPreviousItem Then
                    mbSkipRead = True
                    ReDim Preserve mdValue(nRow)
                    Exit For
                End If

                nPreviousItem = nItem
                nCurrentItem = CInt(IIf(nRow < nMaxSubGroupSize - 1, nItem, 0))
                mdValue(nRow) = mQAS.ValueDouble(nColumn_Value)

            Next

        End If

        GetFields = True
GetFields_Exit:
        Exit Function
GetFields_Err:
        ' Any failure returns False, keeping whatever fields were set before the error.
        On Error GoTo 0
        Resume GetFields_Exit

    End Function

    Public Function GetUploadDataset(ByRef ds As DataSet, Optional ByVal lCharID As Long = 0L) As DataSet
        ' Special query to bring in just the most recent Data records - upload=0
        ' relationships - one to one
        ' relationship - part to char - one to many
        ' relationship - char to traces - one to many

        'a char may have 1-5 traces
        'therefore THERE ARE FROM 5 TO 9 COLUMNS
        Dim nTraces As Integer
        Dim strSQL As String
        Dim strSelect As String
        Dim strTables As String
        Dim strFrom As String
        Dim strWHERE As String
        Dim strTRACES As String, strJOINS As String
        Dim lLoop As Integer

        On Error GoTo GetDataUpload_Err
        GetUploadDataset = Nothing

        nTraces = Me.mChar.GetTraceCount
        strSelect = "SELECT Data.*, Part.PartName, Characteristic.CharName, [User].UserName, "
        strTables = "(((Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID) INNER JOIN Data ON Characteristic.CharID = Data.CharID) INNER JOIN [User] ON Data.UserID = [User].UserID) "
        strFrom = " FROM "
        ' Only this characteristic's records that are not yet uploaded (Upload=0) are selected.
        strWHERE = " WHERE Characteristic.CharID=" & Me.mChar.ID.ToString & " AND Data.Upload=0"

        strTRACES = ""
        strJOINS = ""
        ' Each trace adds a LEFT JOIN aliased TraceN on Data.TraceIDN, plus a TraceNameN column.
        ' The nested-parentheses join syntax needs one "(" after FROM per trace except the last,
        ' and each join except the last closes one. With 2 traces, the query has "FROM (" before
        ' the inner joins and ")" after the Trace1 join.
        For lLoop = 1 To nTraces
            If lLoop < nTraces Then
                strFrom &= "("
            End If
            If lLoop > 1 Then
                strTRACES &= ", "
            End If
            strTRACES &= "Trace" & lLoop & ".[TraceName] AS TraceName" & lLoop
            strJOINS &= " LEFT JOIN Trace AS Trace" & lLoop & " ON Data.TraceID" & lLoop & " = Trace" & lLoop & ".TraceID"
            If lLoop < nTraces Then
                strJOINS &= ")"
            End If
        Next

        strSQL = strSelect & strTRACES & strFrom & strTables & strJOINS & strWHERE
        ' The characteristic runs the query into the caller's DataSet, and that same DataSet is
        ' returned.
        Me.mChar.PopulateDataset(strSQL, ds)
        GetUploadDataset = ds
GetDataUpload_Exit:
        Exit Function
GetDataUpload_Err:
        ' The error is logged through the database helper, and the result stays Nothing.
        DB.dm("clsQADatabase::GetDataUpload::Error: " & Err.Description, True)
        Resume GetDataUpload_Exit

    End Function

End Class
