''Stand-in for the service-control server and the SMS gateway that alvaNix's clients talk to.
''It is no part of the library: it only answers on this machine, so that the clients' jobs can be seen working.
''Services are held in memory; no SMS, e-mail or event database is touched, what would be done is printed.
Module Program
    Private WithEvents UDP As UDPSock
    Private ReadOnly DES As New cTripleDES("YourSharedKeyHere", "YourIvHere")
    Private ReadOnly Services As New Dictionary(Of String, String)

    Sub Main(ByVal args() As String)
        UDP = New UDPSock(True, CInt(args(0)))
        Console.WriteLine("Stand-in server listening on UDP port " & args(0) & "; Ctrl+C stops it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub UDP_DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer) Handles UDP.DataArrival
        Dim Command As String = DES.DecryptFrAlphaNum(Data)
        Console.WriteLine(FromIPAddr & ":" & FromPort & " asks " & Command)
        Dim Parts() As String = Split(Command, "|", 4)
        Dim Names = Split(Command, "|").Skip(1)
        Dim Reply As String = "P"

        SyncLock Services
            Select Case Parts(0)
                Case "GETSVCST"
                    Reply = "R|" & Join(Services.Select(Function(S) S.Key & "=" & S.Value).ToArray(), "|")
                Case "INSERTSC"
                    Services(Parts(1)) = "Stopped"
                Case "RESETSVC"
                    For Each Name In Names.Where(AddressOf Services.ContainsKey)
                        Services(Name) = "Running"
                    Next
                Case "REMOVESC"
                    For Each Name In Names
                        Services.Remove(Name)
                    Next
                Case "SENDSMS"
                    Console.WriteLine("  SMS through service " & Parts(1) & " to " & Parts(2) & ": " & Parts(3))
                    UDP.UDP_Send(FromIPAddr, FromPort, "P") ''The SMS gateway answers in plain text
                    Exit Sub
                Case "POLLSMS", "INITSMS", "POLLEMAIL", "INITEMAIL", "POLLEVENT", "INITEVENT"
                    Console.WriteLine("  " & If(Left(Command, 4) = "POLL", "poll", "init") & " the " & Mid(Command, 5) & " database")
                    UDP.UDP_Send(FromIPAddr, FromPort, "P")
                    Exit Sub
                Case Else
                    Console.WriteLine("  unknown command, not answered")
                    Exit Sub
            End Select
        End SyncLock

        UDP.UDP_Send(FromIPAddr, FromPort, DES.EncryptToAlphaNum(Reply)) ''The service-control server answers encrypted
    End Sub

    Private Sub UDP_SocketError(ByVal ErrMsg As String) Handles UDP.SocketError
        Console.WriteLine("Socket error: " & ErrMsg)
    End Sub
End Module
