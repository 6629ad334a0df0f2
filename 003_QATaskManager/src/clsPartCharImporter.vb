Imports MIMENO
Namespace QAImportManager
    ''' <summary>
    ''' Imports part and characteristic definitions from an XML file through Parts.setXML.
    ''' </summary>
    Public Class clsPartCharImporter
        ''' <summary>
        ''' Reads the XML file named by the Path of Task row lTaskID. strError receives the report:
        ''' the number of parts read, or what went wrong.
        ''' </summary>
        Public Function ImportPartChars(ByVal lTaskID As Integer, ByRef strError As String) As Boolean
            On Error GoTo ErrHandler
            ImportPartChars = False
            Dim api As New clsQADatabase(True)
            api.Tasks.Populate(lTaskID)
            If api.Tasks.Count <> 1 Then
                strError = "Task not found: " & lTaskID.ToString
                Exit Function
            End If
            Dim strPath As String = api.Tasks(0).strPath
            Dim doc As New Xml.XmlDocument
            doc.Load(strPath)
            Dim nParts As Integer = api.Parts.setXML(doc.DocumentElement)
            strError = nParts.ToString & " parts imported from " & strPath
            Return nParts > 0
ErrHandler:
            strError = "Error importing task " & lTaskID.ToString & ": " & Err.Description
        End Function
    End Class
End Namespace
