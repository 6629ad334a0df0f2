''' <summary>
''' Reads a whitespace-separated measurement text file into the database, then renames it to a
''' numbered extension no file uses yet. A FILE: line finds or creates the part by name, takes the
''' time stamp from its fourth to sixth tokens or else the current time, and empties the trace
''' queue. Each TRACE: line finds or creates the trace named before the lone colon and queues its ID
''' with the value. Each DIM2: line finds or creates a characteristic, targeting the nominal with
''' limits nominal plus and minus the tolerances, then stores the measured value, time stamp and
''' queued traces.
''' </summary>
Public Class clsPCDMIS
    Private Const TOKEN_FILE As String = "FILE:"
    Private Const TOKEN_DIM2 As String = "DIM2:"
    Private Const TOKEN_TRACE As String = "TRACE:"

    Private mDB As clsDBSupport
    Private mDataSource As QAConstants.vistaDataSource

    Friend Property DB() As clsDBSupport
        Get
            DB = mDB
        End Get
        Set(ByVal Value As clsDBSupport)
            mDB = Value
        End Set
    End Property

    Private msAccessPath As String
    Private msSQLServer As String
    Private msSQLDatabase As String
    Private msSQLLogin As String
    Private mbSQLShareLogin As Boolean
    Private mbSQLAutoLogin As Boolean

    Private msSQLUsername As String
    Private msSQLPassword As String
    Private mbSQLUseNTAuthentication As Boolean

    ''' <summary>
    ''' Imports through a database opened with the settings the constructor stored.
    ''' </summary>
    Public Function Import(ByVal strFileLocation As String) As Boolean
        Dim api As New clsQADatabase(False)
        mDB = api.DB
        mDB.nDataSource = mDataSource
        mDB.strAccessDatabase = msAccessPath
        mDB.strSQLServer = msSQLServer
        mDB.strSQLDatabase = msSQLDatabase
        mDB.strSQLUsername = msSQLUsername
        mDB.strSQLPassword = msSQLPassword
        mDB.bSQLAutoLogin = mbSQLAutoLogin
        mDB.bSQLWindowsAuthentication = mbSQLUseNTAuthentication
        Return Import(strFileLocation, api)
    End Function

    Public Function Import(ByVal strFileLocation As String, ByRef cQADB As clsQADatabase) As Boolean
        On Error GoTo EH
        Dim bReturn As Boolean = False
        Dim objStreamReader As IO.StreamReader = New IO.StreamReader(strFileLocation)
        Dim strLine As String = ""
        Dim strPCDMIS As String = ""
        Dim strTimeString As String = ""
        Dim sName As String = ""
        Dim sPlusTol As String = ""
        Dim sMinusTol As String = ""
        Dim sNominal As String = ""
        Dim sMeasured As String = ""
        Dim sTraceName As String = ""
        Dim sTraceValue As String = ""
        ' Values are kept as strings holding a number. NULLDOUBLE marks "not given".
        Dim sNominalValue As String = CStr(NULLDOUBLE)
        Dim sULValue As String = CStr(NULLDOUBLE)
        Dim sLLValue As String = CStr(NULLDOUBLE)

        Dim cPart As QAPart = Nothing
        Dim nLine As Integer = 0

        Dim lTrace As Long
        Dim arrData As New ArrayList()

        While objStreamReader.Peek <> -1
            strLine = objStreamReader.ReadLine()
            Dim arrayTokens As New ArrayList(System.Text.RegularExpressions.Regex.Split(strLine, "\s+"))
            '----------------------------------------------------------------------------------------
            If arrayTokens(0) = TOKEN_FILE Then
                'get part number and timestamp
                strPCDMIS = arrayTokens(1)
                strTimeString = ""
                If IsDate(arrayTokens(3)) Then
                    strTimeString = arrayTokens(3)
                End If
                If IsDate(arrayTokens(4)) Then
                    strTimeString += " " + arrayTokens(4)
                End If
                'Issue 206 - allow for PCD Filenames which include the CoordinateSystem info.
                If arrayTokens.Count > 5 Then
                    If IsDate(arrayTokens(5)) Then
                        strTimeString += " " + arrayTokens(5)
                    End If
                End If

                If IsDate(strTimeString) = False Then
                    strTimeString = Now()
                End If
                cQADB.Parts.Populate(strPCDMIS)
                If cQADB.Parts.Count = 0 Then
                    Dim oPart As New QAPart(cQADB.Parts)
                    oPart.strPartName = strPCDMIS
                    cQADB.Parts.Add(oPart)
                    oPart = Nothing
                    If cQADB.Parts.Count = 1 Then
                        cPart = cQADB.Parts(0)
                    End If
                End If
                If cQADB.Parts.Count = 1 Then
                    cPart = cQADB.Parts(0)
                End If
                arrData.Clear()
            End If
            '----------------------------------------------------------------------------------------
            If arrayTokens(0) = TOKEN_DIM2 Then
                sULValue = CStr(NULLDOUBLE)
                sLLValue = CStr(NULLDOUBLE)
                sNominalValue = CStr(NULLDOUBLE)

                Dim nToken As Integer = arrayTokens.Count

                sName = arrayTokens(1)
                sNominal = arrayTokens(2)
                sPlusTol = arrayTokens(3)
                sMinusTol = arrayTokens(4)
                sMeasured = arrayTokens(5)
                If IsNumeric(sNominal) Then
                    sNominalValue = CDbl(sNominal)
                End If
                If IsNumeric(sNominal) And IsNumeric(sPlusTol) Then
                    sULValue = CDbl(sNominal) + CDbl(sPlusTol)
                End If
                If IsNumeric(sNominal) And IsNumeric(sMinusTol) Then
                    sLLValue = CDbl(sNominal) - CDbl(sMinusTol)
                End If
                If Not cPart Is Nothing Then
                    cPart.Characteristics.Populate(sName)
                    If cPart.Characteristics.Count = 0 Then
                        ' no char exists with the above PartNumber
                        Dim oChar As New QACharacteristic(cPart.Characteristics)
                        oChar.Defaults()
                        oChar.lPartID = cPart.lPartID
                        oChar.strCharName = sName
                        oChar.dTarget = CDbl(sNominalValue)
                        ' Limits are assigned only when both tolerances are given, since a missing
                        ' one leaves its marker in place of a limit.
                        If IsNumeric(sPlusTol) And IsNumeric(sMinusTol) And CDbl(sULValue) > CDbl(sLLValue) Then
                            oChar.dUSL = CDbl(sULValue)
                            oChar.dLSL = CDbl(sLLValue)
                        End If
                        cPart.Characteristics.Add(oChar)
                        oChar = Nothing
                    End If
                    If cPart.Characteristics.Count = 1 Then
                        'add data
                        cPart.Characteristics(0).AddData(sMeasured, strTimeString, arrData)
                    End If
                Else
                    DB.Log("Error:  Data Line Found, but no Part was defined.", True, 1)
                End If
            End If
            '----------------------------------------------------------------------------------------
            If arrayTokens(0) = TOKEN_TRACE Then
                ' Trace items are separated by a colon.  We want to ignore the colon.
                Dim i As Integer
                i = 1
                Do While arrayTokens(i) <> ":"
                    sTraceName += arrayTokens(i) + " "
                    i = i + 1
                Loop
                i = i + 1
                For i = i To arrayTokens.Count - 1
                    sTraceValue += arrayTokens(i) + " "
                Next

                cQADB.Traces.Populate(sTraceName)
                If cQADB.Traces.Count = 0 Then
                    Dim oTrace As New QATrace(cQADB.Traces)
                    oTrace.strTraceName = sTraceName
                    cQADB.Traces.Add(oTrace)
                    oTrace = Nothing
                    If cQADB.Traces.Count = 1 Then
                        Dim oFoundTrace As QATrace
                        oFoundTrace = cQADB.Traces.Item(0)
                    End If
                End If
                If cQADB.Traces.Count = 1 Then
                    lTrace = cQADB.Traces.Item(0).lTraceID
                End If

                arrData.Add(New clsDataTrace(lTrace, sTraceValue))
                sTraceName = ""
                sTraceValue = ""
            End If

            nLine += 1
        End While

        objStreamReader.Close()
        cQADB = Nothing

        DB.Log("Number of Lines Imported: " & nLine, True, 1)

        Dim strOldExtension As String
        Dim strNewExtension As String
        Dim strNewFileLocation As String

        strOldExtension = GetExtension(strFileLocation)
        strNewExtension = GetNewExtension(strFileLocation)
        strNewFileLocation = IO.Path.ChangeExtension(strFileLocation, strNewExtension)

        IO.File.Move(strFileLocation, strNewFileLocation)
        DB.Log("PCDMIS: Old File Name: " & strFileLocation, True, 1)
        DB.Log("PCDMIS: New File Name: " & strNewFileLocation, True, 1)

        Return True
EH:
        DB.Log("Error In Import: " & Err.Description, True, 1)
        If objStreamReader IsNot Nothing Then objStreamReader.Close()
        Return bReturn
    End Function

    Private Function GetExtension(ByVal strFile As String) As String
        Dim iIndex As Integer
        iIndex = strFile.LastIndexOf(".")

        Return Mid(strFile, iIndex + 1)
    End Function

    Private Function GetNewExtension(ByVal strFile As String) As String
        Dim i As Integer
        i = 1
        Dim strOldExtension = GetExtension(strFile)
        Dim strNewExtension As String = Format(i, "000")

        Dim strFutureFileName As String
        strFutureFileName = IO.Path.ChangeExtension(strFile, "." & i)

        Do While IO.File.Exists(strFutureFileName)
            i = i + 1
            strNewExtension = Format(i, "000")
            strFutureFileName = IO.Path.ChangeExtension(strFile, "." & strNewExtension)
        Loop

        strNewExtension = GetExtension(strFutureFileName)
        Return strNewExtension
    End Function

    Public Sub New(ByVal strDBLocation As String, ByVal strSQLServer As String, ByVal strSQLDatabase As String, ByVal bSQLShareLog As Boolean, ByVal bSQLAutoLog As Boolean, ByVal strSQLUser As String, ByVal strSQLPassword As String, ByVal bUseWindowsAuth As Boolean, ByVal nDataSource As Integer)
        msAccessPath = strDBLocation
        msSQLServer = strSQLServer
        msSQLDatabase = strSQLDatabase
        mbSQLShareLogin = bSQLShareLog
        mbSQLAutoLogin = bSQLAutoLog
        msSQLUsername = strSQLUser
        msSQLPassword = strSQLPassword
        mbSQLUseNTAuthentication = bUseWindowsAuth
        If nDataSource = 1 Then
            mDataSource = QAConstants.vistaDataSource.vMSAccess
        ElseIf nDataSource = 2 Then
            mDataSource = QAConstants.vistaDataSource.vMSSQL
        Else
            mDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS
        End If
    End Sub

    Public Sub New()

    End Sub
End Class
