' Describes one database column for building SQL: its name, its SQL Server type with a derived OLE
' DB type, its size, its value and whether it is the identifier. The constructor maps the
' SqlDbType to an OleDbType through GetOleDBType. WrapField and WrapValue turn the name and value
' into SQL text, and InsertParameter tells whether the field takes part. UnWrapValue strips #
' delimiters back off date values.
Imports System.Data.OleDb

Friend Class QAField
    '----------------------------------------------------------------------- Init
    Public bIdentifier As Boolean
    Public strField As String
    Public oleType As OleDbType
    Public sqlType As SqlDbType
    Public nSize As Integer
    Public vValue As Object
    '----------------------------------------------------------------- Properties
    Public ReadOnly Property InsertParameter() As Object
        Get
            ' False for the identifier field or when no value is set; True otherwise.
            InsertParameter = Not bIdentifier And (Not vValue Is Nothing)
        End Get
    End Property
    Public Property Value() As Object
        Get
            ' An unset value reads back as an empty string, while vValue itself stays Nothing.
            If vValue Is Nothing Then
                Value = ""
            Else
                Value = vValue
            End If
        End Get
        Set(ByVal Value As Object)
            vValue = Value
        End Set
    End Property
    ''' <summary>
    ''' The type defaults to Int, so a field built from a name alone is written by WrapValue as a
    ''' bare number.
    ''' </summary>
    Public Sub New(ByVal sField As String, Optional ByVal dType As System.Data.SqlDbType = System.Data.SqlDbType.Int, Optional ByVal nFieldSize As Integer = 0, Optional ByVal val As Object = Nothing, Optional ByVal bID As Boolean = False)
        bIdentifier = bID
        strField = sField
        sqlType = dType
        oleType = GetOleDBType(dType)
        nSize = nFieldSize
        vValue = val
    End Sub
    Public ReadOnly Property DateField() As Object
        Get
            DateField = (sqlType = SqlDbType.Date Or _
            sqlType = SqlDbType.DateTime Or _
            sqlType = SqlDbType.DateTime2 Or _
            sqlType = SqlDbType.SmallDateTime Or _
            sqlType = SqlDbType.Time Or _
            sqlType = SqlDbType.Timestamp)
        End Get
    End Property
    '--------------------------------------------------------------- Subroutines
    Private Function GetOleDBType(ByVal sqlDBType As SqlDbType) As Object
        ' Types not listed, such as BigInt or Decimal, fall to VarChar, so WrapValue quotes them.
        ' Timestamp also maps to VarChar, even though DateField counts it as a date.
        GetOleDBType = OleDbType.Empty

        Select Case sqlDBType
            Case SqlDbType.Bit
                GetOleDBType = OleDbType.Boolean
            Case SqlDbType.Int
                GetOleDBType = OleDbType.Integer
            Case SqlDbType.SmallInt
                GetOleDBType = OleDbType.SmallInt
            Case SqlDbType.Date, SqlDbType.DateTime, SqlDbType.DateTime2, SqlDbType.SmallDateTime, SqlDbType.Time
                GetOleDBType = OleDbType.Date
            Case SqlDbType.NChar, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.VarChar
                GetOleDBType = OleDbType.VarChar
            Case SqlDbType.Float
                GetOleDBType = OleDbType.Double
            Case Else
                GetOleDBType = OleDbType.VarChar

        End Select
    End Function
    Public Function WrapField() As String
        WrapField = "[" + strField + "]"
    End Function
    ''' <summary>
    ''' vValue must be set, since ToString is called on it. The second Select overrides the first:
    ''' Date and DateTime end up as #yyyy-MM-dd HH:mm:ss# in any culture, while other date types
    ''' keep the quoted form. Text doubles quotes, so it's becomes 'it''s'.
    ''' </summary>
    Public Function WrapValue() As String
        ' Bit and Float fields match neither Select and keep the plain ToString text; for example,
        ' a Bit value gives True, unquoted.
        WrapValue = vValue.ToString()

        Select Case oleType
            Case OleDbType.Integer
                WrapValue = vValue.ToString
            Case OleDbType.VarChar
                WrapValue = "'" + vValue.ToString.Trim.Replace("'", "''") + "'"
            Case OleDbType.Date, OleDbType.DBTime
                WrapValue = "'" + vValue.ToString.Trim.Replace("'", "''") + "'"
        End Select

        Select Case sqlType
            Case SqlDbType.Int
                WrapValue = vValue.ToString
            Case SqlDbType.VarChar
                WrapValue = "'" + vValue.ToString.Trim.Replace("'", "''") + "'"
            Case SqlDbType.DateTime, SqlDbType.Date
                WrapValue = "#" + String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss}", vValue).Trim + "#"
        End Select
    End Function
    Public Function UnWrapValue() As Object
        On Error GoTo EH
        UnWrapValue = Nothing
        ' Nothing stays Nothing, and any other value comes back as text. For date fields, text
        ' that both starts and ends with # loses those two characters, so #abc# becomes abc, and
        ' text without both marks is returned unchanged.
        If Not vValue Is Nothing Then
            UnWrapValue = vValue.ToString
            If DateField Then
                Dim strIn As String
                Dim strT0 As String
                Dim strTE As String

                strIn = vValue.ToString
                strT0 = Left(strIn, 1)
                strTE = Right(strIn, 1)
                If strT0 = "#" And strTE = "#" Then
                    UnWrapValue = Mid(strIn, 2, strIn.Length - 2)
                End If
            End If
        End If
EH:
    End Function

End Class
