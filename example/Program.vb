''Calls each public job of alvaNix once against the server given as host and port, and prints what it returns.
Module Program
    Sub Main(ByVal args() As String)
        ' The host and the port arrive as strings in args(0) and args(1). If either argument is
        ' missing, an IndexOutOfRangeException is thrown before anything is sent.
        Dim Svc As New clsUDPBCSvcCtrl(args(0), args(1))
        Console.WriteLine("InsertService(""Spooler""): " & Svc.InsertService("Spooler"))
        Console.WriteLine("ResetServices(""Spooler""): " & Svc.ResetServices("Spooler"))
        ' The array overload sends both names in one request; the tests show it going out as
        ' RESETSVC|A|B.
        Console.WriteLine("ResetServices({""Spooler"", ""Mailer""}): " & Svc.ResetServices({"Spooler", "Mailer"}))
        Dim Table As DataTable = Svc.GetServicesStatus()
        ' GetServicesStatus returns Nothing when no answer comes, which the tests show happening
        ' after about two seconds. So Table is tested before Rows is read.
        Console.WriteLine("GetServicesStatus(): " & If(Table Is Nothing, "no answer", Table.Rows.Count & " rows"))
        If Table IsNot Nothing Then
            For Each Row As DataRow In Table.Rows
                Console.WriteLine("  " & Row("Name") & " = " & Row("Status"))
            Next
        End If
        Console.WriteLine("RemoveServices(""Spooler""): " & Svc.RemoveServices("Spooler"))

        Dim SMS As New clsUDPSMS(args(0), args(1))
        Console.WriteLine("QuickSendSMS(""5551234"", ""Hello""): " & SMS.QuickSendSMS("5551234", "Hello"))
        ' The third argument is the service number put into the command. The two-argument call
        ' above sends 0.
        Console.WriteLine("QuickSendSMS(""5551234"", ""Hello"", 2): " & SMS.QuickSendSMS("5551234", "Hello", 2))
        Console.WriteLine("PollSMSDB(): " & SMS.PollSMSDB())
        Console.WriteLine("InitSMSDB(): " & SMS.InitSMSDB())
        Console.WriteLine("PollEmailDB(): " & SMS.PollEmailDB())
        Console.WriteLine("InitEmailDB(): " & SMS.InitEmailDB())
        Console.WriteLine("PollEventDB(): " & SMS.PollEventDB())
        Console.WriteLine("InitEventDB(): " & SMS.InitEventDB())

        ' Both clients are terminated only after every call has returned.
        Svc.Terminate()
        SMS.Terminate()
    End Sub
End Module
