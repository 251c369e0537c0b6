Option Explicit On
Option Strict On

Public Class clsUDPSMS
    Private WithEvents UDP As UDPSock
    Dim iAck As Integer
    Dim bAck As Boolean

    Dim Host As String
    Dim Port As Integer

    Dim DES As cTripleDES


    ''Simply opens a new UDPSocket for  SMS Database SMS Messages update
    ''Also opens up DES object

    ''Overhead:
    ''2) Port 0

    Sub New(ByVal HostAddr As String, ByVal HostPort As String)

        UDP = New UDPSock(True)

        DES = New cTripleDES("YourSharedKeyHere", "YourIvHere")

        Host = HostAddr
        Port = CInt(HostPort)

    End Sub

    ''Close UDP while terminating object

    Sub Terminate()
        If Not UDP Is Nothing Then
            UDP.CloseSock()
            UDP = Nothing
        End If

        If Not DES Is Nothing Then
            DES = Nothing
        End If
    End Sub

    Function QuickSendSMS(ByVal MobileNo As String, ByVal Msg As String) As Boolean
        Return _QuickSendSMS(MobileNo, Msg, 0)
    End Function

    Function QuickSendSMS(ByVal MobileNo As String, ByVal Msg As String, ByVal SvcID As Integer) As Boolean
        Return _QuickSendSMS(MobileNo, Msg, SvcID)
    End Function

    Function PollSMSDB() As Boolean
        Return Me._PollSMSDB
    End Function

    Private Function _PollSMSDB() As Boolean
        Dim strMsg As String = "POLLSMS"

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While

        Return bAck


    End Function

    Function InitSMSDB() As Boolean
        Return Me._InitSMSDB
    End Function

    Private Function _InitSMSDB() As Boolean
        Dim strMsg As String = "INITSMS"

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While

        Return bAck


    End Function


    Function PollEmailDB() As Boolean
        Return Me._PollEmailDB
    End Function

    Private Function _PollEmailDB() As Boolean
        Dim strMsg As String = "POLLEMAIL"

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While

        Return bAck


    End Function

    Function InitEmailDB() As Boolean
        Return Me._InitEmailDB
    End Function

    Private Function _InitEmailDB() As Boolean
        Dim strMsg As String = "INITEMAIL"

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While

        Return bAck


    End Function


    Function PollEventDB() As Boolean
        Return Me._PollEventDB
    End Function

    Private Function _PollEventDB() As Boolean
        Dim strMsg As String = "POLLEVENT"

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While

        Return bAck


    End Function


    Function InitEventDB() As Boolean
        Return Me._InitEventDB
    End Function

    Private Function _InitEventDB() As Boolean
        Dim strMsg As String = "INITEVENT"

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While

        Return bAck


    End Function

    Private Function _QuickSendSMS(ByVal MobileNo As String, ByVal Msg As String, ByVal SvcID As Integer) As Boolean

        Dim strMsg As String = "SENDSMS|" & CStr(SvcID) & "|" & MobileNo & "|" & Msg


        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 '' 4 loops per second @ 4 loops = 1 sec
        bAck = False

        strMsg = DES.EncryptToAlphaNum(strMsg)
        UDP.UDP_Send(Host, Port, strMsg) ''Send Poll Request
        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While


        Return bAck


    End Function

    Private Sub UDP_DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer) Handles UDP.DataArrival
        Select Case Left(Data, 1)
            Case "P" '' Fine, successful
                bAck = True
        End Select
    End Sub

End Class
