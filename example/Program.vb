Imports System.Security.Principal
Imports System.Threading
Imports PrilaTor

' A back end's use of the library, with the stand-ins that stubs/start runs on this machine.
Module Program

    Sub Main()
        ' A Windows-authenticated host sets the signed-in user; here it is set by hand.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("HM-EU\jsmith"), New String() {})

        LogUtil.WriteToLog("Example", "started", EventLogEntryType.Information)
        LogUtil.WriteToLog("Example", "disk almost full", EventLogEntryType.Warning)
        LogUtil.WriteToLog("Example", "report failed", EventLogEntryType.Error)
        Console.WriteLine("Logged to " & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "prilator.log"))

        Dim user As String = Audit.GetCurrentUser()
        Console.WriteLine("Signed in: " & Audit.GetFullUserName(user) & " <" & Audit.GetUserEmail(user) & ">")
        Console.WriteLine("In HM-EU\Finance: " & Audit.IsCurrentUserInGroup("Finance"))
        Console.WriteLine("Mail sent: " & Audit.SendEMail(Audit.GetUserEmail(user), "Example", "Sent by the example."))

        Console.WriteLine("SQL Server says: " & SQLDB.ExecuteSQL("select 'hello from ' || DATABASE() from dual", SQLDB.DB_RETURN_TYPE.DB_RETURN_ROW1_COL1,
                                                                 SQLDB.DB_NAME.HSM, SQLDB.DB_REGION.DEV, SQLDB.CONNECT_TYPE.APP))
    End Sub

End Module
