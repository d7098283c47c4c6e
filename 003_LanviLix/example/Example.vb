Imports LanviLix

''' <summary>
''' Opens RequestFlow from the folder that holds Ixletec.INI (the first argument, else the current
''' folder) and runs a request queue's first steps against its database.
''' </summary>
Module Example

    Sub Main(ByVal vaArgs() As String)
        Statics.IxletecRoot = If(vaArgs.Length > 0, vaArgs(0), Environment.CurrentDirectory)
        Dim oRF As RequestFlow = Statics.RF

        Console.WriteLine("ID_LoadAppSettings: " & oRF.ID_LoadAppSettings("Request Queue"))
        Console.WriteLine("LastErrorMessage: " & oRF.LastErrorMessage)

        ' Without an activation key the check above refuses; the jobs behind it run as a caller's would.
        Console.WriteLine("ID_TerminateApp(-1): " & oRF.ID_TerminateApp(-1))
        Console.WriteLine("ID_ValidateLogin(SYSTEM): " & oRF.ID_ValidateLogin("SYSTEM", "SYSTEM", "frmRequest"))
        Console.WriteLine("ID_SearchQueue: " & oRF.ID_SearchQueue())
        For Each oRecord As QueueRecord In oRF.QueueRecords
            Console.WriteLine("  " & oRecord.RequestNumber & " " & oRecord.RequestType & " " & oRecord.RequestStatus & " event " & oRecord.EventID)
        Next
        Console.WriteLine("ID_AddAuditRecord(" & oRF.RequestNumber & "): " & oRF.ID_AddAuditRecord(oRF.RequestNumber, "B", "V", oRF.AppLoginUserID))
    End Sub

End Module
