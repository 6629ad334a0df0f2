''' <summary>
''' Represents a record of the Privilege table, keyed on PrivID with PrivName as its name column;
''' the parented constructor takes its database from the owning QAPrivCollection before Init calls
''' BuildTable.
''' </summary>
Public Class QAPriv : Inherits QAObject

    Friend mParent As QAPrivCollection

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal cParent As QAPrivCollection)
        mParent = cParent
        DB = mParent.DB
        Init()
    End Sub
    Private Sub Init()
        mstrTable = "Privilege"
        mstrFieldID = "PrivID"
        mstrFieldName = "PrivName"
        BuildTable()
    End Sub
    Friend Property Parent() As QAPrivCollection
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As QAPrivCollection)
            mParent = Value
        End Set
    End Property
End Class
