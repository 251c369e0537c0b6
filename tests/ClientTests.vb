''A peer on a free loopback port, made of the library's own UDPSock and cTripleDES:
''it keeps the last command it decrypted and answers as the servers do.
Friend Class Peer
    Implements IDisposable

    Private WithEvents Sock As UDPSock
    Private ReadOnly DES As New cTripleDES("YourSharedKeyHere", "YourIvHere")
    ''' <summary>
    ''' True gives encrypted replies, as the service-control client reads them. False gives plain
    ''' replies, as the SMS client reads them.
    ''' </summary>
    Private ReadOnly EncryptReply As Boolean

    ''' <summary>
    ''' Field initializers run before the constructor body, so this port is already chosen when Sock
    ''' binds to it.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' Reply is read again on each arrival, so a test can change it between calls.
    ''' </summary>
    Public Reply As String = "P"
    Public LastCommand As String

    Sub New(ByVal EncryptReply As Boolean)
        Me.EncryptReply = EncryptReply
        Sock = New UDPSock(True, Port)
    End Sub

    ''' <summary>
    ''' This is also used on its own to get a port that nothing listens on.
    ''' </summary>
    Shared Function FreePort() As Integer
        Using S As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            ' Binding to port 0 lets the operating system pick an unused port. End Using then
            ' releases it for the caller.
            S.Bind(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Return CType(S.LocalEndPoint, Net.IPEndPoint).Port
        End Using
    End Function

    Private Sub Sock_DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer) Handles Sock.DataArrival
        ' Every incoming datagram is decrypted, even when the reply goes back plain.
        LastCommand = DES.DecryptFrAlphaNum(Data)
        ' LastCommand is set before the reply is sent, so it is already filled when the client's
        ' call returns.
        Sock.UDP_Send(FromIPAddr, FromPort, If(EncryptReply, DES.EncryptToAlphaNum(Reply), Reply))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sock.CloseSock()
    End Sub
End Class

Public Class SMSTests
    <Fact>
    Sub QuickSendSMSSendsServiceNumberAndText()
        Using P As New Peer(False)
            Dim SMS As New clsUDPSMS("127.0.0.1", CStr(P.Port))
            Assert.True(SMS.QuickSendSMS("5551234", "Hello there"))
            ' Fields are joined by "|". Without a service number, 0 is sent.
            Assert.Equal("SENDSMS|0|5551234|Hello there", P.LastCommand)
            Assert.True(SMS.QuickSendSMS("5551234", "Hello there", 7))
            Assert.Equal("SENDSMS|7|5551234|Hello there", P.LastCommand)
            SMS.Terminate()
        End Using
    End Sub

    <Fact>
    Sub PollAndInitSendTheirOwnCommandWords()
        Using P As New Peer(False)
            Dim SMS As New clsUDPSMS("127.0.0.1", CStr(P.Port))
            ' Each expected command word is mapped to the method that should send it. The loop
            ' compares them one by one.
            Dim Jobs As New Dictionary(Of String, Func(Of Boolean)) From {
                {"POLLSMS", AddressOf SMS.PollSMSDB}, {"INITSMS", AddressOf SMS.InitSMSDB},
                {"POLLEMAIL", AddressOf SMS.PollEmailDB}, {"INITEMAIL", AddressOf SMS.InitEmailDB},
                {"POLLEVENT", AddressOf SMS.PollEventDB}, {"INITEVENT", AddressOf SMS.InitEventDB}}
            For Each Job In Jobs
                Assert.True(Job.Value.Invoke())
                Assert.Equal(Job.Key, P.LastCommand)
            Next
            SMS.Terminate()
        End Using
    End Sub
End Class

Public Class SvcCtrlTests
    <Fact>
    Sub GetServicesStatusReadsNameStatusPairs()
        Using P As New Peer(True)
            ' "junk" has no "=", so of its three items only two become rows.
            P.Reply = "R|A=Running|junk|B=Stopped"
            Dim Svc As New clsUDPBCSvcCtrl("127.0.0.1", CStr(P.Port))
            Dim Table As DataTable = Svc.GetServicesStatus()
            Assert.Equal("GETSVCST", P.LastCommand)
            Assert.Equal({"Name", "Status"}, Table.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
            Assert.Equal({"A=Running", "B=Stopped"}, Table.Rows.Cast(Of DataRow).Select(Function(R) R("Name") & "=" & R("Status")))
            ' With 40 pairs, this checks that a long reply is read in full.
            P.Reply = "R|" & String.Join("|", Enumerable.Range(1, 40).Select(Function(I) "Service" & I & "=Running"))
            Assert.Equal(40, Svc.GetServicesStatus().Rows.Count)
            Svc.Terminate()
        End Using
    End Sub

    <Fact>
    Sub ResetInsertAndRemoveSendTheNames()
        Using P As New Peer(True)
            Dim Svc As New clsUDPBCSvcCtrl("127.0.0.1", CStr(P.Port))
            Assert.True(Svc.ResetServices("A"))
            Assert.Equal("RESETSVC|A", P.LastCommand)
            Assert.True(Svc.ResetServices({"A", "B"}))
            Assert.Equal("RESETSVC|A|B", P.LastCommand)
            Assert.True(Svc.InsertService("C"))
            Assert.Equal("INSERTSC|C", P.LastCommand)
            Assert.True(Svc.RemoveServices("C"))
            Assert.Equal("REMOVESC|C", P.LastCommand)
            Assert.True(Svc.RemoveServices({"A", "B"}))
            Assert.Equal("REMOVESC|A|B", P.LastCommand)
            Svc.Terminate()
        End Using
    End Sub

    <Fact>
    Sub WithoutAnswerCallsGiveUpAfterTwoSeconds()
        Dim Svc As New clsUDPBCSvcCtrl("127.0.0.1", CStr(Peer.FreePort()))
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Assert.False(Svc.InsertService("C"))
        ' The 1900 to 4000 millisecond range allows for timing slack around the two-second wait.
        Assert.InRange(Watch.ElapsedMilliseconds, 1900, 4000)
        ' Without an answer the result is Nothing rather than an empty table.
        Assert.Null(Svc.GetServicesStatus())
        Svc.Terminate()
    End Sub
End Class

Public Class TripleDESTests
    <Fact>
    Sub EncryptionGivesTheTextBack()
        Dim DES As New cTripleDES("YourSharedKeyHere", "YourIvHere")
        ' "ü" and "ß" check that non-ASCII characters survive the round trip.
        Dim Text As String = "SENDSMS|0|5551234|Grüße"
        Dim AlphaNum As String = DES.EncryptToAlphaNum(Text)
        ' Only letters and digits may appear, unlike Base64, whose output can contain "+", "/" and
        ' "=".
        Assert.Matches("^[0-9A-Za-z]+$", AlphaNum)
        Assert.Equal(Text, DES.DecryptFrAlphaNum(AlphaNum))
        Assert.Equal(Text, DES.DecryptFrB64(DES.EncryptToB64(Text)))
    End Sub
End Class
