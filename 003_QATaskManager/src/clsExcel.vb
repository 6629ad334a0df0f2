Imports MIMENO
Namespace QAExportManager
    ''' <summary>
    ''' Exports an analysis's data as a CSV file that Excel opens: the date and one column per
    ''' characteristic, merged by time as QAMultiData builds them. No Excel or COM is involved.
    ''' </summary>
    Public Class clsExcel
        Public Event ExcelExportEvent(ByVal dte As DateTime, ByVal str As String)

        ''' <summary>
        ''' Writes strPath/&lt;analysis name&gt;.csv, replacing an older file. oOptions is not used.
        ''' What was written, or the error, is reported through ExcelExportEvent.
        ''' </summary>
        Public Sub ExportAnalysis(ByVal lAnalID As Long, ByVal strPath As String, ByVal oOptions As Object)
            On Error GoTo ErrHandler
            Dim api As New clsQADatabase(True)
            Dim anal As QAAnalysis = api.Analysis.Populate(lAnalID)
            Dim ds As New DataSet
            anal.Characteristics.Populate()
            anal.Data.GetDataset(ds)

            Dim dt As DataTable = ds.Tables(0)
            Dim strFile As String = IO.Path.Combine(strPath, anal.Name & ".csv")
            Dim sb As New Text.StringBuilder
            Dim nCol As Integer
            ' Column 0 is QAMultiData's row number, which is not exported.
            For nCol = 1 To dt.Columns.Count - 1
                sb.Append(IIf(nCol > 1, ",", "") & CsvField(dt.Columns(nCol).ColumnName))
            Next
            sb.AppendLine()
            For Each row As DataRow In dt.Rows
                sb.Append(CDate(row(1)).ToString("yyyy-MM-dd HH:mm:ss"))
                For nCol = 2 To dt.Columns.Count - 1
                    sb.Append(",")
                    If Not IsDBNull(row(nCol)) Then sb.Append(CDbl(row(nCol)).ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                sb.AppendLine()
            Next
            IO.File.WriteAllText(strFile, sb.ToString)
            RaiseEvent ExcelExportEvent(Now, "ExportAnalysis: " & anal.Name & ": " & dt.Rows.Count.ToString & " rows, " & (dt.Columns.Count - 2).ToString & " characteristics written to " & strFile)
            Exit Sub
ErrHandler:
            RaiseEvent ExcelExportEvent(Now, "Error in QAExportManager::ExportAnalysis " & lAnalID.ToString & ": " & Err.Description)
        End Sub

        ''' <summary>
        ''' Quotes a name holding a comma or quote, doubling its quotes.
        ''' </summary>
        Private Function CsvField(ByVal str As String) As String
            If str.IndexOfAny(New Char() {","c, """"c}) < 0 Then Return str
            Return """" & str.Replace("""", """""") & """"
        End Function
    End Class
End Namespace
