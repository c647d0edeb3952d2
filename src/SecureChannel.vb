''' <summary>
''' One message each way per call between this library and the activation server. A message is
''' the text sealed with OBVATO.Crypto under keys made from PublicKey, sent as its length in four
''' bytes and then its bytes.
''' </summary>
Public Class SecureChannel
    Public Shared Sub AttemptWriteTrialKeyRequest(ByVal PublicKey As String, ByVal text As String, ByVal stream As IO.Stream)
        Dim message As Byte() = System.Text.Encoding.ASCII.GetBytes(OBVATO.Crypto.EncryptString(text, getKey(PublicKey, False), getKey(PublicKey, True)))
        Dim length As Byte() = Nothing
        integerToByteArray(message.Length, length)
        stream.Write(length, 0, length.Length)
        stream.Write(message, 0, message.Length)
        stream.Flush()
    End Sub

    ''' <summary>
    ''' Reads one message and returns the bytes of its text. Throws when the stream ends first or
    ''' the message was not sealed under PublicKey.
    ''' </summary>
    Public Shared Function ReadBytes(ByVal PublicKey As String, ByVal stream As IO.Stream) As Byte()
        Dim length As Integer = BitConverter.ToInt32(readExactly(stream, 4), 0)
        Dim message As String = System.Text.Encoding.ASCII.GetString(readExactly(stream, length))
        Return System.Text.Encoding.UTF8.GetBytes(OBVATO.Crypto.DecryptString(message, getKey(PublicKey, False), getKey(PublicKey, True), Nothing))
    End Function

    Private Shared Function readExactly(ByVal stream As IO.Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Throw New IO.EndOfStreamException("The connection closed before the whole message came.")
            done += n
        End While
        Return buffer
    End Function

    Private Shared Function getKey(ByVal PublicKey As String, ByVal IV As Boolean) As Byte()
        If IV Then Return OBVATO.Crypto.generateKeyAES(PublicKey, OBVATO.Crypto.KeyStrength.IV)
        Return OBVATO.Crypto.generateKeyAES(PublicKey, OBVATO.Crypto.KeyStrength.AES_256)
    End Function
End Class
