' A calling application's part: it creates the VB6 entry point by its ProgId, as the VB6
' applications do, loads an application's settings, writes a log entry, sends a notification and
' prints what came back. RequestFlow finds Ixletec.INI in this program's own folder.
Module Program
    Sub Main()
        Dim rrf = CreateObject("IxletecIntl.VB6RRF")
        Report("ID_LoadAppSettings(""ILL Borrowing"")", rrf.ID_LoadAppSettings("ILL Borrowing"))
        Report("ID_WriteLogEntry", rrf.ID_WriteLogEntry("Example", "A log entry from the example.", "L"))
        Report("ID_SendMailNotification", rrf.ID_SendMailNotification("A notification from the example."))
        Console.WriteLine("IxletecActiveToDate: " & rrf.IxletecActiveToDate)
    End Sub

    Private Sub Report(ByVal callName As String, ByVal result As Boolean)
        Console.WriteLine(callName & ": " & result & If(result, "", " (" & LanviLix.Statics.RF.LastErrorMessage & ")"))
    End Sub
End Module
