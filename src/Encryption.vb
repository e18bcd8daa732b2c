Imports System.Security.Cryptography

''' <summary>
''' Encrypts the values of the licence file: AES with a key derived from the passkey, salted by
''' the security token, and a new IV for each value, written before the cipher text in Base64.
''' </summary>
Friend Class Encryption

    Private m_Salt As Byte()
    Private m_Passkey As String
    Private m_Key As Byte()

    Public Sub New(ByVal securityToken As String)
        Using sha As SHA256 = SHA256.Create()
            m_Salt = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(securityToken))
        End Using
    End Sub

    Public Function Encrypt(ByVal value As String, ByVal passkey As String) As String
        Using aes As Aes = CreateAes(passkey)
            aes.GenerateIV()
            Dim plain As Byte() = Text.Encoding.UTF8.GetBytes(value)
            Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Dim result(aes.IV.Length + cipher.Length - 1) As Byte
            aes.IV.CopyTo(result, 0)
            cipher.CopyTo(result, aes.IV.Length)
            Return Convert.ToBase64String(result)
        End Using
    End Function

    Public Function Decrypt(ByVal value As String, ByVal passkey As String) As String
        Dim data As Byte() = Convert.FromBase64String(value)
        Using aes As Aes = CreateAes(passkey)
            Dim iv(aes.BlockSize \ 8 - 1) As Byte
            Array.Copy(data, iv, iv.Length)
            aes.IV = iv
            Dim plain As Byte() = aes.CreateDecryptor().TransformFinalBlock(data, iv.Length, data.Length - iv.Length)
            Return Text.Encoding.UTF8.GetString(plain)
        End Using
    End Function

    Private Function CreateAes(ByVal passkey As String) As Aes
        Dim aes As Aes = Aes.Create()
        ' The derivation is slow on purpose, so its key is kept for the next value.
        If m_Key Is Nothing OrElse passkey <> m_Passkey Then
            Using derive As New Rfc2898DeriveBytes(passkey, m_Salt, 10000)
                m_Key = derive.GetBytes(32)
            End Using
            m_Passkey = passkey
        End If
        aes.Key = m_Key
        Return aes
    End Function

End Class
