Imports System.Data.OleDb


' The QATemplateCollection class for a collection of QATemplate records
Public Class QATemplateCollection
    Inherits System.Collections.CollectionBase

    ' The Vista database object - always clsDBSupport
    ' This is a pointer to the singleton DB - not an actual instance
    Private mDB As clsDBSupport

    Friend Property DB() As clsDBSupport
        Get
            Return mDB
        End Get

        Set(ByVal value As clsDBSupport)
            mDB = value
        End Set
    End Property


    ' Routine to add a variable to the collection. Generally not called by the user
    Friend Sub AddToCollection(ByVal obj As QATemplate)
        List.Add(obj)
    End Sub

    ' Explicitly add a template 
   Public Sub Add(ByVal obj As QATemplate)

      ' Parent is set before Save. The template joins the list only after Save returns, so a Save
      ' that throws leaves the collection unchanged.
      obj.Parent = Me

      ' Save as a new entry
    obj.Save()
      ' Add to the collection (to flag as a new entry)
      AddToCollection(obj)

   End Sub

    Public Function Populate(Optional ByVal lID As Long = 0) As Boolean

        ' Clear out the collection
        Clear()

        Dim strSQL As String
        ' An ID of 0 or less reads every QATableTrail row; a positive ID reads at most that one.
        strSQL = "SELECT * FROM QATableTrail" + IIf(lID > 0, " WHERE QATableTrailID=" & lID.ToString() & ";", ";")
        Populate = PopulateTemplates(strSQL)

    End Function


    Private Function PopulateTemplates(ByVal strSQL As String) As Boolean

        ' On error go straight to the routine end
        On Error GoTo Routine_Error

        ' Assume Failure until successful
        PopulateTemplates = False

        ' mDB must be set before populating. Any error returns False, with rows read so far left
        ' in the collection.
        Dim reader As New QASelect(mDB)

        ' Read records
        reader.Execute(strSQL, Nothing)
        While reader.Read()

            ' Create a template object
            Dim template As New QATemplate

            ' Load the template from the record set
            template.Load(reader)

            ' Add this template to the collection
            AddToCollection(template)

            ' Get ready for the next one
            template = Nothing

        End While
        reader.Close()

        Return True

        ' The routine end - all errors go here
Routine_Error:
        reader.Close()

        ' Return Failure
        Return False

    End Function


End Class
