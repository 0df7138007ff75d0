Imports System.Security.Cryptography

''' <summary>
''' Decrypts the settings file's encrypted values. Key and IV are the first and second halves of the
''' MD5 hash of the key string.
''' </summary>
Public Class Crypt
    Public Enum Providers
        DES
    End Enum

    Private m_Provider As Providers

    Public Sub New(ByVal provider As Providers)
        m_Provider = provider
    End Sub

    Public Function Decrypt(ByVal sBase64Text As String, ByVal sKey As String) As String
        Dim abHash() As Byte = MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(sKey))
        Using des As New DESCryptoServiceProvider()
            des.Key = abHash.Take(8).ToArray()
            des.IV = abHash.Skip(8).Take(8).ToArray()
            Dim abCipher() As Byte = Convert.FromBase64String(sBase64Text)
            Return System.Text.Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(abCipher, 0, abCipher.Length))
        End Using
    End Function
End Class
