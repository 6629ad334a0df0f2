''' <summary>
''' The rows of the [User] table. The service's concurrent-user seat is the row whose Service
''' column is set: Running marks it taken, LastLogin is its last tick and LastLogout its release.
''' </summary>
Public Class QAUserCollection
    Inherits clsQACollection

    Private Const STR_SQL_SERVICE As String = "SELECT * FROM [User] WHERE Service<>0;"

    Public Sub New()
        mstrTable = "User"
        mstrFieldID = "UserID"
        mstrFieldName = "UserName"
        mstrSQLALL = "SELECT * FROM [User];"
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As QAUser
        Get
            Return CType(List(index), QAUser)
        End Get
    End Property

    ''' <summary>
    ''' An ID of 0 loads every user. False when no row was found.
    ''' </summary>
    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean
        Clear()
        Dim strSQL As String = "SELECT * FROM [User]" & IIf(lID > 0, " WHERE UserID=@UserID", " ORDER BY UserName") & ";"
        Return PopulateItems(strSQL, Nothing, New SqlClient.SqlParameter("@UserID", lID)) And Count > 0
    End Function

    Public Function Populate(ByVal strName As String) As QAUser
        Populate = Nothing
        Clear()
        If PopulateItems("SELECT * FROM [User] WHERE UserName=@UserName;", Nothing, New SqlClient.SqlParameter("@UserName", strName)) And Count > 0 Then
            Populate = Me(0)
        End If
    End Function

#Region "QAUserCollection - UPLOAD"
    ''' <summary>
    ''' The users not yet uploaded, or just the one given by lID when it is above 0.
    ''' </summary>
    Public Function GetUpload(ByRef ds As DataSet, Optional ByVal lID As Long = 0) As DataSet
        Dim strSQL As String = "SELECT * FROM [User] WHERE [User].[UserID]>0 AND [User].[Upload]=0" & IIf(lID > 0, " AND [User].[UserID]=@UserID", "") & ";"
        Clear()
        ds.DataSetName = root.Sundry.DatabaseName
        PopulateItems(strSQL, ds, New SqlClient.SqlParameter("@UserID", lID))
        Return ds
    End Function

    Public Function MarkUpload() As Boolean
        Return SetEach("SELECT * FROM [User] WHERE [Upload]=0;", "Upload", 1, "UploadDate")
    End Function

    ''' <summary>
    ''' Rows already uploaded from the same source (SourceID) are updated, the others added.
    ''' Returns the number saved.
    ''' </summary>
    Public Function Upload(ByVal ds As DataSet) As Integer
        On Error GoTo L0
        Dim cnt As Integer = 0
        For Each table As DataTable In ds.Tables
            For Each row As DataRow In table.Rows
                Dim obj As New QAUser(Me)
                If obj.Load(table, row) Then
                    Dim lSourceID As Long = obj.ID
                    Dim sel As New QASelect(DB)
                    sel.Execute("SELECT UserID FROM [User] WHERE SourceID=@SourceID", Nothing, {New SqlClient.SqlParameter("@SourceID", lSourceID)})
                    Dim bAdd As Boolean = Not sel.Read()
                    obj.ID = IIf(bAdd, 0, sel.Value("UserID"))
                    sel.Close()
                    obj("SourceID") = lSourceID
                    If obj.Save(bAdd) > 0 Then
                        List.Add(obj)
                        cnt += 1
                    End If
                End If
            Next
        Next
        Return cnt
L0:
        DB.Log("Error in QAUserCollection::Upload: " & Err.Description, True, 1)
        Return cnt
    End Function
#End Region

#Region "QAUserCollection - Service seat"
    ''' <summary>
    ''' Takes the service's seat, adding its [User] row the first time.
    ''' </summary>
    Public Function AddServerLicense() As Boolean
        On Error GoTo L0
        Clear()
        If PopulateItems(STR_SQL_SERVICE) And Count = 0 Then
            Dim obj As New QAUser(Me)
            obj.Defaults()
            obj.UserName = "SPCService"
            obj("Service") = 1
            If obj.Save(True) = 0 Then Return False
        End If
        Return SetEach(STR_SQL_SERVICE, "Running", 1, "LastLogin")
L0:
        Return False
    End Function

    Public Function UpdateServerLicense() As Boolean
        Return SetEach("SELECT * FROM [User] WHERE Service<>0 AND Running<>0;", "Running", 1, "LastLogin")
    End Function

    Public Function ClearServerLicense() As Boolean
        Return SetEach(STR_SQL_SERVICE, "Running", 0, "LastLogout")
    End Function
#End Region

#Region "QAUserCollection - Private"
    ''' <summary>
    ''' Sets strField to nValue and strDateField to now on each row strSQL selects. True when
    ''' at least one row was selected and every one was written.
    ''' </summary>
    Private Function SetEach(ByVal strSQL As String, ByVal strField As String, ByVal nValue As Integer, ByVal strDateField As String) As Boolean
        On Error GoTo L0
        SetEach = False
        Clear()
        If Not PopulateItems(strSQL) Then Exit Function
        For Each obj As QAUser In List
            obj(strField) = nValue
            obj(strDateField) = Now()
            If obj.Save(False) = 0 Then Exit Function
        Next
        Return Count > 0
L0:
        DB.Log("Error in QAUserCollection::SetEach: " & Err.Description, True, 1)
    End Function

    Friend Overrides Function PopulateItems(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        Return PopulateItems(strSQL, ds, Nothing)
    End Function

    ''' <summary>
    ''' params hold the values of the SQL's @ names.
    ''' </summary>
    Private Overloads Function PopulateItems(ByVal strSQL As String, ByVal ds As DataSet, ByVal ParamArray params() As SqlClient.SqlParameter) As Boolean
        On Error GoTo L0
        PopulateItems = False
        Dim sel As New QASelect(DB)
        sel.Execute(strSQL, ds, params)
        If ds Is Nothing Then
            While sel.Read()
                Dim obj As New QAUser(Me)
                obj.Load(sel)
                List.Add(obj)
            End While
        End If
        sel.Close()
        Return True
L0:
        DB.dm("QAUserCollection::PopulateItems::Error: " & Err.Description, True)
    End Function
#End Region
End Class
