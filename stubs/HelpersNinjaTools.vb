' Stand-in for the maker's HelpersNinjaTools, which can't be had: AES with a key derived
' from the given salt key (SHA-256), a random IV before the cipher text, all as base64.
Public Module HelpersNinjaTools

    Public Function EncryptString(text As String, key As String) As String
        If text = "" Then Return ""
        Using aes As Security.Cryptography.Aes = CreateAes(key)
            Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Dim result(aes.IV.Length + cipher.Length - 1) As Byte
            aes.IV.CopyTo(result, 0)
            cipher.CopyTo(result, aes.IV.Length)
            Return Convert.ToBase64String(result)
        End Using
    End Function

    Public Function DecryptString(text As String, key As String) As String
        If text = "" Then Return ""
        Using aes As Security.Cryptography.Aes = CreateAes(key)
            Dim data As Byte() = Convert.FromBase64String(text)
            aes.IV = data.Take(16).ToArray()
            Return System.Text.Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
        End Using
    End Function

    Private Function CreateAes(key As String) As Security.Cryptography.Aes
        Dim aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
        End Using
        Return aes
    End Function

End Module
