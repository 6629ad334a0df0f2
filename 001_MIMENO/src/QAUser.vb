Option Explicit On


Public Class QAUser
    Inherits QAObject

    ''' <summary>
    ''' Set by both constructors, and the object's DB is taken from it, so the parent must not be
    ''' Nothing at construction.
    ''' </summary>
    Friend mParent As QAUserCollection

    Private Const STR_FIELD_PRIVID = "PrivID"
    Private Const STR_FIELD_LASTLOGIN As String = "LastLogin"
    Private Const STR_FIELD_LASTLOGOUT As String = "LastLogout"

    ''' <summary>
    ''' The parent is the database's Users collection.
    ''' </summary>
    Public Sub New(root As clsQADatabase)
        mParent = root.Users
        DB = mParent.DB
        Init()
    End Sub
    Public Sub New(cParent As QAUserCollection)
        mParent = cParent
        DB = mParent.DB
        Init()
    End Sub
    ''' <summary>
    ''' Sets the table, key and name fields before BuildTable is called.
    ''' </summary>
    Private Sub Init()
        mstrTable = "User"
        mstrFieldID = "UserID"
        mstrFieldName = "UserName"
        BuildTable()
    End Sub

    ' Internal access by clsQAUserCollection
    Friend Property Parent As QAUserCollection
        Get
            Return mParent
        End Get
        Set(value As QAUserCollection)
            mParent = value
        End Set
    End Property

    ''' <summary>
    ''' UserID and UserName are aliases of the inherited ID and Name.
    ''' </summary>
    Public Property UserID As Long
        Get
            Return ID
        End Get
        Set(value As Long)
            ID = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
    Public Property PrivID As Long
        Get
            Return Me(STR_FIELD_PRIVID)
        End Get
        Set(value As Long)
            Me(STR_FIELD_PRIVID) = value
        End Set
    End Property


    ''' <summary>
    ''' A database null reads back as DateTime.MinValue, never Nothing, so callers should compare
    ''' with MinValue rather than test HasValue.
    ''' </summary>
    Public Property LastLogin As DateTime?
        Get
            If Me(STR_FIELD_LASTLOGIN) Is DBNull.Value Then
                Return System.DateTime.MinValue
            Else
                Return CType(Me(STR_FIELD_LASTLOGIN), DateTime?)
            End If
        End Get
        Set(value As DateTime?)
            Me(STR_FIELD_LASTLOGIN) = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same null rule as LastLogin: DBNull becomes DateTime.MinValue.
    ''' </summary>
    Public Property LastLogout As DateTime?
        Get
            If Me(STR_FIELD_LASTLOGOUT) Is DBNull.Value Then
                Return System.DateTime.MinValue
            Else
                Return CType(Me(STR_FIELD_LASTLOGOUT), DateTime?)
            End If
        End Get
        Set(value As DateTime?)
            Me(STR_FIELD_LASTLOGOUT) = value
        End Set
    End Property

#Region "Overrides"
    ''' <summary>
    ''' Fills a new record with starting values. Because of On Error GoTo L0, a failing SetValue
    ''' silently skips every field after it.
    ''' </summary>
    Public Sub Defaults()
        On Error GoTo L0
        mTable.SetValue("UserID", 0)
        mTable.SetValue("UserName", "")
        mTable.SetValue("ActiveStatus", 0)
        mTable.SetValue("AccessControl", 0)
        mTable.SetValue("LastEdit", "API")
        mTable.SetValue("LastEditDate", Now())
        mTable.SetValue(STR_FIELD_PRIVID, 0)
        ' No shared password: each new user gets a random value until a password is set.
        mTable.SetValue("Password", Guid.NewGuid().ToString("N"))
        ' Login and logout both start at the current time.
        mTable.SetValue(STR_FIELD_LASTLOGIN, Now())
        mTable.SetValue(STR_FIELD_LASTLOGOUT, Now())
        mTable.SetValue("GroupID", -1)
        mTable.SetValue("Running", 0)
        mTable.SetValue("WebUser", 0)
        mTable.SetValue("PasswordNeverExpires", 1)
        mTable.SetValue("EmailID", 0)
        mTable.SetValue("Service", 0)
        ' The expiry date is ten years before now, set together with PasswordNeverExpires=1.
        mTable.SetValue("PasswordExpires", DateAdd(DateInterval.Year, -10, Now()))
L0:
    End Sub
#End Region

End Class
