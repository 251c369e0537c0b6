''' <summary>
''' Pairs a socket with a 65536-byte buffer for one asynchronous receive.
''' </summary>
Class PerIOData
    Public Const BufferSize As Integer = 65536 ''Largest UDP datagram
    Public Buffer(BufferSize - 1) As Byte
    Public Sock As System.Net.Sockets.Socket

End Class
