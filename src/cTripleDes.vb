Option Explicit On
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


''' -----------------------------------------------------------------------------
''' <summary>
''' Triple DES class
''' </summary>
''' <remarks>
''' </remarks>
''' 
''' -----------------------------------------------------------------------------
Class cTripleDES

    ''' <summary>
    ''' Default TripleDES settings apply (CBC mode, PKCS7 padding); a new encryptor or decryptor is
    ''' created from m_key and m_iv on every call.
    ''' </summary>
    Private m_des As New TripleDESCryptoServiceProvider
    Private m_utf8 As New UTF8Encoding
    Private m_key() As Byte
    Private m_iv() As Byte

#Region " Class Methods "

    ' This constructor allows you to pass your own encryption keys.
    Public Sub New(ByVal Key() As Byte, ByVal iv() As Byte)
        ' The arrays are kept by reference, so later changes by the caller alter this object's key
        ' and IV.
        m_key = Key
        m_iv = iv
    End Sub

    ' Create a new encryptor by passing your own encryption keys.
    Public Sub New(ByVal Key As String, ByVal iv As String)
        ' Text keys are decoded from base-62 pairs and folded to 24 key bytes and 8 IV bytes;
        ' "0A0B" decodes to bytes 10 and 11, then zero-padded to 24.
        m_key = ConvToBytLen(ConvFromAN(Key), 24)
        m_iv = ConvToBytLen(ConvFromAN(iv), 8)
    End Sub

    ' Encrypts the bytes.
    Public Function Encrypt(ByVal input() As Byte) As Byte()
        Return Transform(input, m_des.CreateEncryptor(m_key, m_iv))
    End Function

    ' Decrypts the bytes.
    Public Function Decrypt(ByVal input() As Byte) As Byte()
        Return Transform(input, m_des.CreateDecryptor(m_key, m_iv))
    End Function

    ''Encrypts a string to base64
    Public Function EncryptToB64(ByVal text As String) As String
        Dim bytOutput() As Byte = m_utf8.GetBytes(text)
        Return Convert.ToBase64String(Encrypt(bytOutput))
    End Function

    ''Decrypts a string from base64
    Public Function DecryptFrB64(ByVal text As String) As String
        Dim bytOutput() As Byte = Convert.FromBase64String(text)
        Return m_utf8.GetString(Decrypt(bytOutput))
    End Function

    ''Encrypts a string to base62 alpha-num
    Public Function EncryptToAlphaNum(ByVal text As String) As String
        Dim bytOutput() As Byte = m_utf8.GetBytes(text)
        ' Each ciphertext byte becomes exactly two base-62 characters, so the output is twice the
        ' ciphertext length.
        Return ConvToAN(Encrypt(bytOutput))
    End Function

    ''Decrypts a string from base62 alpha-num
    Public Function DecryptFrAlphaNum(ByVal text As String) As String
        Dim bytOutput() As Byte = ConvFromAN(text)
        Return m_utf8.GetString(Decrypt(bytOutput))
    End Function


#End Region

#Region " Private Methods "

    Private Function Transform(ByVal input() As Byte, ByVal CryptoTransform As ICryptoTransform) As Byte()
        ' Create the necessary streams
        Dim memStream As MemoryStream = New MemoryStream
        Dim encStream As New CryptoStream(memStream, CryptoTransform, CryptoStreamMode.Write)
        ' Transform the bytes as requested
        encStream.Write(input, 0, input.Length)
        ' Writes the padded final block; without it the last block never reaches memStream. A
        ' 5-byte input encrypts to 8 bytes, an 8-byte input to 16.
        encStream.FlushFinalBlock()
        ' Read the memory stream and convert it back into byte array
        memStream.Position = 0
        ' The array is sized from the stream length, so the whole transformed output is copied
        ' back.
        Dim result(CInt(memStream.Length - 1)) As Byte
        memStream.Read(result, 0, result.Length)
        ' Clean up
        memStream.Close()
        encStream.Close()
        ' Return result
        Return result
    End Function

    ''' <summary>
    ''' Bytes past Len are XOR-folded onto the start, so 26 input bytes into 24 put bytes 24 and 25
    ''' onto 0 and 1; shorter input leaves zeros at the end.
    ''' </summary>
    Private Function ConvToBytLen(ByVal data() As Byte, ByVal Len As Integer) As Byte()
        Dim Result(Len - 1) As Byte
        Dim i As Integer
        For i = LBound(data) To UBound(data)
            If i < Len Then
                ''Just copy the data first
                Result(i) = data(i)
            Else
                ''Then XOR for the rest
                Result(i Mod Len) = Result(i Mod Len) Xor data(i)
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Byte 200 is 3*62+14, giving "3E"; byte 5 gives "5", padded to "05". An empty array leaves
    ''' Result as Nothing.
    ''' </summary>
    Private Function ConvToAN(ByVal Data() As Byte) As String
        Dim Result As String

        For i As Integer = LBound(Data) To UBound(Data)
            Dim strTmp As String = ConvLongToB62(Data(i))
            Result = Result & IIf(Len(strTmp) Mod 2 > 0, "0", "") & strTmp
        Next
        Return Result

    End Function

    ''' <summary>
    ''' Reads two characters per byte, with a lone final character for odd lengths, so "3E05" gives
    ''' bytes 200 and 5.
    ''' </summary>
    Private Function ConvFromAN(ByVal Data As String) As Byte()
        Dim Result() As Byte
        ReDim Preserve Result(Len(Data) \ 2 + Len(Data) Mod 2 - 1)

        Dim Ptr As Integer
        For i As Integer = 1 To Len(Data) Step 2
            ' Mod 256 keeps values in byte range, so "zz" (3843) gives 3; characters outside 0-9,
            ' A-Z, a-z count as -1 and can make the value negative, which CByte rejects with an
            ' OverflowException.
            Result(Ptr) = CByte(ConvB62ToLong(Mid(Data, i, 2)) Mod 256)
            Ptr = Ptr + 1
        Next

        Return Result
    End Function

    ''----------------------------------------NUMERICAL CONVERSION BLOCK-----------------------------------------
    ''-----------------------Converts to Numerals of Base 10 to Base 62 and vice versa--------------------------
    Private Function ConvB10ToB62(ByVal i As Integer) As String
        ' 0-9 map to digits, 10-35 to "A"-"Z" and 36-61 to "a"-"z"; any other value returns
        ' Nothing.
        If i >= 0 Then
            If i < 10 Then
                ConvB10ToB62 = CStr(i)
            ElseIf i < 36 Then
                ConvB10ToB62 = Chr(i + 55)
            ElseIf i < 62 Then
                ConvB10ToB62 = Chr(i + 61)
            End If
        End If

    End Function

    Private Function ConvB62ToB10(ByVal s As String) As Integer
        ' -1 marks a first character that is not a letter or digit.
        ConvB62ToB10 = -1
        Dim Tmp As Integer
        Tmp = Asc(s)
        Select Case Tmp
            Case 48 To 57 ''numeric
                ConvB62ToB10 = Tmp - 48
            Case 65 To 90 ''capital
                ConvB62ToB10 = Tmp - 55
            Case 97 To 122 ''small
                ConvB62ToB10 = Tmp - 61
        End Select
    End Function

    Private Function ConvLongToB62(ByVal lng As Long) As String
        If lng > 0 Then
            Do Until lng <= 0
                ' Takes the lowest base-62 digit and prepends it, then drops it; 200 gives "E",
                ' then 3 gives "3E".
                ConvLongToB62 = ConvB10ToB62(CInt(lng Mod 62)) & ConvLongToB62
                lng = lng \ 62
            Loop
        ElseIf lng = 0 Then
            ConvLongToB62 = "0"
        Else
            ConvLongToB62 = "-1"
        End If
    End Function

    Private Function ConvB62ToLong(ByVal s As String) As Long
        If Len(s) > 0 Then
            Do Until Len(s) <= 0
                ' Horner's rule, most significant digit first: "3E" is 3, then 3*62+14 = 200.
                ConvB62ToLong = ConvB62ToB10(Mid(s, 1, 1)) + ConvB62ToLong * 62
                s = Mid(s, 2)
            Loop
        Else
            ' An empty string returns -1.
            ConvB62ToLong = -1
        End If
    End Function

#End Region

End Class
