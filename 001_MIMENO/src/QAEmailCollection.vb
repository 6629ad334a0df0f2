' Loads, adds and uploads email trail records, each held as a QAEmail whose parent is this
' collection. Every Populate variant clears the list first and then hands a SELECT to
' PopulateEmails. PopulateEmails reads the rows through QASelect and loads each one into a new
' QAEmail. Add and Upload instead save each record before listing it.
Imports System.Data.OleDb

Public Class QAEmailCollection : Inherits clsQACollection
    '----------------------------------------------------------------------- INIT
    Public Sub New()
        mstrTable = "EmailTrail"
        mstrFieldID = "EmailTrailID"
        mstrFieldName = "Subject"
        mstrSQLALL = "SELECT * FROM [EmailTrail];"
    End Sub
    Friend Sub AddToCollection(ByVal obj As QAEmail)
        List.Add(obj)
    End Sub
    Public Sub Add(ByVal obj As QAEmail)
        ' Saving comes first, so if Save throws, the record never reaches the list.
        obj.Save(True)
        AddToCollection(obj)
    End Sub
    '-------------------------------------------------------------------- API
    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean
        Clear()
        ' An lID of 0 or less selects every row. For example, lID 5 gives SELECT * FROM EmailTrail
        ' WHERE EmailTrailID=5;
        Dim strSQL As String = "SELECT * FROM " + mstrTable + IIf(lID > 0, " WHERE " + mstrFieldID + "=" + lID.ToString + ";", ";")
        Populate = PopulateEmails(strSQL)
    End Function
    Public Function Populate(ByVal strSQL As String) As Boolean
        Clear()
        Populate = PopulateEmails(strSQL)
    End Function

    Public Function PopulateNotSent(Optional ByRef strError As String = Nothing) As Boolean
        Clear()
        Dim strSQL As String = "SELECT * FROM EmailTrail WHERE EmailSent=0;"
        PopulateNotSent = PopulateEmails(strSQL, strError)
    End Function

    Public Function Upload(ByVal ds As System.Data.DataSet) As Boolean
        On Error GoTo EH
        ' If any row fails, the handler falls through with the result still False, and rows saved
        ' before the failure stay saved and listed.
        Upload = False

        Dim c As QAEmail

        Dim dt As System.Data.DataTable
        Dim dr As System.Data.DataRow
        For Each dt In ds.Tables
            For Each dr In dt.Rows

                c = New QAEmail(Me)
                c.Load(dt, dr)
                c.Save(True)
                AddToCollection(c)

            Next dr
        Next dt
        c = Nothing

        Return True
EH:
    End Function

    Private Function PopulateEmails(ByVal strSQL As String, Optional ByRef strError As String = Nothing) As Boolean
        On Error GoTo EH
        PopulateEmails = False
        Dim sel As QASelect
        sel = New QASelect(DB)
        sel.Execute(strSQL, Nothing)

        While sel.Read
            Dim oEmail As QAEmail
            oEmail = New QAEmail(Me)
            oEmail.Load(sel)
            AddToCollection(oEmail)
            oEmail = Nothing
        End While
        sel.Close()
        ' strError is written only when the caller passed a non-Nothing string. It is cleared on
        ' success, and on failure it gets the error text while the function returns False.
        If Not IsNothing(strError) Then
            strError = ""
        End If
        Return True
EH:
        sel.Close()
        If Not IsNothing(strError) Then
            strError = Err.Description
        End If
    End Function

End Class
