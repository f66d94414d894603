Imports Syncer

''' <summary>
''' The host's part: sends every unsent bill and credit note, within the dates given as its two
''' arguments if any, and prints each with its flags read back.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim dtFrom, dtTo As Date
        If args.Length = 2 Then
            dtFrom = Date.Parse(args(0))
            dtTo = Date.Parse(args(1))
        End If
        Dim objIRD As New clsIRD_Nepal
        Send(objIRD.GetAllNonSyncedData_BillView(dtFrom, dtTo), "invoice_number")
        Send(objIRD.GetAllNonSyncedData_BillViewReturn(dtFrom, dtTo), "credit_note_number")
    End Sub

    Private Sub Send(ByVal dsList As DataSet, ByVal strNumberColumn As String)
        For Each drRow As DataRow In dsList.Tables(0).Rows
            Dim objIRD As New clsIRD_Nepal(drRow("Application") = "POS")
            Dim intUnkId As Integer = drRow("unkid")
            If strNumberColumn = "invoice_number" Then
                objIRD.SendBillViewModel(intUnkId, False)
            Else
                objIRD.SendBillViewReturnModel(intUnkId, False)
            End If
            objIRD.GetFlags(intUnkId)
            Console.WriteLine("{0} {1} {2} sync={3} realtime={4}", drRow("Application"), intUnkId, drRow(strNumberColumn), objIRD._IsSync, objIRD._IsRealTime)
        Next
    End Sub
End Module
