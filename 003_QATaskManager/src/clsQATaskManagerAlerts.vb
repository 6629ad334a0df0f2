Imports MIMENO
Partial Public Class clsQATaskManager
    ''' <summary>
    ''' For each characteristic with an alert definition, logs an alert for every data value newer
    ''' than its AcknowledgeDate that lies outside USL or LSL (NULLDOUBLE means the limit is not set),
    ''' then moves AcknowledgeDate to the newest value checked, so one value raises one alert.
    ''' </summary>
    Private Sub CheckAlerts(ByRef api As MIMENO.clsQADatabase, ByVal nIndex As Integer)
        Dim part As MIMENO.QAPart
        Dim cs As MIMENO.QACharacteristic
        Dim row As DataRow

        On Error GoTo ErrorHandler
        mabTaskRunning(nIndex) = True
        Log("clsTaskManager::CheckAlerts", api, 3)

        api.Parts.Populate()
        For Each part In api.Parts
            part.Characteristics.Populate()
            For Each cs In part.Characteristics
                If cs("AlertDefinitionID") <> 0 Then
                    Dim dteAck As Date = cs("AcknowledgeDate")
                    Dim dteNewest As Date = dteAck
                    cs.Data.PopulateDataset()
                    For Each row In cs.Data.DataSet.Tables(0).Rows
                        Dim dte As Date = row("DateTime")
                        Dim dValue As Double = row("Value")
                        If dte > dteAck Then
                            If (cs.dUSL <> QAConstants.NULLDOUBLE And dValue > cs.dUSL) Or (cs.dLSL <> QAConstants.NULLDOUBLE And dValue < cs.dLSL) Then
                                Log("ALERT: " & part.Name & " - " & cs.Name & ": " & dValue.ToString & " at " & dte.ToString & " outside " & cs.strLSL & " .. " & cs.strUSL, api)
                            End If
                            If dte > dteNewest Then dteNewest = dte
                        End If
                    Next
                    If dteNewest > dteAck Then
                        cs("AcknowledgeDate") = dteNewest
                        cs.Save(False)
                    End If
                End If
            Next
        Next
        mabTaskRunning(nIndex) = False
        Exit Sub
ErrorHandler:
        Log("Error in clsTaskManager::CheckAlerts: " & Err.Description)
        mabTaskRunning(nIndex) = False
    End Sub
End Class
