Option Explicit On
Option Strict On

Public Class clsUDPBCSvcCtrl
    Private WithEvents UDP As UDPSock
    Dim iAck As Integer
    Dim bAck As Boolean

    Dim Host As String
    Dim Port As Integer
    Dim strReplies As String

    Dim DES As cTripleDES


    ''Simply opens a new UDPSocket for services control messages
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


    Function GetServicesStatus() As DataTable
        Return _GetServicesStatus()
    End Function

    Private Function _GetServicesStatus() As DataTable
        Dim strMsg As String = DES.EncryptToAlphaNum("GETSVCST")

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
        UDP.UDP_Send(Host, Port, strMsg)

        While iAck > 0 And bAck = False
            Try
                System.Threading.Thread.Sleep(250) ''Sleep for a little while
            Catch ex As Exception

            End Try
            iAck = iAck - 1
        End While


        If bAck = True Then

            Dim DTReplies As New DataTable
            DTReplies.Columns.Add("Name")
            DTReplies.Columns.Add("Status")


            ''Process strReplies and load data into temporary table
            ''Data Format [MEMBER]=[STATUS]|[MEMBER]=[STATUS]| ...

            Dim strPair As String
            Dim DRReply As DataRow
            For Each strPair In Split(strReplies, "|")
                Dim Ar() As String = Split(strPair, "=")

                If Ar.Length = 2 Then ''Only reads in 2 valid data
                    DRReply = DTReplies.NewRow()
                    DRReply("Name") = Ar(0)
                    DRReply("Status") = Ar(1)
                    DTReplies.Rows.Add(DRReply)

                    DRReply = Nothing
                    Ar = Nothing
                End If

            Next


            Return DTReplies
        End If

    End Function

    Function ResetServices(ByVal ServicesName As String) As Boolean
        Return _ResetServices(ServicesName)
    End Function

    Private Function _ResetServices(ByVal ServicesName As String) As Boolean
        Dim strMsg As String = DES.EncryptToAlphaNum("RESETSVC|" & ServicesName)

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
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

    Function ResetServices(ByVal ServicesName() As String) As Boolean
        Return _ResetServices(ServicesName)
    End Function

    Private Function _ResetServices(ByVal ServicesName() As String) As Boolean
        ''Convert String Array to single string separated by pipe symbols

        Dim strMsg As String = DES.EncryptToAlphaNum("RESETSVC|" & Join(ServicesName, "|"))

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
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


    Function InsertService(ByVal ServicesName As String) As Boolean
        Return _InsertService(ServicesName)
    End Function

    Private Function _InsertService(ByVal ServicesName As String) As Boolean
        Dim strMsg As String = DES.EncryptToAlphaNum("INSERTSC|" & ServicesName)

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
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

    Function RemoveServices(ByVal ServicesName As String) As Boolean
        Return _RemoveServices(ServicesName)
    End Function

    Private Function _RemoveServices(ByVal ServicesName As String) As Boolean
        Dim strMsg As String = DES.EncryptToAlphaNum("REMOVESC|" & ServicesName)

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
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

    Function RemoveServices(ByVal ServicesName() As String) As Boolean
        Return _RemoveServices(ServicesName)
    End Function

    Private Function _RemoveServices(ByVal ServicesName() As String) As Boolean
        ''Convert String Array to single string separated by pipe symbols

        Dim strMsg As String = DES.EncryptToAlphaNum("REMOVESC|" & Join(ServicesName, "|"))

        ''Wait for a maximum of 2 seconds for any reply and timeout if none received
        iAck = 8 ''4 loops per second @ 4 loops = 1 sec
        bAck = False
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

    Private Sub UDP_DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer) Handles UDP.DataArrival
        Data = DES.DecryptFrAlphaNum(Data)

        Select Case Left(Data, 1)
            Case "P" '' Fine, successful
                bAck = True
            Case "R"
                strReplies = Mid(Data, 3)
                bAck = True
        End Select

    End Sub


End Class
