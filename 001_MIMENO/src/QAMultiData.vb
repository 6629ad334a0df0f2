Imports System.IO

''' <summary>
''' Merges the data series of all characteristics into one table with one row per distinct time
''' stamp, then fills analysis columns from their equations.
''' </summary>
Public Class QAMultiData

#Region "Declares"
    Private mPart As QAPart
    Private mWork As QAWorkset
    Private mAnys As QAAnalysis
#End Region

    Public Sub New()
        mPart = Nothing
        mWork = Nothing
        mAnys = Nothing
    End Sub

#Region "Initiation"
    Friend Sub Init(ByVal p As QAPart)
        mPart = p
    End Sub
    Friend Sub Init(ByVal w As QAWorkset)
        mWork = w
    End Sub
    Friend Sub Init(ByVal a As QAAnalysis)
        mAnys = a
    End Sub
#End Region

    ''' <summary>
    ''' Source precedence is part, then workset, then analysis. The result is Nothing when none has
    ''' been set.
    ''' </summary>
    Private ReadOnly Property Characteristics() As QACharCollection
        Get
            Characteristics = Nothing
            If Not mPart Is Nothing Then
                Characteristics = mPart.Characteristics
            ElseIf Not mWork Is Nothing Then
                Characteristics = mWork.Characteristics
            ElseIf Not mAnys Is Nothing Then
                Characteristics = mAnys.Characteristics
            End If
            Exit Property
        End Get
    End Property

    ' Creates one dataset that covers the data of all the characteristics
    Public Function GetDataset(ByRef ds As DataSet) As Boolean
        On Error GoTo L0

        GetDataset = False

        ' Column layout is Row, DateTime, then one Double per characteristic in collection order.
        ' ParseEquation relies on this offset of 2.
        Dim dt As DataTable = New DataTable

        ' Add row column
        dt.Columns.Add(New DataColumn("Row", Type.GetType("System.Int32")))
        ' Add date column
        Dim colDate As DataColumn = New DataColumn("DateTime", Type.GetType("System.DateTime"))
        dt.Columns.Add(colDate)
        ' Add charcolumns, once InitChars has loaded the characteristics
        InitChars()
        Dim Characteristic As QACharacteristic
        For Each Characteristic In Characteristics
            dt.Columns.Add(New DataColumn(Characteristic.Name, Type.GetType("System.Double")))
        Next

        Dim dteMin As Date
        Dim row As DataRow
        Dim nRow As Integer

        ' while there are more row in at least one characteristic table
        nRow = 0
        ' Each pass takes the earliest pending time across all series and fills each series
        ' sitting exactly at that time. It then advances only those series. For example, A at
        ' 10:00 and 10:05 with B at 10:05 gives a row at 10:00 with A only, then a row at 10:05
        ' with A and B.
        While Not EOF
            dteMin = GetMinDate()
            row = dt.NewRow
            row("Row") = nRow
            row("DateTime") = dteMin

            ' Take minimum date/time and get the collect of values at that date
            Dim nChar As Integer = 0
            For Each Characteristic In Characteristics
                Dim value As Double = GetCharValueWithDate(nChar, dteMin)
                ' NULLDOUBLE marks "no value", so that cell stays DBNull.
                If Not value = NULLDOUBLE Then row(Characteristic.Name) = value
                nChar += 1
            Next

            ' Add row
            dt.Rows.Add(row)
            GetNextDateRow(dteMin)

            nRow += 1
            ' A series that failed to load never reaches EOF and has no time, so once no series
            ' has a pending time no pass can advance and the merge ends.
            If dteMin = Date.MaxValue Then
                Exit While
            End If
        End While

        ' add dataset to ds
        ds.Tables.Add(dt)

        ' Process equations for analyses
        For Each Characteristic In Characteristics
            ' A negative lCharDataID marks an analysis. Its cells are computed after all rows
            ' exist, and only when an analysis is set.
            If Characteristic.lCharDataID < 0 Then
                ' Is analysis
                Dim strEq As String = ""
                If Not mAnys Is Nothing Then
                    strEq = Characteristic.strAnalysisEquation(CInt(mAnys.ID))
                End If
                For nRow = 0 To ds.Tables(0).Rows.Count - 1
                    row = ds.Tables(0).Rows(nRow)
                    ' Process equation
                    If Not mAnys Is Nothing Then
                        If Not ParseEquation(strEq, row) = NULLDOUBLE Then
                            row(Characteristic.Name) = ParseEquation(strEq, row)
                        End If
                    End If
                Next
            End If
        Next

        GetDataset = True
        Exit Function

L0:
    End Function

    ' assumes characteristic names as variables
    Private Function ParseEquation(ByVal strEquation As String, ByRef row As DataRow) As Double
        ' Returns NULLDOUBLE when no reference resolves to a number, when any referenced cell
        ' is non-numeric, or when the result is not numeric. References are "C" plus an lCharID.
        ' For example, "=C12+C7" with values 3 and 4 becomes "3+4", which evaluates to 7.
        ParseEquation = NULLDOUBLE

        Dim nLoc1 As Integer = 0
        Dim nLast As Integer = 0
        Dim newEq As String = strEquation
        Dim nFoundNumber As Integer = 0
        Dim nFoundString As Integer = 0
        Do
            nLoc1 = InStr(nLoc1 + 1, newEq, "C")
            If nLoc1 > 0 Then
                Dim nCharID As Long = Formula_GetCharID(newEq, nLoc1 + 1, nLast)
                ' Find char
                Dim nFoundCol As Integer = -1
                Dim i As Integer = 0
                For Each Characteristic As QACharacteristic In Characteristics
                    If Characteristic.lCharID = nCharID Then nFoundCol = i : Exit For
                    i += 1
                Next
                ' An ID not present among the characteristics stops the scan.
                If nFoundCol < 0 Then Exit Do

                ' If char is found, then get corresponding value from row
                nFoundCol += 2 ' add offset from row and datetime fields
                Dim strReplacement As String = ""
                If IsNumeric(row(nFoundCol)) Then
                    strReplacement = Convert.ToString(row(nFoundCol), Globalization.CultureInfo.InvariantCulture)
                    ' Replaces from the "C" through nLast, the last digit of the ID.
                    newEq = Left(newEq, nLoc1 - 1) & strReplacement & Right(newEq, Len(newEq) - nLast)
                    nFoundNumber += 1
                Else
                    nFoundString += 1
                End If
            End If
        Loop While nLoc1 > 0

        If nFoundNumber > 0 And nFoundString = 0 Then
            ' Clean up equation for parsing
            If Left(newEq, 1) = "=" Then newEq = Mid(newEq, 2)
            Dim value = (New NCalc.Expression(newEq)).Evaluate
            If IsNumeric(value) Then
                ParseEquation = CDbl(value)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the digits starting at nLoc1 and sets nLast to the position of the last digit. For
    ''' example, "C12+C7" with nLoc1 2 returns 12 and sets nLast to 3. With no digits it returns 0.
    ''' </summary>
    Public Function Formula_GetCharID(ByVal strEQ As String, ByVal nLoc1 As Integer, ByRef nLast As Integer) As Long
        Dim nLoc2 As Integer = nLoc1
        Do Until Not IsNumeric(Mid(strEQ, nLoc2, 1))
            nLoc2 = nLoc2 + 1
        Loop

        Dim strTemp As String = Mid(strEQ, nLoc1, nLoc2 - nLoc1)
        If IsNumeric(strTemp) Then
            Formula_GetCharID = CLng(strTemp)
        Else
            Formula_GetCharID = 0
        End If
        nLast = nLoc2 - 1
    End Function

    Public Function InitChars() As Boolean
        On Error GoTo L0

        InitChars = False

        ' An empty collection is populated before the series are opened.
        If Characteristics.Count < 1 Then Characteristics.Populate()

        ' Initialize chars
        Dim Characteristic As QACharacteristic
        Dim nBad As Integer = 0
        For i = 0 To Characteristics.Count - 1
            ' Measured characteristics load their series. Analyses only clear their fields,
            ' because GetDataset fills them later. A failed load is counted but does not stop the
            ' others.
            Characteristic = Characteristics(i)
            ' Initialize

            If Characteristic.lCharDataID >= 0 Then
                ' Chars
                If Not Characteristic.Data.PopulateDataset Then
                    nBad += 1
                End If
            Else
                ' Analyses
                Characteristic.Data.ClearFields()
            End If
        Next i

        InitChars = True
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' True only once every series is exhausted. With no characteristics it is True at once, so no
    ''' rows are built.
    ''' </summary>
    Public ReadOnly Property EOF() As Boolean
        Get
            Dim Characteristic As QACharacteristic
            EOF = True
            For Each Characteristic In Characteristics
                If Characteristic.Data.EOF = False Then EOF = False : Exit For
            Next
            Exit Property
        End Get
    End Property

    ' move data table rows forward to next value of dteNext
    Public Function GetNextDateRow(ByVal dteNext As Date) As Boolean
        ' Only series whose current time equals dteNext move on. Series at later times wait for a
        ' later row.
        On Error GoTo L0

        Dim Characteristic As QACharacteristic
        For Each Characteristic In Characteristics
            If Characteristic.Data.EOF = False AndAlso IsDate(Characteristic.Data.DateTime) Then
                If Characteristic.Data.DateTime = dteNext Then
                    Characteristic.Data.GetNextRow()
                End If
            End If
        Next

L0:
    End Function
    Public Function GetCharValueWithDate(ByVal nIndex As Integer, ByVal dte As Date) As Double
        ' nIndex is zero-based. Returns the marker unless that series sits exactly at dte.
        GetCharValueWithDate = NULLDOUBLE

        On Error GoTo L0

        If nIndex <= Characteristics.Count Then
            With Characteristics(nIndex)
                If .Data.EOF = False AndAlso IsDate(.Data.DateTime) Then
                    If Not .Data.DateTime <> dte Then
                        GetCharValueWithDate = .Data(0)
                    End If
                End If
            End With
        End If

L0:
    End Function

    Public Function GetMinDate() As Date
        On Error GoTo L0

        ' Times that are null or equal to Date.MinValue are ignored. The result is Date.MaxValue
        ' when no series has a time.
        GetMinDate = Date.MaxValue
        Dim dteMin As Date = Date.MaxValue
        Dim Characteristic As QACharacteristic
        For Each Characteristic In Characteristics
            With Characteristic
                Dim dte As Nullable(Of DateTime) = .Data.DateTime
                If dte > Date.MinValue AndAlso dte < dteMin Then dteMin = dte
            End With
        Next
        GetMinDate = dteMin
L0:
    End Function

End Class
