Module modEncryptTripleDES
    Public NotInheritable Class classSimple3Des
        Private TripleDes As New Security.Cryptography.TripleDESCryptoServiceProvider

        Sub New(ByVal key As String)
            ' Initialize the crypto provider.
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
            TripleDes.IV = TruncateHash("IV_SEED_PLACEHOLDER", TripleDes.BlockSize \ 8)
        End Sub

        Private Function TruncateHash( _
            ByVal key As String, _
            ByVal length As Integer) As Byte()

            Dim sha1 As New Security.Cryptography.SHA1CryptoServiceProvider

            ' Hash the key.
            Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
            Dim hash() As Byte = sha1.ComputeHash(keyBytes)

            ' Truncate or pad the hash.
            ReDim Preserve hash(length - 1)
            Return hash
        End Function

        ' Encrypt a string into a Base64 string using the key.

        Public Function EncryptData( _
             ByVal plaintext As String) As String

            ' Convert the plaintext string to a byte array.
            Dim plaintextBytes() As Byte = _
                System.Text.Encoding.Unicode.GetBytes(plaintext)

            ' Create the stream.
            Dim ms As New System.IO.MemoryStream
            ' Create the encoder to write to the stream.
            Dim encStream As New Security.Cryptography.CryptoStream(ms, _
                TripleDes.CreateEncryptor(), _
                Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
            encStream.FlushFinalBlock()

            ' Convert the encrypted stream to a printable string.
            Return Convert.ToBase64String(ms.ToArray)
        End Function

        ' Decrypt a Base64 string into a string using the key.

        Public Function DecryptData( _
             ByVal encryptedtext As String) As String

            ' Convert the encrypted text string to a byte array.
            Try
                Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

                ' Create the stream.
                Dim ms As New System.IO.MemoryStream
                ' Create the decoder to write to the stream.
                Dim decStream As New Security.Cryptography.CryptoStream(ms, _
                    TripleDes.CreateDecryptor(), _
                    Security.Cryptography.CryptoStreamMode.Write)

                ' Use the crypto stream to write the byte array to the stream.
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                decStream.FlushFinalBlock()

                ' Convert the plaintext stream to a string.
                Dim plaintextBytes() As Byte = ms.ToArray

                ' Return the text.
                Return System.Text.Encoding.Unicode.GetString( _
                    plaintextBytes, 0, plaintextBytes.Length)
            Catch ex As Exception
                Return ("")
            End Try
        End Function


    End Class

End Module
