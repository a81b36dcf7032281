' Stands in for the outside ZpCryptography library. Decrypt reads what
' "openssl enc -aes-256-cbc -pbkdf2 -a -A -pass pass:KEY" writes: Base64 of "Salted__", an 8-byte
' salt and the AES-256-CBC ciphertext; key and IV come from PBKDF2-HMAC-SHA256, 10000 iterations.
Public Class DsnCrypto
    Public Shared Function Decrypt(ByVal text As String, ByVal password As String) As String
        Dim data As Byte() = Convert.FromBase64String(text)
        Dim salt(7) As Byte
        Array.Copy(data, 8, salt, 0, 8)
        Using kdf As New Rfc2898DeriveBytes(password, salt, 10000, HashAlgorithmName.SHA256), aes As Aes = Aes.Create()
            Dim keyAndIV As Byte() = kdf.GetBytes(48)
            aes.Key = keyAndIV.Take(32).ToArray()
            aes.IV = keyAndIV.Skip(32).ToArray()
            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Return System.Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Using
    End Function
End Class
