
''' <summary>
''' Loads Gage rows into a list of QAGage objects using the database helper from clsQACollection.
''' Populate, PopulateSQL and PopulateReminders each clear the list and pass a select to
''' PopulateGages, which makes a gage bound to this collection for each result row. For example,
''' Populate(7) runs "SELECT * FROM Gage WHERE GageID=7;". When a DataSet is supplied, PopulateGages
''' only executes the query against it and adds no items. Upload walks every row of every table,
''' then saves and adds each gage that loads and has a unique name. It returns that count, or 0 if
''' an error is raised.
''' </summary>
Public Class QAGageCollection
    Inherits clsQACollection

    Public Sub New()
        mstrTable = "Gage"
        mstrFieldID = "GageID"
        mstrFieldName = "UserGageID"
        mstrSQLALL = "SELECT * FROM [Gage];"
    End Sub

    ' Internal add (private)
    Friend Sub AddToCollection(ByVal obj As QAGage)
        MyBase.List.Add(obj)
    End Sub
    ' Public add calls the internal add
    Public Sub Add(ByVal obj As QAGage)
        obj.Save(True)
        AddToCollection(obj)
    End Sub

    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean
        Clear()
        Dim strSQL As String = "SELECT * FROM " & mstrTable + IIf(lID > 0, " WHERE " & mstrFieldID & "=" & lID.ToString & ";", ";")
        Populate = PopulateGages(strSQL)
    End Function

    Public Function PopulateSQL(ByVal strSQL As String) As Boolean
        Clear()
        Return PopulateGages(strSQL)
    End Function

    Public Function PopulateReminders() As Boolean
        Clear()
        Dim strSQL As String = "SELECT * FROM Gage WHERE Gage.Reminder=1 ORDER BY GageID"
        Return PopulateGages(strSQL)
    End Function

    Public Overrides Function PopulateDataset(ByVal strSQL As String, ByRef ds As System.Data.DataSet) As System.Data.DataSet
        Clear()
        ds.DataSetName = root.Sundry.DatabaseName
        PopulateGages(strSQL, ds)
        Return ds
    End Function

    Private Function PopulateGages(ByVal strSQL As String, Optional ByVal ds As DataSet = Nothing) As Boolean
        On Error GoTo L0

        PopulateGages = False

        Dim reader As QASelect = New QASelect(DB)
        reader.Execute(strSQL, ds)

        If ds IsNot Nothing Then
            reader.Close()
            Return True
        End If

        While reader.Read
            Dim Gage As QAGage = New QAGage(Me)
            Gage.Load(reader)
            AddToCollection(Gage)
            Gage = Nothing
        End While

        reader.Close()
        Return True

L0:
        reader.Close()
        Return False
    End Function

    Public Function Upload(ByVal ds As DataSet) As Integer
        On Error GoTo L0

        Upload = 0

        Dim nCount As Integer = 0
        Dim Gage As QAGage
        Dim dt As DataTable
        Dim row As DataRow
        For Each dt In ds.Tables
            For Each row In dt.Rows
                Gage = New QAGage(Me)
                If Gage.Load(dt, row) Then
                    If DB.UniqueName(mstrTable, mstrFieldName, Gage.Name, "") Then
                        Gage.Save(True)
                        AddToCollection(Gage)
                        nCount += 1
                    End If
                End If
            Next
        Next
        Gage = Nothing

        Return nCount

L0:
    End Function

End Class
