''' <summary>
''' The single row of the Sundry table: database label, trace slot count, version and the
''' service's status fields. Populate never throws; on error the last values stay.
''' </summary>
Public Class Sundry
    Inherits QAObject

    Friend Sub New(ByVal db As clsDBSupport)
        Me.DB = db
        mstrTable = "Sundry"
        mstrFieldID = "SundryID"
        mstrFieldName = "DatabaseName"
    End Sub

    ''' <summary>
    ''' The field list is read from the database on first use, since settings are loaded after
    ''' the root object is created.
    ''' </summary>
    Public Function Populate() As Boolean
        On Error GoTo L0
        Populate = False
        If FieldCount() = 0 Then BuildTable()
        Dim sel As New QASelect(DB)
        sel.Execute("SELECT * FROM [Sundry];")
        If sel.Read() Then Populate = Load(sel)
        sel.Close()
L0:
    End Function

    Public ReadOnly Property DatabaseName() As String
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property TraceCount() As Integer
        Get
            Return ValueInt("TraceCount", 1)
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return "" & Me("VersionSF")
        End Get
    End Property

    Public ReadOnly Property EventDetail() As Integer
        Get
            Return ValueInt("EventDetail")
        End Get
    End Property

    ''' <summary>
    ''' A write goes to the database at once.
    ''' </summary>
    Public Property RestartService() As Integer
        Get
            Return ValueInt("RestartService")
        End Get
        Set(ByVal Value As Integer)
            Me("RestartService") = Value
            SetField("RestartService", Value)
        End Set
    End Property

    ''' <summary>
    ''' Stamps the current time so that clients can see the service is running.
    ''' </summary>
    Public Function SPCServerTic() As Boolean
        Me("SPCServerTic") = Now()
        Return Save(False) > 0
    End Function

    ''' <summary>
    ''' Writes the current time to WriteTest and returns what reads back from the database.
    ''' </summary>
    Public Function WriteTest() As String
        Me("WriteTest") = Now()
        Save(False)
        Me("WriteTest") = Nothing
        Populate()
        Return "" & Me("WriteTest")
    End Function
End Class
