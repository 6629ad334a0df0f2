' Keeps a list of event-trail records read from or written to the EventTrail table through the
' database helper held in DB. Populate clears the list, runs a select and turns each result row
' into an EventItem bound to this collection. Add binds a caller-built item, saves it and then
' appends it. DB must be set first, because the reader and each item's field layout come from it.
Imports System.Collections

Public Class EventCollection
    Inherits CollectionBase

    Private mDB As clsDBSupport
    Friend Property DB() As clsDBSupport
        Get
            Return mDB
        End Get
        Set(ByVal Value As clsDBSupport)
            mDB = Value
        End Set
    End Property

    ' Internal add (private)
    Friend Sub AddToCollection(ByVal aEvent As EventItem)
        List.Add(aEvent)
    End Sub
    ' Public add calls the internal add
    Public Sub Add(ByVal aEvent As EventItem)
        aEvent.Parent = Me        ' Binding!
        aEvent.Save()
        AddToCollection(aEvent)
    End Sub

#Region "Public interface"
    Public Function Purge() As Boolean
        Purge = True
    End Function

    Public Function TextLength() As Integer
        TextLength = DB.SQLSchema("EventTrail", "EventLog")
    End Function

    Public Function Populate(Optional ByVal lEventID As Long = 0) As Boolean
        Clear()
        ' For example, Populate(5) gives "SELECT * FROM EventTrail WHERE EventTrailID=5;", while
        ' zero or a negative ID selects every row.
        Dim strSQL As String = "SELECT * FROM EventTrail" + IIf(lEventID > 0, " WHERE EventTrailID=" & lEventID.ToString & ";", ";")
        Populate = PopulateEvents(strSQL)
    End Function

    Private Function PopulateEvents(ByVal strSQL As String) As Boolean
        On Error GoTo L0

        PopulateEvents = False

        Dim reader As QASelect = New QASelect(mDB)
        reader.Execute(strSQL, Nothing)

        Do While reader.Read
            Dim EventItem As MIMENO.EventItem = New MIMENO.EventItem(Me)
            EventItem.Load(reader)
            AddToCollection(EventItem)
            EventItem = Nothing
        Loop
        reader.Close()
        PopulateEvents = True
        Exit Function

L0:
        reader.Close()
    End Function
#End Region

End Class
