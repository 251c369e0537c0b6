Class PerIOData
    Public Const BufferSize As Integer = 1024
    Public Buffer(BufferSize - 1) As Byte
    Public Sock As System.Net.Sockets.Socket

End Class
