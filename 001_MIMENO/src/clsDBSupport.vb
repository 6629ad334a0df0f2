' Builds connection strings for either an Access file reached through OLE DB or a SQL Server
' database, and runs the program's lookups, inserts, updates and deletes against whichever one is
' configured. GetDatabaseSettings copies the source kind, file path, server, credentials and debug
' level from the application settings into the fields that GetConnectionString and the two
' OpenDatabase overloads read. Most data methods branch on SQLServer(): the SQL Server side uses
' SqlClient or the QASelect helper, and the Access side uses OleDb, usually opening a connection,
' running one statement and closing it again. A new row's ID is found after the insert as the
' highest value of its key column, through GetLastRecord or GetLastRecordSQL. Log and dm send
' messages to the event collection of the clsQADatabase root and, optionally, to the Windows event
' log, filtered by the configured debug level.
Option Strict Off

Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Friend Class clsDBSupport
    ''' <summary>
    ''' Root object handed to the constructor; in this class it is read only by LogEventToDatabase,
    ''' which adds event items to its Events collection.
    ''' </summary>
    Private mroot As clsQADatabase

#Region " Private Data Members "
    ''' <summary>
    ''' Holds a QAConstants.vistaDataSource value and is read as an Integer through nDataSource;
    ''' GetDatabaseSettings leaves it at 0 when the DataSource setting names no known kind.
    ''' </summary>
    Friend mDataSource As QAConstants.vistaDataSource
    Private msAccessPath As String

    Friend msSQLServer As String
    Friend msSQLDatabase As String
    Private mbSQLShareLogin As Boolean
    Private mbSQLAutoLogin As Boolean
    Private msSQLUsername As String
    Private msSQLPassword As String
    Private mbSQLUseNTAuthentication As Boolean
    ''' <summary>
    ''' Starts as an empty string so the Length test in the OLE DB OpenDatabase works before
    ''' anything is assigned; a non-empty value replaces the built connection string for OLE DB
    ''' connections only.
    ''' </summary>
    Private msExternalConnString As String = ""

#Region " Logging Members "
    ''' <summary>
    ''' Numeric debug level from the Debug setting; Log writes a message only when the message's
    ''' level is at or below this value.
    ''' </summary>
    Private mnDebug As Integer
    ''' <summary>
    ''' True whenever mnDebug is above 0; dm checks it before logging.
    ''' </summary>
    Private mbDebug As Boolean
    'SPC001 - a few updates to clsDBSupport
#End Region

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Only stores the root; the connection fields stay empty until GetDatabaseSettings runs or the
    ''' properties below are set, so that must happen before any method here opens a connection.
    ''' </summary>
    Public Sub New(ByVal qaroot As clsQADatabase)
        mroot = qaroot
    End Sub

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Both SQL Server kinds count as SQL Server; GetDatabaseSettings itself only ever stores
    ''' vMSSQL, so vMSSQLEXPRESS arrives only when a caller sets nDataSource.
    ''' </summary>
    Public Function SQLServer() As Boolean
        Return (Me.nDataSource = QAConstants.vistaDataSource.vMSSQL Or Me.nDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS)
    End Function
    Public Function Access() As Boolean
        Return (Me.nDataSource = QAConstants.vistaDataSource.vMSAccess)
    End Function
#End Region

#Region " Access Properties "
    ''' <summary>
    ''' Exposes the enum field as an Integer; with Option Strict Off the conversion in both
    ''' directions is implicit.
    ''' </summary>
    Friend Property nDataSource() As Integer
        Get
            Return mDataSource
        End Get
        Set(ByVal Value As Integer)
            mDataSource = Value
        End Set
    End Property

    Friend Property strAccessDatabase() As String
        Get
            Return msAccessPath
        End Get
        Set(ByVal Value As String)
            msAccessPath = Value
        End Set
    End Property

    Friend Property strSQLServer() As String
        Get
            Return msSQLServer
        End Get
        Set(ByVal Value As String)
            msSQLServer = Value
        End Set
    End Property

    ''' <summary>
    ''' When set to a non-empty string, the OLE DB OpenDatabase uses it as given and skips
    ''' GetConnectionString; the SqlConnection overload ignores it.
    ''' </summary>
    Friend Property strExternalConnString() As String
        Get
            Return msExternalConnString
        End Get
        Set(ByVal Value As String)
            msExternalConnString = Value
        End Set
    End Property

    Friend Property strSQLUsername() As String
        Get
            Return msSQLUsername
        End Get
        Set(ByVal Value As String)
            msSQLUsername = Value
        End Set
    End Property

    Friend Property strSQLPassword() As String
        Get
            Return msSQLPassword
        End Get
        Set(ByVal Value As String)
            msSQLPassword = Value
        End Set
    End Property

    Friend Property strSQLDatabase() As String
        Get
            Return msSQLDatabase
        End Get
        Set(ByVal Value As String)
            msSQLDatabase = Value
        End Set
    End Property

    Friend Property bSQLWindowsAuthentication() As Boolean
        Get
            Return mbSQLUseNTAuthentication
        End Get
        Set(ByVal Value As Boolean)
            mbSQLUseNTAuthentication = Value
        End Set
    End Property

    Friend Property bSQLAutoLogin() As Boolean
        Get
            Return mbSQLAutoLogin
        End Get
        Set(ByVal Value As Boolean)
            mbSQLAutoLogin = Value
        End Set
    End Property
#End Region

#Region " String Functions "
    ''' <summary>
    ''' Assembles the connection string from the fields for the current source kind. For SQL Server,
    ''' bOleDBDatabase picks the OLE DB provider form (Initial Catalog) when True and the SqlClient
    ''' form (Database) when False; for Access the flag has no effect. Example: server S1, database
    ''' Q, Windows authentication, False gives "Data Source=S1;Database=Q;Integrated Security=SSPI".
    ''' A source kind that matches neither branch returns an empty string, and so does any error,
    ''' because the result is set to "" before anything else runs.
    ''' </summary>
    Friend Function GetConnectionString(Optional ByVal bOleDBDatabase As Boolean = True) As String
        On Error GoTo L0
        GetConnectionString = ""
        Dim strDBConn As String = ""

        ' The Access provider follows the process bitness: IntPtr.Size is 8 in a 64-bit process,
        ' which selects the ACE provider, and 4 in a 32-bit process, which selects the Jet
        ' provider.
        If Me.mDataSource = QAConstants.vistaDataSource.vMSAccess Then
            If (IntPtr.Size = 8) Then
                strDBConn = "Provider=Microsoft.ACE.OLEDB.12.0;" & "Data Source=" & Me.strAccessDatabase & ";" & "Persist Security Info=False;"
            Else
                strDBConn = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & Me.strAccessDatabase & ";"
            End If
        ElseIf ((Me.mDataSource = QAConstants.vistaDataSource.vMSSQL) Or (Me.mDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS)) Then
            ' The OLE DB form is the one used by every OleDbConnection in this class, including
            ' those opened while SQL Server is configured.
            If (bOleDBDatabase) Then
                strDBConn = "Provider=SQLNCLI11;" & "Data Source = " & Me.msSQLServer & ";" & "Initial Catalog = " & Me.msSQLDatabase
                ' With Windows authentication no user name or password goes into the string;
                ' otherwise UID and PWD are appended from the stored credentials.
                If (Me.mbSQLUseNTAuthentication = True) Then
                    strDBConn = strDBConn & ";Trusted_Connection=Yes"
                Else
                    strDBConn = strDBConn & _
                    ";UID=" + IIf(Me.mbSQLAutoLogin = True, Me.msSQLUsername, Me.msSQLUsername) & _
                    ";PWD=" & Me.msSQLPassword
                End If
            Else
                ' This SqlClient form is requested by passing False, as the SqlConnection
                ' OpenDatabase overload, DeleteRecord and the SqlConnection lookups do.
                strDBConn = "Data Source=" & Me.msSQLServer & ";" & "Database=" & Me.msSQLDatabase
                If (Me.mbSQLUseNTAuthentication = True) Then
                    strDBConn = strDBConn & ";Integrated Security=SSPI"
                Else
                    strDBConn = strDBConn & ";UID=" & Me.msSQLUsername & ";PWD=" & Me.msSQLPassword
                End If
            End If
        End If

        Return strDBConn
' The error label sits at the end of the function, so a failure returns the empty string assigned
' at the start.
L0:
    End Function

#End Region

#Region " Database Functions"

    '----------------------------------------------------
    ' OpenDatabase
    '   Sets and opens the database connection.
    '----------------------------------------------------
    Public Function OpenDatabase(ByVal cnn As OleDb.OleDbConnection, Optional ByRef strError As String = Nothing) As Boolean
        On Error GoTo L0
        OpenDatabase = False

        ' An external connection string set through strExternalConnString takes priority over the
        ' one built from the fields.
        If (Me.msExternalConnString.Length > 0) Then
            cnn.ConnectionString = Me.msExternalConnString
        Else
            cnn.ConnectionString = GetConnectionString()
        End If
        ' If Open fails, On Error jumps to L0 and the function returns False; it returns True only
        ' after the connection is open.
        cnn.Open()
        Return True
L0:
        ' The error text is copied back only when the caller passed a non-Nothing string, so a
        ' caller that wants the message must pass an initialised variable such as "".
        If Not strError Is Nothing Then strError = Err.Description
        Return False
    End Function


    ''' <summary>
    ''' Always uses the SqlClient form of the built string, regardless of the external connection
    ''' string; the connection string the caller set on cnn is replaced.
    ''' </summary>
    Public Function OpenDatabase(ByVal cnn As SqlConnection, Optional ByRef strError As String = Nothing) As Boolean
        On Error GoTo L0
        OpenDatabase = False


        cnn.ConnectionString = GetConnectionString(False)
        cnn.Open()
        Return True
L0:
        If Not strError Is Nothing Then strError = Err.Description
        Return False
    End Function

    ''' <summary>
    ''' AppSettings.Get returns Nothing for a missing key, so the empty string assigned first is
    ''' overwritten; in VB comparisons Nothing still equals "".
    ''' </summary>
    Private Function GetConfig(ByVal strKey As String) As String
        GetConfig = ""
        GetConfig = System.Configuration.ConfigurationManager.AppSettings.Get(strKey)
    End Function

    ''' <summary>
    ''' Reads every connection setting first and only then copies them into the fields, so an error
    ''' while reading leaves the fields as they were and returns False. The three flags become True
    ''' only when their setting is exactly the text True. An error while parsing Debug, after the
    ''' fields are written, also returns False.
    ''' </summary>
    Public Function GetDatabaseSettings() As Boolean
        On Error GoTo L0
        GetDatabaseSettings = False
        '-------------------------------------------------------------------------------
        ' Get the data source settings:
        '-------------------------------------------------------------------------------

        Dim strDataSource As String = GetConfig("DataSource")
        Dim strAccessPath As String = GetConfig("DatabaseLocation")
        Dim strAccessUser As String = GetConfig("UserName")
        Dim strAccessPassword As String = GetConfig("Password")
        Dim strSQLServer As String = GetConfig("SQLServer")
        Dim strSQLDatabase As String = GetConfig("SQLDatabase")
        Dim strSQLUsername As String = GetConfig("SQLUser")
        Dim strSQLPassword As String = GetConfig("SQLPassword")

        Dim bShareLogin As Boolean = IIf(GetConfig("ShareLogin") = "True", True, False)
        Dim bAutoLogin As Boolean = IIf(GetConfig("AutoLogin") = "True", True, False)
        Dim bUseNTAuthentication As Boolean = IIf(GetConfig("WindowsAuthentication") = "True", True, False)

        ' Stays 0 when DataSource is missing or names none of the listed values; every listed SQL
        ' name maps to vMSSQL.
        Dim lSource As Integer = 0
        If (strDataSource = "Access") Then
            lSource = QAConstants.vistaDataSource.vMSAccess
        ElseIf (strDataSource = "SQLServer" _
                Or strDataSource = "SQLExpress" _
                Or strDataSource = "SQL" _
                Or strDataSource = "SQL2005" _
                Or strDataSource = "SQL2008" _
                Or strDataSource = "SQL2010" _
                Or strDataSource = "SQL2012") Then
            lSource = QAConstants.vistaDataSource.vMSSQL
        End If

        mDataSource = lSource
        msAccessPath = strAccessPath
        msSQLServer = strSQLServer
        msSQLDatabase = strSQLDatabase
        msSQLUsername = strSQLUsername
        msSQLPassword = strSQLPassword
        mbSQLAutoLogin = bAutoLogin
        mbSQLUseNTAuthentication = bUseNTAuthentication


        '-------------------------------------------------------------------------------
        'Check for debug status
        '-------------------------------------------------------------------------------
        Dim strDebug As String = GetConfig("Debug")
        ' Lets Debug be given as True, meaning level 1, or as a number; any other text gives level
        ' 0. Example: "3" sets mnDebug to 3 and mbDebug to True; "yes" sets 0 and False.
        strDebug = IIf(strDebug = "True", "1", strDebug)
        Dim lDebug As Integer = If(IsNumeric(strDebug), CInt(strDebug), 0)
        mnDebug = lDebug
        mbDebug = (lDebug > 0)

        Return True
L0:
    End Function

    ''' <summary>
    ''' Opens and immediately closes a connection of the configured kind to test that the database
    ''' can be reached; returns True only when the open succeeded.
    ''' </summary>
    Friend Function CheckDatabaseConnection(Optional ByRef strError As String = Nothing) As Boolean
        On Error GoTo L0
        ' Setting strError to "" makes it non-Nothing, so OpenDatabase fills it with the error
        ' text, which then reaches the caller through ByRef.
        strError = ""
        CheckDatabaseConnection = False
        If (Me.SQLServer = True) Then
            Dim cn As New SqlConnection
            If (Me.OpenDatabase(cn, strError) = False) Then Exit Function
            CheckDatabaseConnection = True
            cn.Close()
        Else
            Dim cn As New OleDb.OleDbConnection
            If (Me.OpenDatabase(cn, strError) = False) Then Exit Function
            CheckDatabaseConnection = True
            cn.Close()
        End If
        Exit Function
L0:
        If Not strError Is Nothing Then strError = Err.Description
    End Function

    ''' <summary>
    ''' With lPartID 0 every part whose Formula is 0 or more is listed; otherwise one part. Example:
    ''' 12 gives "SELECT PartID, PartName FROM Part WHERE Formula &gt;= 0 AND PartID = 12 ORDER BY
    ''' PartName;".
    ''' </summary>
    Public Function GetPartSQL(Optional ByVal lPartID As Long = 0) As String
        Dim strSQL As String = "SELECT PartID, PartName FROM Part WHERE Formula >= 0 "
        If (lPartID <> 0) Then
            strSQL = strSQL & "AND PartID = " & lPartID & " "
        End If
        strSQL = strSQL & "ORDER BY PartName;"

        Return strSQL
    End Function
    ''' <summary>
    ''' Filters on DataID 0, so it yields the column layout of Data and no rows when no row has that
    ''' ID.
    ''' </summary>
    Public Function GetDataSQL_SELECT() As String
        Return "SELECT * FROM Data WHERE DataID = 0"
    End Function
    ''' <summary>
    ''' Uses named placeholders, so the caller must supply all six parameters with these names.
    ''' </summary>
    Public Function GetDataSQL_INSERT() As String
        Return "INSERT INTO [Data]([Value],CharID,[DateTime],UserID,SubGroupItem,SubGroupLock) VALUES(@Value,@CharID,@DateTime,@UserID,@SubGroupItem,@SubGroupLock)"
    End Function

    ''' <summary>
    ''' Looks up the part that owns a characteristic through the Part–Characteristic join; returns 0
    ''' when no row matches or any step fails, because the error label falls through to the Return.
    ''' </summary>
    Public Function GetPartIDFromCharID(ByVal lCharID As Integer) As Long
        On Error GoTo L0
        Dim lReturnID As Long = 0

        Dim strSQL As String = "SELECT Part.PartID, Part.PartName, Characteristic.CharID, Characteristic.CharName " & _
        "FROM Part INNER JOIN Characteristic ON Part.PartID = Characteristic.PartID " & _
        "WHERE Characteristic.CharID=" & lCharID.ToString & ";"

        Dim qas As New QASelect(Me)

        qas.Execute(strSQL, Nothing)
        If (qas.HasRecords) Then
            If (qas.Read) Then
                ' Column 0 of the select list is Part.PartID; the Int32 read is widened to the
                ' Long result.
                lReturnID = qas.ValueInt32(0)
            End If
            qas.Close()
        End If

L0:
        Return lReturnID
    End Function

    ''' <summary>
    ''' Deletes the rows whose key column equals lID, with table and field names put into the
    ''' statement as given. Example: ("Part", "PartID", 7) runs "DELETE FROM Part WHERE PartID=7;".
    ''' Returns True only after the command has run; any error returns False.
    ''' </summary>
    Public Function DeleteRecord(ByVal strTable As String, ByVal strFieldID As String, ByVal lID As Integer) As Boolean
        On Error GoTo L0
        DeleteRecord = False

        Dim strSQL As String = "DELETE FROM " & strTable & " WHERE " & strFieldID & "=" & lID.ToString & ";"

        ' Try.. Catch.. Finally is reserved for freeing up resources
        'Resource Leaks, Insufficient resources to open db command
        If Me.SQLServer Then
            ' The Using blocks dispose the command and connection even when an error makes On
            ' Error jump out to L0.
            Using cnn As New System.Data.SqlClient.SqlConnection
                cnn.ConnectionString = Me.GetConnectionString(False)
                cnn.Open()
                Using sqlCmd As New System.Data.SqlClient.SqlCommand(strSQL, cnn)
                    sqlCmd.ExecuteNonQuery()
                End Using
                'Freeing Resources
                cnn.Close()
            End Using
        Else
            'Using to free resources on exit using.
            Using cnn As New System.Data.OleDb.OleDbConnection
                ' False only changes the string for SQL Server, so on Access this is the same OLE
                ' DB provider string that GetConnectionString(True) would give.
                cnn.ConnectionString = Me.GetConnectionString(False)
                cnn.Open()
                Using cmd As New System.Data.OleDb.OleDbCommand(strSQL, cnn)
                    cmd.ExecuteNonQuery()
                End Using
                cnn.Close()
            End Using
        End If
        Return True

L0:
    End Function

    ''' <summary>
    ''' Returns the PartID of the first part with this exact name, or -1 when none matches or the
    ''' connection cannot be opened. Str2Field turns a blank name into Null, and "= Null" matches no
    ''' row, so a blank name also gives -1.
    ''' </summary>
    Public Function GetPartIDFromPartName(ByVal strPart As String) As Long
        Dim lPartID As Long = -1

        If (Me.SQLServer = True) Then
            'Collect the partid without populating every part in the database
            Dim strSQL2 As String = ""
            Dim cmd As Data.SqlClient.SqlCommand
            Dim sqldr As Data.SqlClient.SqlDataReader
            Dim cnn As New SqlClient.SqlConnection

            ' OpenDatabase replaces this string with its own, so the assignment only matters as a
            ' record of the form the branch expects.
            cnn.ConnectionString = Me.GetConnectionString(False)
            If OpenDatabase(cnn) = True Then
                strSQL2 = "SELECT PartID FROM Part WHERE PartName = " & Me.Str2Field(strPart)
                cmd = New Data.SqlClient.SqlCommand(strSQL2, cnn)

                sqldr = cmd.ExecuteReader
                If (sqldr.Read) Then
                    ' The column value is converted to Long implicitly under Option Strict Off.
                    lPartID = sqldr("PartID")
                End If
                sqldr.Close() : sqldr = Nothing

                cnn.Close()
                cnn = Nothing
            End If
            '
            ' Access Datasource requires OleDbConnection Object
            '
        Else
            Dim strSQL As String = ""
            Dim cmd As Data.OleDb.OleDbCommand
            Dim dbdr As Data.OleDb.OleDbDataReader
            Dim cnn As New OleDb.OleDbConnection
            ' The OLE DB OpenDatabase overwrites this with the external connection string when one
            ' is set, or with the built OLE DB string.
            cnn.ConnectionString = Me.GetConnectionString(True)

            If OpenDatabase(cnn) = True Then
                'SPC037 - Changed cnn parameter to pass database in connection string
                'Instead of through connection command
                strSQL = "SELECT PartID FROM Part WHERE PartName = " & Me.Str2Field(strPart)
                cmd = New OleDb.OleDbCommand(strSQL, cnn)

                dbdr = cmd.ExecuteReader
                If (dbdr.Read) Then
                    lPartID = dbdr("PartID")
                End If
                dbdr.Close() : dbdr = Nothing

                cnn.Close()
                cnn = Nothing
            End If

        End If

        Return lPartID
    End Function
    ''' <summary>
    ''' Returns 0 when no characteristic of that part has this name, since lCharID starts at the
    ''' Long default; this differs from the -1 used by the part lookup.
    ''' </summary>
    Public Function GetCharIDFromCharName(ByVal lPartID As Integer, ByVal strChar As String) As Long
        Dim lCharID As Long
        Dim strCriteria As String = "SELECT CharID FROM Characteristic WHERE PartID = " & CStr(lPartID) & " AND CharName = " & Me.Str2Field(strChar)

        Dim qas As New QASelect(Me)
        qas.Execute(strCriteria, Nothing)
        If (qas.Read) Then
            lCharID = qas.Reader("CharID")
        End If
        qas.Close()

        Return lCharID
    End Function
    ''' <summary>
    ''' SQL Server reads through QASelect, Access through OLE DB. Returns -1 when no code matches.
    ''' </summary>
    Private Function GetCodeIDFromCodeName(ByVal lTraceID As Integer, ByVal strCode As String) As Long
        Dim lCodeID As Long = -1

        Dim strSQL As String = "SELECT TraceCodeID FROM TraceCodes WHERE TraceID = " & CStr(lTraceID) & _
                    " AND TraceCodeName = " & Me.Str2Field(strCode)
        ' On SQL Server the reader is read through QASelect and its first column is the
        ' TraceCodeID; the OLE DB branch below serves Access.
        If Me.SQLServer Then
            Dim qas As New QASelect(Me)
            qas.Execute(strSQL, Nothing)
            If qas.Read Then lCodeID = qas.ValueInt32(0)
            qas.Close()
            Return lCodeID
        End If
        Dim cmd As Data.OleDb.OleDbCommand
        Dim dbdr As Data.OleDb.OleDbDataReader
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If OpenDatabase(cnn) = True Then
            'SPC037 - Changed cnn parameter to pass database in connection string
            'Instead of through connection command
            cmd = New OleDb.OleDbCommand(strSQL, cnn)

            dbdr = cmd.ExecuteReader

            If (dbdr.Read) Then lCodeID = dbdr("TraceCodeID")

            dbdr.Close() : dbdr = Nothing
            cnn.Close() : cnn = Nothing
        End If
        Return lCodeID
    End Function
    ''' <summary>
    ''' OLE DB lookup of a trace by exact name; returns -1 when none matches or the connection
    ''' fails, unlike the public GetTraceIDFromName, which returns 0.
    ''' </summary>
    Private Function GetTraceIDFromTraceName(ByVal strTrace As String) As Long
        Dim lTrcID As Long = -1
        Dim strSQL As String = ""
        Dim cmd As Data.OleDb.OleDbCommand
        Dim dbdr As Data.OleDb.OleDbDataReader
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If OpenDatabase(cnn) = True Then
            'SPC037 - Changed cnn parameter to pass database in connection string
            'Instead of through connection command
            strSQL = "SELECT TraceID FROM Trace WHERE TraceName = " & Me.Str2Field(strTrace)
            cmd = New OleDb.OleDbCommand(strSQL, cnn)

            dbdr = cmd.ExecuteReader
            If (dbdr.Read) Then
                lTrcID = dbdr("TraceID")
            End If

            dbdr.Close() : dbdr = Nothing

            cnn.Close()
            cnn = Nothing
        End If
        Return lTrcID
    End Function

    ''' <summary>
    ''' Generic lookup of one ID column by a name column in any table; the table is bracketed, but
    ''' both field names go into the statement as given. Example: ("Lathe", "Source", "SourceID",
    ''' "SourceName") runs "SELECT SourceID FROM [Source] WHERE SourceName = 'Lathe'". Returns -1
    ''' when no row matches.
    ''' </summary>
    Public Function GetIDFromName(ByVal strName As String, ByVal strTable As String, _
    ByVal strFieldID As String, ByVal strFieldName As String) As Long
        Dim lID As Long = -1

        If (Me.SQLServer = True) Then
            'Collect the partid without populating every part in the database
            Dim cmd As SqlCommand
            Dim sqldr As SqlDataReader
            Dim cnn As New SqlConnection
            Dim strSQL As String = ""
            cnn.ConnectionString = Me.GetConnectionString(False)
            If OpenDatabase(cnn) = True Then
                ' Wrap leaves a table name that already starts with "[" as it is, so bracketed
                ' names are not doubled.
                strTable = Wrap("[", strTable, "]")
                strSQL = "SELECT " & strFieldID & " FROM " & strTable & " WHERE " & _
                        strFieldName & " = " & Me.Str2Field(strName)
                cmd = New SqlCommand(strSQL, cnn)
                sqldr = cmd.ExecuteReader
                If (sqldr.Read) Then
                    lID = sqldr(strFieldID)
                End If
                sqldr.Close() : sqldr = Nothing
                cnn.Close()
                cnn = Nothing
            End If
        Else
            Dim strSQL As String = ""
            Dim cmd As Data.OleDb.OleDbCommand
            Dim dbdr As Data.OleDb.OleDbDataReader
            Dim cnn As New OleDb.OleDbConnection
            cnn.ConnectionString = Me.GetConnectionString(True)
            If OpenDatabase(cnn) = True Then
                'SPC037 - Changed cnn parameter to pass database in connection string
                'Instead of through connection command
                strTable = Wrap("[", strTable, "]")

                strSQL = "SELECT " & strFieldID & " FROM " & strTable & " WHERE " & _
                strFieldName & " = " & Me.Str2Field(strName)
                cmd = New OleDb.OleDbCommand(strSQL, cnn)
                dbdr = cmd.ExecuteReader

                If (dbdr.Read) Then
                    lID = dbdr(strFieldID)
                End If

                dbdr.Close() : dbdr = Nothing

                cnn.Close()
                cnn = Nothing
            End If
        End If
        Return lID
    End Function

    ''' <summary>
    ''' Resolves the name first; an unknown name gives -1, and the filter "PartID = -1" then adds
    ''' nothing to the collection.
    ''' </summary>
    Public Function PopulateParts(ByRef pCollection As QAPartCollection, ByVal strPart As String) As Boolean
        Dim lPartID As Integer = Me.GetPartIDFromPartName(strPart)
        PopulateParts = Me.PopulateParts(pCollection, lPartID)
    End Function

    ''' <summary>
    ''' Fills pCollection with a QAPart for each row from GetPartSQL, so 0 loads every part. Always
    ''' reads through OLE DB, which on SQL Server means the OLE DB provider string. Returns True
    ''' once the connection opened; when it cannot open, the function ends without a Return and
    ''' yields False.
    ''' </summary>
    Public Function PopulateParts(ByRef pCollection As QAPartCollection, Optional ByVal lPartID As Integer = 0) As Boolean
        Dim strSQL As String = ""
        Dim cmd As Data.OleDb.OleDbCommand
        Dim dbdr As Data.OleDb.OleDbDataReader
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If OpenDatabase(cnn) = True Then
            'SPC037 - Changed cnn parameter to pass database in connection string
            'Instead of through connection command
            strSQL = GetPartSQL(lPartID)
            cmd = New OleDb.OleDbCommand(strSQL, cnn)

            dbdr = cmd.ExecuteReader

            While dbdr.Read
                ' Each part is constructed with the collection as its owner before being added to
                ' it.
                Dim part As New QAPart(pCollection)
                part.lPartID = dbdr("PartID")
                part.strPartName = dbdr("PartName")
                pCollection.AddToCollection(part)
                part = Nothing
            End While

            dbdr.Close() : dbdr = Nothing
            cnn.Close()
            cnn = Nothing

            Return True
        End If
    End Function

    ''' <summary>
    ''' Resolves the characteristic name under the given part first; an unknown name gives CharID 0.
    ''' </summary>
    Public Function PopulateChars(ByRef pCollection As QACharCollection, ByVal lPartID As Integer, ByVal strChar As String) As Boolean
        Dim lCharID As Integer = Me.GetCharIDFromCharName(lPartID, strChar)
        PopulateChars = Me.PopulateChars(pCollection, lPartID, lCharID)
    End Function
    ''' <summary>
    ''' The query filters on CharID alone; lPartID is only copied onto each characteristic object
    ''' that is created. Returns True once the connection opened, False otherwise.
    ''' </summary>
    Public Function PopulateChars(ByRef pCollection As QACharCollection, _
    ByVal lPartID As Integer, Optional ByVal lCharID As Integer = 0) As Boolean

        Dim strSQL As String = ""
        Dim cmd As Data.OleDb.OleDbCommand
        Dim dbdr As Data.OleDb.OleDbDataReader
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If Me.OpenDatabase(cnn) = True Then
            'SPC037 - Changed cnn parameter to pass database in connection string
            'Instead of through connection command
            strSQL = "SELECT * FROM Characteristic WHERE CharID = " & lCharID
            cmd = New OleDb.OleDbCommand(strSQL, cnn)

            dbdr = cmd.ExecuteReader

            While dbdr.Read

                Dim [char] As New QACharacteristic(pCollection)
                [char].lPartID = lPartID
                [char].lCharID = dbdr("CharID")
                [char].strCharName = dbdr("CharName")
                pCollection.AddToCollection([char])
                [char] = Nothing
            End While

            dbdr.Close() : dbdr = Nothing
            cnn.Close()
            cnn = Nothing

            Return True
        End If
    End Function


    ''' <summary>
    ''' Returns the UserID of the first row when users are ordered by PrivID ascending, or 0 when
    ''' the table is empty or any step fails.
    ''' </summary>
    Public Function GetUserID() As Long
        On Error GoTo L0
        Dim lUserID As Long = 0

        Dim strSQL As String = "SELECT UserID FROM [User] ORDER BY PrivID;"
        If Me.SQLServer Then
            Dim qas As New QASelect(Me)
            qas.Execute(strSQL, Nothing)
            If qas.Read Then lUserID = qas.ValueInt32(0)
            qas.Close()
            Return lUserID
        End If
        Dim cmd As Data.OleDb.OleDbCommand
        Dim dbdr As Data.OleDb.OleDbDataReader
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If OpenDatabase(cnn) = True Then
            cmd = New OleDb.OleDbCommand(strSQL, cnn)

            dbdr = cmd.ExecuteReader

            ' HasRows guards the Read so an empty table keeps the 0 default.
            If (dbdr.HasRows) Then
                dbdr.Read()
                lUserID = dbdr("UserID")
            End If

            dbdr.Close() : dbdr = Nothing
            cnn.Close()
            cnn = Nothing
        End If
L0:
        Return lUserID
    End Function

    ''' <summary>
    ''' Turns text into a quoted SQL literal: it trims, doubles single quotes and wraps the result
    ''' in quotes, while blank or all-space text becomes the keyword Null. Example: "O'Neil " gives
    ''' 'O''Neil'. Passing Nothing raises an exception from Trim.
    ''' </summary>
    Public Function Str2Field(ByVal strValue As String) As String
        If (strValue.Trim = "") Then
            Str2Field = "Null"
        Else
            Str2Field = "'" & strValue.Trim.Replace("'", "''") & "'"
        End If
    End Function
    ''' <summary>
    ''' Delimits a date literal for the current source kind: #...# for Access, '...' for SQL Server,
    ''' and the text unchanged for any other kind. Callers pass Now(), which is turned into a string
    ''' in the current culture's format.
    ''' </summary>
    Public Function WrapSQLDate(ByVal sDate As String) As String
        Dim strSQLDate As String = sDate
        If (Me.nDataSource = QAConstants.vistaDataSource.vMSAccess) Then
            strSQLDate = "#" & sDate & "#"
        ElseIf ((Me.nDataSource = QAConstants.vistaDataSource.vMSSQL) Or (Me.nDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS)) Then
            strSQLDate = "'" & sDate & "'"
        End If
        Return strSQLDate
    End Function

    ''' <summary>
    ''' Adds the delimiters only when the value neither starts with sLeft nor ends with sRight.
    ''' Example: "Part" becomes "[Part]" and "[Part]" stays as it is.
    ''' </summary>
    Public Function Wrap(ByVal sLeft As String, ByVal sValue As String, ByVal sRight As String) As String
        Dim sReturn As String = sValue
        If (Left(sValue, 1) <> sLeft And Right(sValue, 1) <> sRight) Then
            sReturn = sLeft & sValue & sRight
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Adds a part and stores its new ID in aPart.lPartID. On SQL Server it sets the part's own
    ''' fields and inserts them through Insert; success means an ID above 0. On Access it runs a
    ''' literal INSERT with the same default values and reads the new ID back on the still-open
    ''' connection. Any error returns False.
    ''' </summary>
    Public Function AddPartToDatabase(ByVal aPart As QAPart) As Boolean
        On Error GoTo L0
        AddPartToDatabase = False

        ' SQL Server inserts the part's own fields, with the same values as the INSERT below.
        If Me.SQLServer Then
            ' These indexer assignments go into aPart.mTable.FieldArray, which Insert turns into
            ' the parameters of the INSERT.
            aPart.strPartName = Trim(aPart.strPartName) : aPart("ActiveStatus") = 0 : aPart("LastEdit") = "API"
            aPart("LastEditDate") = Now() : aPart("Formula") = 0 : aPart("SSView") = 0 : aPart("SSCharID") = 0
            aPart("SaveAll") = 0 : aPart("GroupID") = -1
            aPart.lPartID = Me.Insert("Part", "PartID", aPart.mTable.FieldArray)
            Return aPart.lPartID > 0
        End If
        Dim strSQL As String = ""
        Dim cmd As Data.OleDb.OleDbCommand
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If Me.OpenDatabase(cnn) = True Then
            strSQL = "INSERT INTO [Part]([PartName],[ActiveStatus],[LastEdit]," & _
                "[LastEditDate],[Formula],[SSView],[SSCharID],[SaveAll],[GroupID])" & _
                " VALUES(" & Me.Str2Field(aPart.strPartName) & ",0," & Me.Str2Field("API") & _
                "," & Me.WrapSQLDate(Now()) & ",0,0,0,0,-1)"

            cmd = New OleDb.OleDbCommand(strSQL, cnn)
            cmd.ExecuteNonQuery()

            ' Passing the open connection keeps GetLastRecord from opening a second one; the new
            ' ID is the highest PartID in the table.
            aPart.lPartID = Me.GetLastRecord("Part", "PartID", cnn)
            cnn.Close()
            cnn = Nothing
            AddPartToDatabase = True
        End If

L0:
    End Function
    ''' <summary>
    ''' Adds a trace and stores its new ID in aTrace.lTraceID. The literal INSERT below is built
    ''' first but only runs on Access; SQL Server inserts the trace's own field list through Insert.
    ''' Any error returns False.
    ''' </summary>
    Public Function AddTraceToDatabase(ByVal aTrace As QATrace) As Boolean
        On Error GoTo L0
        AddTraceToDatabase = False

        Dim strSQL As String = "INSERT INTO [Trace]([TraceName], [ActiveStatus], [LastEdit], [LastEditDate], " & _
            "[IsACCA], [Persistent], [GroupID], [StoreTraceCodes]) " & _
            "VALUES (" & Me.Str2Field(aTrace.strTraceName) & ", 0, " & Me.Str2Field("API") & ", " & _
            Me.WrapSQLDate(Now()) & ", 0, 0, -1, 0)"
        ' On SQL Server the trace's own fields go in; QATrace.BuildTable gave them these values.
        If Me.SQLServer Then
            aTrace.strTraceName = Trim(aTrace.strTraceName)
            aTrace.lTraceID = Me.Insert("Trace", "TraceID", aTrace.mTable.FieldArray)
            Return aTrace.lTraceID > 0
        End If

        Dim cmd As Data.OleDb.OleDbCommand
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If Me.OpenDatabase(cnn) = True Then
            cmd = New OleDb.OleDbCommand(strSQL, cnn)
            cmd.ExecuteNonQuery()

            aTrace.lTraceID = Me.GetLastRecord("Trace", "TraceID", cnn)
            cnn.Close()
            cnn = Nothing
            AddTraceToDatabase = True
        End If
L0:
    End Function

    ''' <summary>
    ''' Returns the largest value of strID in strTable, or 0 when the table is empty or the query
    ''' fails. When cnn is Nothing it opens its own connection, hands it back through the ByRef
    ''' argument and closes it; on SQL Server GetLastRecordSQL does that instead. A connection
    ''' passed in is left open.
    ''' </summary>
    Public Function GetLastRecord(ByVal strTable As String, ByVal strID As String, _
                        Optional ByRef cnn As OleDb.OleDbConnection = Nothing) As Long
        On Error GoTo L0
        GetLastRecord = 0
        Dim CloseOnExit As Boolean = False
        ' Only the case of SQL Server with no connection supplied goes to GetLastRecordSQL; an OLE
        ' DB connection that is passed in is used even on SQL Server.
        If Me.SQLServer And cnn Is Nothing Then Return GetLastRecordSQL(strTable, strID)
        If (cnn Is Nothing) Then
            cnn = New OleDb.OleDbConnection
            Me.OpenDatabase(cnn)
            CloseOnExit = True
        End If

        '*** NOTE THE ACCESS SYNTAX FOR THIS IS "SELECT TOP" ***
        strTable = Wrap("[", strTable, "]")
        ' TOP 1 with a descending sort returns the highest key. Example: IDs 3, 9 and 5 give 9; an
        ' empty table has no rows and keeps the 0 default.
        Dim strSQL As String = "SELECT DISTINCT TOP 1 " & strID & " " & _
                               "FROM " & strTable & " " & _
                               "ORDER BY " & strID & " DESC;"
        Dim cmd As New Data.OleDb.OleDbCommand(strSQL, cnn)
        Dim dbdr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

        If dbdr.HasRows Then
            dbdr.Read()
            GetLastRecord = dbdr(strID)
        End If
        dbdr.Close()
        dbdr = Nothing

        If (CloseOnExit) Then cnn.Close()

L0:
    End Function
    ''' <summary>
    ''' SqlClient twin of GetLastRecord: it opens and closes its own connection only when none is
    ''' passed, and it returns the highest value of strID, or 0 when the table is empty or an error
    ''' occurs. Insert passes its open connection, which stays open.
    ''' </summary>
    Public Function GetLastRecordSQL(ByVal strTable As String, ByVal strID As String, _
                        Optional ByRef cnn As Data.SqlClient.SqlConnection = Nothing) As Long
        On Error GoTo L0
        GetLastRecordSQL = 0

        Dim CloseOnExit As Boolean = False
        If (cnn Is Nothing) Then
            cnn = New Data.SqlClient.SqlConnection
            Me.OpenDatabase(cnn)
            CloseOnExit = True
        End If


        '*** NOTE THE ACCESS SYNTAX FOR THIS IS "SELECT TOP" ***
        strTable = Wrap("[", strTable, "]")
        Dim strSQL As String = "SELECT DISTINCT TOP 1 " & strID & " " & _
                               "FROM " & strTable & " " & _
                               "ORDER BY " & strID & " DESC;"

        Dim cmd As New Data.SqlClient.SqlCommand(strSQL, cnn)
        Dim dbdr As Data.SqlClient.SqlDataReader = cmd.ExecuteReader()

        If dbdr.HasRows Then
            dbdr.Read()
            GetLastRecordSQL = dbdr(strID)
        End If
        dbdr.Close()
        dbdr = Nothing

        If (CloseOnExit) Then cnn.Close()

L0:
    End Function

    ''' <summary>
    ''' Adds a trace code under lTraceID and stores its new ID in aCode.lTraceCodeID. On SQL Server
    ''' it builds the field list from the table's own columns and inserts it through Insert. On
    ''' Access a data adapter fills an empty table shape, adds one row and lets Update run the
    ''' parameterised INSERT. Any error returns False.
    ''' </summary>
    Public Function AddCodeToDatabase(ByVal lTraceID As Integer, ByVal aCode As clsTraceCode) As Boolean
        On Error GoTo L0
        AddCodeToDatabase = False

        If (Me.nDataSource = QAConstants.vistaDataSource.vMSSQL _
        Or Me.nDataSource = QAConstants.vistaDataSource.vMSSQLEXPRESS) Then
            Dim tbl As New QATable
            ' If the column list of TraceCodes cannot be read, the function exits with False
            ' before anything is inserted.
            If Not Me.GetFieldsFromTable(tbl, "TraceCodes", "TraceCodeID") Then Exit Function
            tbl.SetValue("TraceCodeName", aCode.strCodeName) : tbl.SetValue("TraceID", lTraceID) : tbl.SetValue("ActiveStatus", 0)
            aCode.lTraceCodeID = Me.Insert("TraceCodes", "TraceCodeID", tbl.FieldArray)
            Return aCode.lTraceCodeID > 0
        End If

        Dim strSQL As String = ""

        ' TraceCodeID 0 selects no existing rows; Fill uses it only to create a table with the
        ' TraceCodes columns.
        strSQL = "SELECT * FROM TraceCodes WHERE TraceCodeID = 0"

        Dim strSQL2 As String = "INSERT INTO [TraceCodes](TraceCodeName, TraceID, ActiveStatus) VALUES (@TraceCodeName, @TraceID, @ActiveStatus)"

        Dim cnn As New OleDb.OleDbConnection
        ' No connection string is set here because OpenDatabase assigns one.
        If Me.OpenDatabase(cnn) = True Then
            Dim oleda As New OleDb.OleDbDataAdapter
            oleda.SelectCommand = New OleDb.OleDbCommand(strSQL, cnn)
            oleda.InsertCommand = New OleDb.OleDbCommand(strSQL2, cnn)
            ' OLE DB binds parameters by position, so these are added in the order of the VALUES
            ' list; the last argument maps each one to the DataRow column it takes its value from.
            oleda.InsertCommand.Parameters.Add("@TraceCodeName", OleDb.OleDbType.Char, 60, _
            "TraceCodeName")
            oleda.InsertCommand.Parameters.Add("@TraceID", OleDb.OleDbType.Integer, 0, _
            "TraceID")
            oleda.InsertCommand.Parameters.Add("@ActiveStatus", OleDb.OleDbType.Integer, 0, _
            "ActiveStatus")

            Dim oleds As New DataSet
            oleda.Fill(oleds)

            Dim oledr As DataRow = oleds.Tables(0).NewRow
            oledr("TraceCodeName") = aCode.strCodeName
            oledr("TraceID") = lTraceID
            oledr("ActiveStatus") = 0

            oleds.Tables(0).Rows.Add(oledr)
            ' Update sends the single added row through InsertCommand; AcceptChanges then marks it
            ' unchanged in the local DataSet.
            oleda.Update(oleds)
            oleds.AcceptChanges()
            oleds = Nothing

            ' The new code's ID is read back as the highest TraceCodeID on the same open
            ' connection.
            aCode.lTraceCodeID = Me.GetLastRecord("TraceCodes", "TraceCodeID", cnn)
            cnn.Close()
            cnn = Nothing

            AddCodeToDatabase = True
        End If
L0:
    End Function


    ''' <summary>
    ''' Resolves the code name under the trace first; GetCodeIDFromCodeName gives -1 for an unknown
    ''' name.
    ''' </summary>
    Public Function PopulateCodes(ByRef pCollection As clsTraceCodeCollection, _
        ByVal lTraceID As Integer, ByVal strCode As String) As Boolean
        Dim lTraceCodeID As Integer = Me.GetCodeIDFromCodeName(lTraceID, strCode)
        PopulateCodes = Me.PopulateCodes(pCollection, lTraceID, lTraceCodeID)
    End Function
    ''' <summary>
    ''' Adds a clsTraceCode for every code of the trace, or only for the one matching lTraceCodeID,
    ''' with DB pointing back to this object. Returns True once the query has run, and False when
    ''' the Access connection cannot open.
    ''' </summary>
    Public Function PopulateCodes(ByRef pCollection As clsTraceCodeCollection, _
    ByVal lTraceID As Integer, Optional ByVal lTraceCodeID As Integer = 0) As Boolean

        ' A nonzero lTraceCodeID, such as the -1 of an unknown name, limits the list to that code.
        Dim strSQL As String = "SELECT * FROM TraceCodes WHERE TraceID = " & lTraceID & IIf(lTraceCodeID <> 0, " AND TraceCodeID = @TraceCodeID", "")
        If Me.SQLServer Then
            Dim qas As New QASelect(Me)
            ' The parameter is supplied on every call, but the statement refers to it only when
            ' lTraceCodeID is nonzero.
            qas.Execute(strSQL, Nothing, {New SqlParameter("@TraceCodeID", lTraceCodeID)})
            While qas.Read
                Dim aCode As New clsTraceCode
                aCode.DB = Me
                aCode.lTraceID = lTraceID
                aCode.lTraceCodeID = qas.Value("TraceCodeID")
                aCode.strCodeName = qas.Value("TraceCodeName")
                pCollection.AddToCollection(aCode)
            End While
            qas.Close()
            Return True
        End If
        Dim cmd As Data.OleDb.OleDbCommand
        Dim dbdr As Data.OleDb.OleDbDataReader
        Dim cnn As New OleDb.OleDbConnection
        cnn.ConnectionString = Me.GetConnectionString(True)

        If OpenDatabase(cnn) = True Then
            cmd = New OleDb.OleDbCommand(strSQL, cnn)
            ' Here the parameter is added only when the statement contains its placeholder.
            If lTraceCodeID <> 0 Then cmd.Parameters.AddWithValue("@TraceCodeID", lTraceCodeID)

            dbdr = cmd.ExecuteReader

            While dbdr.Read
                Dim aCode As New clsTraceCode
                aCode.DB = Me
                aCode.lTraceID = lTraceID
                aCode.lTraceCodeID = dbdr("TraceCodeID")
                aCode.strCodeName = dbdr("TraceCodeName")
                pCollection.AddToCollection(aCode)
                aCode = Nothing
            End While

            dbdr.Close() : dbdr = Nothing
            cnn.Close() : cnn = Nothing

            Return True
        End If
    End Function


    '----------------------------------------------------
    ' Logging Methods
    '----------------------------------------------------

    Public Sub dm(ByVal str As String, Optional ByVal bEventLog As Boolean = True)
        If (Me.bDebug = True) Then
            Log(str, bEventLog, 1)
        End If
    End Sub
    ''' <summary>
    ''' nDebug is the level of this message; it is written only when it is at or below the
    ''' configured level. Example: with mnDebug 2, levels 1 and 2 are written and level 3 is
    ''' dropped; with mnDebug 0 nothing is written.
    ''' </summary>
    Public Sub Log(ByVal str As String, Optional ByVal bEventLog As Boolean = True, Optional ByVal nDebug As Integer = 1)
        If (nDebug <= Me.mnDebug) Then
            ' SPC006 - always write Events to the database.
            Me.LogEventToDatabase(str)

            ' The "MIMENO: " prefix is added after the database write, so only the event log text
            ' carries it.
            If (bEventLog) Then
                Dim strSource As String = "SPC Server"
                Dim eEntryType As EventLogEntryType = EventLogEntryType.Information
                Dim strLog As String = "SPC Server"
                ' The EventLog object is created outside the Try, and the calls that check for or
                ' create the source and write the entry are inside it.
                Dim elog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog

                'SPC050 - make sure the event log writes in all versions of
                'windows even thought Server 2008 deprecated the functionality
                str = "MIMENO: " & str
                ' Failures here, such as lacking the rights to create the event source, are
                ' ignored so that logging does not raise an error to the caller.
                Try
                    If Not System.Diagnostics.EventLog.SourceExists(strSource) Then
                        System.Diagnostics.EventLog.CreateEventSource(strSource, strLog)
                    End If
                    elog.Source = strSource
                    elog.WriteEntry(str, eEntryType)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub


    '----------------------------------------------------------------------------------
    ' Adds an event item to the database event collection
    '----------------------------------------------------------------------------------
    ' Set while this thread writes an event, so a failure that the write itself logs is not
    ' written again (with the database gone, that would recurse until the stack overflows).
    <ThreadStatic> Private Shared mbLoggingEvent As Boolean
    ''' <summary>
    ''' Adds the text as an EventItem to the root's Events collection; errors in that work are
    ''' absorbed.
    ''' </summary>
    Private Sub LogEventToDatabase(ByVal str As String)
        ' Checked and set before On Error is armed, so a call that re-enters while this thread is
        ' already writing returns at once.
        If mbLoggingEvent Then Exit Sub
        mbLoggingEvent = True
        On Error GoTo L0
        ' The item is constructed with the root's Events collection and then added to it.
        Dim oEvent As EventItem = New EventItem(mroot.Events)
        oEvent.strBody = str
        mroot.Events.Add(oEvent)
L0:
        ' L0 is reached both after a normal write and after an error, so the flag is always
        ' cleared before the method returns.
        mbLoggingEvent = False
    End Sub

    '----------------------------------------------------------------------------------
    ' Attempt to solve SPC Updating Issue
    '----------------------------------------------------------------------------------
    Private Sub TestUpdate()
        On Error GoTo L0
        Dim sqlCnn As SqlConnection = New SqlConnection()
        Dim sqlCmd As SqlCommand
        Dim strTable As String
        Dim strID As String
        Dim lID As Long
        Dim strFields As String
        Dim strLastFieldName As String
        Dim dbType As Data.SqlDbType
        Dim fieldSize As Integer
        Dim vValue As Object
        Dim strSQL As String
        Dim nRows As Integer


        If Not (OpenDatabase(sqlCnn)) Then Exit Sub
        sqlCmd = New SqlCommand()
        sqlCmd.Connection = sqlCnn


        strTable = "Data"
        strID = "DataID"
        lID = 26

        'numeric
        strFields = ""
        strLastFieldName = ""
        dbType = Data.SqlDbType.Int
        fieldSize = 0
        vValue = 0

        strLastFieldName = "CharID"
        dbType = Data.SqlDbType.Int
        fieldSize = 0
        vValue = 4
        ' Each field adds one "[name]=@name" entry with a comma separator after the first,
        ' together with a typed parameter of the same name.
        strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & strLastFieldName & "]=@" & strLastFieldName
        sqlCmd.Parameters.Add("@" & strLastFieldName, dbType, fieldSize).Value = vValue

        strLastFieldName = "GageInfoID"
        dbType = Data.SqlDbType.Int
        fieldSize = 0
        vValue = 0
        strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & strLastFieldName & "]=@" & strLastFieldName
        sqlCmd.Parameters.Add("@" & strLastFieldName, dbType, fieldSize).Value = vValue

        strLastFieldName = "UserID"
        dbType = Data.SqlDbType.Int
        fieldSize = 0
        vValue = 2
        strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & strLastFieldName & "]=@" & strLastFieldName
        sqlCmd.Parameters.Add("@" & strLastFieldName, dbType, fieldSize).Value = vValue

        strLastFieldName = "Value"
        dbType = Data.SqlDbType.Float
        fieldSize = 0
        vValue = 77.3
        strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & strLastFieldName & "]=@" & strLastFieldName
        sqlCmd.Parameters.Add("@" & strLastFieldName, dbType, fieldSize).Value = vValue

        strLastFieldName = "ActiveStatus"
        dbType = Data.SqlDbType.SmallInt
        fieldSize = 0
        vValue = 0
        strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & strLastFieldName & "]=@" & strLastFieldName
        sqlCmd.Parameters.Add("@" & strLastFieldName, dbType, fieldSize).Value = vValue

        ' The key is matched through its own parameter, added after the field parameters.
        strSQL = "UPDATE [" & strTable & "] SET " & strFields & " WHERE [" & strID & "]=@" & strID
        sqlCmd.Parameters.AddWithValue("@" & strID, lID)

        sqlCmd.CommandText = strSQL

        nRows = sqlCmd.ExecuteNonQuery()
        sqlCnn.Close()

        Log("TESTUPDATE (SQL): " & strSQL, True, 1)

        Log("TESTUPDATE (nRows): " & nRows.ToString(), True, 1)

        Exit Sub
L0:
        Log("MIMENO::TestUpdate::Error: " & Err.Description, True, 1)
    End Sub

    '----------------------------------------------------
    '   Update
    '----------------------------------------------------

    Friend Function Update(ByVal strTable As String, ByVal strID As String, _
    ByVal qaFieldArray As List(Of QAField), Optional ByVal lID As Long = 0) As Boolean

        On Error GoTo L0
        Update = False
        Dim strFields As String = ""
        Dim strSQL As String
        Dim fld As QAField

        For Each fld In qaFieldArray
            If Not fld.bIdentifier Then 'Skip over primary key field
                If (Me.SQLServer) Then
                    strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & fld.strField & "]=@" & fld.strField
                Else
                    ' Access uses positional ? markers, so the parameter loop further down must
                    ' add the values in this same field order, with the key last.
                    strFields = strFields & IIf(strFields.Length > 0, ",", "") & "[" & fld.strField & "]=?"
                End If
            End If
        Next

        If (Me.SQLServer) Then
            strSQL = "UPDATE [" & strTable & "] " & _
                    "SET " & strFields & " WHERE [" & strID & "]=@" & strID
        Else
            strSQL = "UPDATE [" & strTable & "] " & _
                    "SET " & strFields & " WHERE [" & strID & "]=?"
        End If

        Dim nRows As Integer = 0

        'SPC053 - Format the SQL date when saving objects
        'SPC054 - extensible Update
        If (Me.SQLServer) Then
            Dim cnn As New SqlConnection
            If (Not OpenDatabase(cnn)) Then Exit Function

            Dim cmd As New SqlCommand(strSQL, cnn)
            For Each fld In qaFieldArray
                If Not fld.bIdentifier Then
                    ' A field whose value is Nothing is sent as DBNull so the column is set to
                    ' NULL.
                    If (IsNothing(fld.vValue)) Then
                        cmd.Parameters.Add("@" & fld.strField, fld.sqlType, fld.nSize).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@" & fld.strField, fld.sqlType, fld.nSize).Value = fld.vValue
                    End If
                End If
            Next
            ' The key parameter is added after all field parameters, matching the position of its
            ' marker at the end of the statement.
            cmd.Parameters.AddWithValue("@" & strID, lID)
            nRows = cmd.ExecuteNonQuery()
            cnn.Close()
        Else
            Dim cnn As New OleDb.OleDbConnection
            If (Not OpenDatabase(cnn)) Then Exit Function

            Dim cmd As New OleDb.OleDbCommand(strSQL, cnn)
            For Each fld In qaFieldArray
                If Not fld.bIdentifier Then
                    If (IsNothing(fld.vValue)) Then
                        cmd.Parameters.Add("@" & fld.strField, fld.oleType, fld.nSize).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@" & fld.strField, fld.oleType, fld.nSize).Value = fld.vValue
                    End If
                End If
            Next
            cmd.Parameters.AddWithValue("@" & strID, lID)
            nRows = cmd.ExecuteNonQuery()
            cnn.Close()
        End If

        Return (nRows = 1)

L0:
        Log("clsDBSupport::Update " & Err.Description)
    End Function


    '----------------------------------------------------
    ' SQL Update ( ONLY USED FOR DATA COLLECTORS - NO REVERSE ENCODE NEEDED )
    '----------------------------------------------------
    Friend Function Update(ByVal strSQL As String) As Boolean
        On Error GoTo L0
        Update = False

        If (Me.SQLServer) Then
            Dim cnn As New SqlConnection
            If (Not OpenDatabase(cnn)) Then Exit Function

            Dim cmd As New SqlCommand(strSQL, cnn)
            Update = (cmd.ExecuteNonQuery() > 0)

            cnn.Close()
        Else
            Dim cnn As New OleDb.OleDbConnection
            If (Not OpenDatabase(cnn)) Then Exit Function

            Dim cmd As New OleDb.OleDbCommand(strSQL, cnn)
            Update = (cmd.ExecuteNonQuery() > 0)

            cnn.Close()
        End If
        Exit Function
L0:
        Log("clsDBSupport::Update " & Err.Description & "SQL: " & strSQL)
    End Function


    ''' <summary>
    ''' Returns the maximum character length of one column from the COLUMNS schema collection. It
    ''' returns 200 when the source is not SQL Server, when the connection fails, or when the lookup
    ''' fails, for example when no column matches, so Rows(0) fails, or when the length is DBNull
    ''' for a non-character column, so CInt fails.
    ''' </summary>
    Friend Function SQLSchema(ByVal strTable As String, ByVal strField As String) As Integer
        On Error GoTo L0
        SQLSchema = 200

        If Not (Me.SQLServer) Then Exit Function
        Dim sqlCnn As SqlConnection = New SqlConnection
        If Not (OpenDatabase(sqlCnn)) Then Exit Function

        ' The four COLUMNS restrictions are catalog, schema, table and column name, in that order.
        Dim collectionRestrictions(3) As String
        collectionRestrictions(0) = "SPC1"
        collectionRestrictions(1) = "dbo"
        collectionRestrictions(2) = strTable
        collectionRestrictions(3) = strField
        SQLSchema = CInt(sqlCnn.GetSchema("COLUMNS", collectionRestrictions).Rows(0).Item("CHARACTER_MAXIMUM_LENGTH"))

        sqlCnn.Close()

        Exit Function
L0:
        Debug.Write("clsDBSupport::SQLSchema: " & Err.Description)
    End Function

    '----------------------------------------------------
    ' Select
    '----------------------------------------------------
    Friend Function SQLSelect(ByVal strTable As String, ByVal strID As String, _
    ByVal qaFieldArray As List(Of QAField), Optional ByVal lID As Long = 0) As Boolean
        On Error GoTo L0
        SQLSelect = False

        Dim strFields As String = ""
        Dim strFieldsWithBrackets As String = ""
        Dim strSQL As String
        Dim fld As QAField
        For Each fld In qaFieldArray
            strFieldsWithBrackets = strFieldsWithBrackets & IIf(strFieldsWithBrackets.Length > 0, ",", "") & "[" & fld.strField & "]"
        Next

        ' SELECT * is used, so every field in qaFieldArray must name a column of strTable.
        strSQL = "SELECT * FROM [" & strTable & "] WHERE [" & strID & "]=@" & strID

        Dim sqlCnn As SqlConnection = New SqlConnection()
        If (OpenDatabase(sqlCnn)) Then
            Dim sqlCmd As SqlCommand = New SqlCommand(strSQL, sqlCnn)
            sqlCmd.Parameters.AddWithValue("@" & strID, lID)
            Dim sqlDr As SqlDataReader = sqlCmd.ExecuteReader
            SQLSelect = sqlDr.HasRows

            If (sqlDr.HasRows) Then
                While sqlDr.Read
                    For Each fld In qaFieldArray
                        fld.vValue = sqlDr(fld.strField)
                    Next
                End While
            End If

            sqlDr.Close() : sqlCnn.Close()
        End If
L0:
    End Function

    '----------------------------------------------------
    ' Insert
    '----------------------------------------------------
    Friend Function Insert(ByVal strTable As String, ByVal strID As String, ByVal qaFieldArray As List(Of QAField), _
        Optional ByRef strError As String = Nothing) As Long
        On Error GoTo L0
        Insert = 0

        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim fld As QAField

        For Each fld In qaFieldArray
            If (fld.InsertParameter) Then
                strFields = strFields & (IIf(strFields.Length > 0, ",", "") & fld.WrapField)
                strValues = strValues & (IIf(strValues.Length > 0, ",", "") & "@" & fld.strField)
            End If
        Next

        Dim strSQL As String
        Dim strSQL2 As String
        strSQL = "INSERT INTO [" & strTable & "](" & strFields & ") VALUES (" & strValues & ")"
        ' Matches no rows on purpose; Fill uses it only to create a table with exactly the
        ' inserted columns.
        strSQL2 = "SELECT " & strFields & " FROM [" & strTable & "] WHERE " & strID & " = 0"

        If (Me.SQLServer) Then

            Dim sqlcnn As New SqlClient.SqlConnection
            If OpenDatabase(sqlcnn) = False Then Exit Function

            Dim sqlda As New SqlClient.SqlDataAdapter
            sqlda.SelectCommand = New SqlClient.SqlCommand(strSQL2, sqlcnn)
            sqlda.InsertCommand = New SqlClient.SqlCommand(strSQL, sqlcnn)

            For Each fld In qaFieldArray
                If (fld.InsertParameter) Then
                    ' The last argument is the source column, so on Update each parameter takes
                    ' its value from the matching column of the new DataRow.
                    sqlda.InsertCommand.Parameters.Add("@" & fld.strField, fld.sqlType, fld.nSize, fld.strField)
                End If
            Next

            Dim sqlds As New DataSet
            sqlda.Fill(sqlds)

            Dim sqldr As DataRow = sqlds.Tables(0).NewRow

            For Each fld In qaFieldArray
                If (fld.InsertParameter) Then
                    'Prevent assignment of invalid date types
                    If (fld.DateField) Then
                        ' A date field whose value is not a valid date is left unset, so the new
                        ' row keeps its default of DBNull for that column instead of failing the
                        ' insert.
                        If (IsDate(fld.vValue)) Then
                            sqldr(fld.strField) = fld.vValue
                        End If
                    Else
                        If (IsNothing(fld.vValue)) Then
                            sqldr(fld.strField) = DBNull.Value
                        Else
                            sqldr(fld.strField) = fld.vValue
                        End If
                    End If
                End If
            Next

            sqlds.Tables(0).Rows.Add(sqldr)
            sqlda.Update(sqlds)
            sqlds.AcceptChanges()

            'Retrieve the inserted value
            Insert = GetLastRecordSQL(strTable, strID, sqlcnn)

            sqlcnn.Close()
        Else

            Dim cnn As New OleDb.OleDbConnection
            If Not OpenDatabase(cnn) Then Exit Function

            Dim da As New OleDb.OleDbDataAdapter
            da.SelectCommand = New OleDb.OleDbCommand(strSQL2, cnn)
            da.InsertCommand = New OleDb.OleDbCommand(strSQL, cnn)

            For Each fld In qaFieldArray
                If (fld.InsertParameter) Then
                    ' Parameters are added in the same loop order as the VALUES list, because OLE
                    ' DB binds them by position.
                    da.InsertCommand.Parameters.AddWithValue(fld.strField, fld.UnWrapValue)
                End If
            Next
            ' The new key is read back only when the INSERT reported an affected row; otherwise
            ' Insert stays 0.
            If (da.InsertCommand.ExecuteNonQuery > 0) Then Insert = GetLastRecord(strTable, strID, cnn)

            cnn.Close()
        End If
        Exit Function

L0:
        If Not strError Is Nothing Then
            strError = strError & "Error in clsDBSupport::Insert: " & Err.Description & vbNewLine
        End If
    End Function

    ''' <summary>
    ''' Counts rows whose strField equals strName, with quotes doubled, and returns True when there
    ''' are none. strAND is appended as written, so it must start with its own space and AND, as in
    ''' " AND PartID&lt;&gt;4".
    ''' </summary>
    Friend Function UniqueName(ByVal strTable As String, ByVal strField As String, _
    ByVal strName As String, Optional ByVal strAND As String = "") As Boolean
        UniqueName = True

        Dim strSQL As String = "SELECT Count(*) FROM [" & strTable & "] WHERE " & _
        strField & "='" & Replace(strName, "'", "''") & "'"
        If (strAND.Length > 0) Then
            strSQL = strSQL & strAND
        End If

        Dim qas As New QASelect(Me)

        Dim nCount As Integer = Convert.ToInt16(qas.ExecuteScalar(strSQL))
        qas.Close()

        UniqueName = (nCount = 0)

    End Function

    ''' <summary>
    ''' Fills tbl with one QAField per column of strTable, reading names and CLR types from an empty
    ''' result set. Each field has size 0 and no value, and it is the identifier when its name
    ''' equals strID ignoring case. Returns False on any error, with FieldArray possibly already
    ''' partly filled.
    ''' </summary>
    Friend Function GetFieldsFromTable(ByRef tbl As QATable, ByVal strTable As String, ByVal strID As String) As Boolean
        On Error GoTo L0 'bypass GetFieldsFromTable Error 
        GetFieldsFromTable = False
        tbl.FieldArray.Clear()
        tbl.strTable = strTable
        tbl.strID = strID

        ' strID = 0 is meant to return no rows, so only the column metadata of the reader is used.
        Dim strSQL = "SELECT * FROM [" & strTable & "] WHERE " & strID & "=0"
        Dim aSelect As New QASelect(Me)
        Dim dr = aSelect.Execute(strSQL, Nothing)

        Dim nFields As Integer = dr.FieldCount - 1
        For index As Integer = 0 To nFields
            Dim strField As String = dr.GetName(index)
            Dim theType As System.Type = dr.GetFieldType(index)
            Dim dbType As SqlDbType = GetSqlDBType(theType)
            Dim bIdentifier As Boolean = (strField.ToUpper = strID.ToUpper)

            tbl.FieldArray.Add(New QAField(strField, dbType, 0, Nothing, bIdentifier))
        Next
        aSelect.Close()

        Return True


L0: 'bypass GetFieldsFromTable Error 
    End Function

    ''' <summary>
    ''' Uses a SqlParameter to translate: the DbType converter turns the CLR type name into the
    ''' DbType member of the same name, and setting DbType updates SqlDbType. Example: Int32 gives
    ''' Int, String gives NVarChar, DateTime gives DateTime and Double gives Float. A name with no
    ''' matching member leaves the parameter's default type.
    ''' </summary>
    Private Function GetSqlDBType(ByVal theType As System.Type) As System.Data.SqlDbType
        Dim p As New SqlClient.SqlParameter
        Dim tc As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(p.DbType)
        ' CanConvertFrom is asked about the column type itself rather than its name, so only
        ' String columns take this branch and every other type goes through the guarded branch
        ' below.
        If (tc.CanConvertFrom(theType)) Then
            p.DbType = tc.ConvertFrom(theType.Name)
        Else
            Try
                p.DbType = tc.ConvertFrom(theType.Name)
            Catch ex As Exception
            End Try
        End If
        Return p.SqlDbType
    End Function

    ''' <summary>
    ''' Returns the SourceID of the source with this exact name; when none exists it inserts a new
    ''' Source row through QATable.Save and returns that result. Any error returns 0.
    ''' </summary>
    Public Function GetSourceIDFromName(ByVal strName As String, Optional ByVal bAddIfNotFound As Boolean = True) As Integer
        On Error GoTo L0 'bypass getsourceidfromname error 
        GetSourceIDFromName = 0

        Dim strSQL As String = "SELECT SourceID FROM Source WHERE SourceName='" & Replace(strName, "'", "''") & "'"
        Dim qas As New QASelect(Me)
        qas.Execute(strSQL, Nothing)

        If (qas.Read) Then
            Return qas.Value("SourceID")
        End If
        qas.Close()

        Dim tbl As New QATable
        If (Me.GetFieldsFromTable(tbl, "Source", "SourceID")) Then
            tbl.SetValue("SourceName", strName)
            GetSourceIDFromName = tbl.Save(Me, True, Nothing)
        End If

L0: 'bypass getsourceidfromname error 
    End Function

    ''' <summary>
    ''' Read by dm to decide whether to log at all.
    ''' </summary>
    Friend Function bDebug() As Boolean
        Return mbDebug
    End Function
    Friend Function nDebug() As Integer
        Return mnDebug
    End Function

    ''' <summary>
    ''' Returns the TraceID of the first trace with this exact name through QASelect, or 0 when none
    ''' matches or any step fails.
    ''' </summary>
    Public Function GetTraceIDFromName(ByVal strTrace As String) As Integer
        On Error GoTo L0 'bypass gettraceidfromname error 
        GetTraceIDFromName = 0

        Dim strSQL As String = "SELECT TraceID FROM Trace WHERE " & _
            "TraceName = '" & Replace(strTrace, "'", "''") & "'"
        Dim qas As New QASelect(Me)
        qas.Execute(strSQL, Nothing)
        If (qas.Read) Then
            GetTraceIDFromName = qas.ValueInt32(0)
        End If
        qas.Close()

L0: 'bypass gettraceidfromname error 
    End Function

    ''' <summary>
    ''' Rewrites a date string as year/month/day with four- and two-digit parts, plus
    ''' hours:minutes:seconds in 24-hour form, whatever the culture. A blank argument uses the
    ''' current time. When the text cannot be read as a date, the error path returns the input
    ''' unchanged, because the result is set to strDate before parsing.
    ''' </summary>
    Friend Function ModifyRegionalDate(Optional ByVal strDate As String = "") As String
        On Error GoTo L0 'bypass ModifyRegionalDate error 
        ModifyRegionalDate = ""
        If (strDate = "") Then strDate = Now()

        ModifyRegionalDate = strDate

        Dim yr As Integer = DatePart("yyyy", strDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim mth As Integer = DatePart("m", strDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim dy As Integer = DatePart("d", strDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim hr As Integer = DatePart("h", strDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim nmin As Integer = DatePart("n", strDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim sec As Integer = DatePart("s", strDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        Dim yr1 As String = Format(yr, "0000")
        Dim mth1 As String = Format(mth, "00")
        Dim dy1 As String = Format(dy, "00")
        Dim hr1 As String = Format(hr, "00")
        Dim min1 As String = Format(nmin, "00")
        Dim sec1 As String = Format(sec, "00")

        ' SPC037 - only add time if not 12am
        Dim strtime As String = ""
        ' The time is left off only at exactly midnight: 00:00:00 gives a date alone, while
        ' 14:05:09 appends " 14:05:09".
        If (hr > 0) Or (nmin > 0) Or (sec > 0) Then strtime = " " & hr1 & ":" & min1 & ":" & sec1

        Return yr1 & "/" & mth1 & "/" & dy1 & strtime
L0: 'bypass ModifyRegionalDate error 
    End Function

#End Region

End Class
