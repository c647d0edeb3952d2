' REPLACEMENT for the outside library OBVATO.Crypto, which no registry serves: only the members
' Activation and SecureChannel call. The work is handed on to the framework's AES (CBC, PKCS7);
' each ciphertext carries an HMAC-SHA256 of itself, so a wrong key throws on decryption.
Imports System.Security.Cryptography
Imports System.Text

Namespace OBVATO

    Public Class Crypto

        ''' <summary>
        ''' The number of bytes generateKeyAES makes.
        ''' </summary>
        Public Enum KeyStrength
            IV = 16
            AES_256 = 32
        End Enum

        ''' <summary>
        ''' Derives key material from text: the same text and strength always give the same bytes.
        ''' </summary>
        Public Shared Function generateKeyAES(ByVal text As String, ByVal strength As KeyStrength) As Byte()
            Using sha As SHA256 = SHA256.Create()
                Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(strength.ToString() & ":" & text))
                ReDim Preserve hash(CInt(strength) - 1)
                Return hash
            End Using
        End Function

        ''' <summary>
        ''' Returns Base64 of the ciphertext followed by its 32-byte HMAC.
        ''' </summary>
        Public Shared Function EncryptString(ByVal text As String, ByVal key As Byte(), ByVal iv As Byte()) As String
            Using aes As Aes = Aes.Create(), encryptor As ICryptoTransform = aes.CreateEncryptor(key, iv)
                Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
                Dim cipher As Byte() = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                Dim sealed As New List(Of Byte)(cipher)
                sealed.AddRange(Mac(key, cipher))
                Return Convert.ToBase64String(sealed.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' Reverses EncryptString. textEncoding reads the plain bytes (UTF-8 when Nothing). Throws
        ''' CryptographicException when the text was not sealed under this key.
        ''' </summary>
        Public Shared Function DecryptString(ByVal text As String, ByVal key As Byte(), ByVal iv As Byte(), ByVal textEncoding As Encoding) As String
            Dim sealed As Byte() = Convert.FromBase64String(text.Trim())
            If sealed.Length < 32 Then Throw New CryptographicException("The text is too short to be sealed.")
            Dim cipher(sealed.Length - 33) As Byte
            Array.Copy(sealed, cipher, cipher.Length)
            Dim expected As Byte() = Mac(key, cipher)
            For i As Integer = 0 To 31
                If sealed(cipher.Length + i) <> expected(i) Then Throw New CryptographicException("The text was not sealed under this key.")
            Next
            Using aes As Aes = Aes.Create(), decryptor As ICryptoTransform = aes.CreateDecryptor(key, iv)
                Return If(textEncoding, Encoding.UTF8).GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length))
            End Using
        End Function

        Private Shared Function Mac(ByVal key As Byte(), ByVal cipher As Byte()) As Byte()
            Using hmac As New HMACSHA256(key)
                Return hmac.ComputeHash(cipher)
            End Using
        End Function

    End Class

End Namespace
