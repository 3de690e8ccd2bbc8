' Stand-in for the encryption helper of the ISH library (not served by any registry): AES with key and IV derived
' from password and salt (Rfc2898DeriveBytes), the cipher text as Base64.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace ISH.Crypto

    ''' <summary>Password-based AES encryption of short texts.</summary>
    Public NotInheritable Class AESCrypto

        Private Sub New()
        End Sub

        Private Shared Function CreateAes(password As String, salt As String) As Aes
            ' Rfc2898DeriveBytes needs at least eight salt bytes; the program's salts are shorter, so the salt text is hashed.
            Dim saltBytes As Byte()
            Using sha = SHA256.Create()
                saltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(salt, "")))
            End Using
            Dim aes As Aes = Aes.Create()
            Using derive As New Rfc2898DeriveBytes(If(password, ""), saltBytes, 1000)
                aes.Key = derive.GetBytes(32)
                aes.IV = derive.GetBytes(16)
            End Using
            Return aes
        End Function

        Public Shared Function EncryptByPassword(plain As String, password As String, salt As String) As String
            Dim data As Byte() = Encoding.UTF8.GetBytes(If(plain, ""))
            Using aes = CreateAes(password, salt), enc = aes.CreateEncryptor(), ms As New MemoryStream()
                Using cs As New CryptoStream(ms, enc, CryptoStreamMode.Write)
                    cs.Write(data, 0, data.Length)
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        ''' <summary>The plain text; an empty cipher text (a setting never stored) gives an empty string.</summary>
        Public Shared Function DecryptByPassword(cipher As String, password As String, salt As String) As String
            If String.IsNullOrEmpty(cipher) Then Return String.Empty
            Dim data As Byte() = Convert.FromBase64String(cipher)
            Using aes = CreateAes(password, salt), dec = aes.CreateDecryptor(), ms As New MemoryStream()
                Using cs As New CryptoStream(ms, dec, CryptoStreamMode.Write)
                    cs.Write(data, 0, data.Length)
                End Using
                Return Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Function
    End Class
End Namespace
