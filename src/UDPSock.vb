#Region "SendToData"

''' <summary>
''' Wraps one IPv4 datagram socket that sends UTF-16 text and, when listening, keeps one receive
''' pending at a time, reporting datagrams through DataArrival and failures through SocketError.
''' </summary>
Friend Class UDPSock

    Public Event DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer)
    Public Event SocketError(ByVal ErrMsg As String)
    ''' <summary>
    ''' Set by CloseSock before the socket closes, so exceptions from the interrupted receive are
    ''' not raised as SocketError.
    ''' </summary>
    Private Closing As Boolean

    Dim PData As PerIOData  ''--> reciever.
    ''' <summary>
    ''' EP is handed to each BeginReceiveFrom; recvEP is filled by EndReceiveFrom with the sender's
    ''' address and port.
    ''' </summary>
    Dim EP As Net.IPEndPoint
    Dim recvEP As System.Net.IPEndPoint

    Public Sub New(Optional ByVal Listen As Boolean = False, Optional ByVal ListenPort As Integer = 0)
        PData = New PerIOData
        PData.Sock = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.IP)
        If OperatingSystem.IsWindows() Then PData.Sock.SetSocketOption(Net.Sockets.SocketOptionLevel.Udp, Net.Sockets.SocketOptionName.NoChecksum, 1)

        If Listen Then
            EP = New System.Net.IPEndPoint(System.Net.IPAddress.Any, ListenPort)
            recvEP = New System.Net.IPEndPoint(System.Net.IPAddress.Any, ListenPort)
            ' The bind must come before the first receive; a ListenPort of 0 lets the system pick
            ' the port.
            PData.Sock.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, ListenPort))

            PData.Sock.BeginReceiveFrom(PData.Buffer, 0, PData.Buffer.Length, Net.Sockets.SocketFlags.None, EP, AddressOf Me.ReceiveCallBack, PData)
        End If
    End Sub

    Public Sub UDP_Send(ByVal Host As String, ByVal Port As Integer, ByVal Data As String)
        Dim EP As New Net.IPEndPoint(System.Net.IPAddress.Parse(Host), Port)
        Dim Buf() As Byte

        ' UTF-16 gives two bytes per character, so "Hi" becomes 4 bytes; the receiver decodes the
        ' same way.
        Buf = System.Text.Encoding.Unicode.GetBytes(Data)

        PData.Sock.SendTo(Buf, EP)
        EP = Nothing
    End Sub

    Private Sub ReceiveCallBack(ByVal ar As IAsyncResult)

        Dim the_data As PerIOData = CType(ar.AsyncState, PerIOData)
        Dim count As Integer

        Try ''--> evallemek mumkun olan tum kodu koy, bs sock closed olunca hatasi catchleniyor, yoksa app Privileged instruction in hal olu


            count = the_data.Sock.EndReceiveFrom(ar, recvEP)

            If count > 0 Then
                'We need to redimension our array, 
                'otherwise we will return the maximum length. 
                ReDim Preserve the_data.Buffer(count - 1)

                ' The buffer was just trimmed to count bytes, so only received bytes are decoded.
                RaiseEvent DataArrival(System.Text.Encoding.Unicode.GetString(the_data.Buffer), recvEP.Address.ToString, recvEP.Port)
            End If

        Catch ex As Exception
            If Not Closing Then RaiseEvent SocketError(ex.ToString)
        End Try


        ' the_data is the same object as PData, so this full-size buffer is the one the next
        ' receive below fills.
        the_data.Buffer = New Byte(PerIOData.BufferSize - 1) {}

        Try

            PData.Sock.BeginReceiveFrom(PData.Buffer, 0, PData.Buffer.Length, Net.Sockets.SocketFlags.None, EP, AddressOf Me.ReceiveCallBack, PData)

        Catch ex As Exception
            If Not Closing Then RaiseEvent SocketError(ex.ToString)
        End Try
    End Sub

    Public Sub CloseSock()
        ' Each failing statement is skipped and the next runs, so the socket is still closed and
        ' released after a failed Shutdown.
        On Error GoTo L0

        Closing = True

        recvEP = Nothing
        EP = Nothing

        If PData IsNot Nothing Then
            PData.Sock.Shutdown(Net.Sockets.SocketShutdown.Both)
            PData.Sock.Close()
            PData.Sock = Nothing
            PData = Nothing
        End If
        Exit Sub
L0:
        Resume Next
    End Sub
End Class


#End Region
