Imports System.Security.Cryptography
Imports System.Text

Namespace CAPI2

    ''' <summary>
    ''' The connection to the server; here its Shared EReal and DReal keep the connection password
    ''' in the INI file encrypted (AES, key and IV derived from Assemble1), marked by a "CLIENT"
    ''' prefix.
    ''' </summary>
    Public Class Spkr_Connect

        Private Const Prefix As String = "CLIENT"

        Private Shared Function Cipher() As Aes
            Dim a As Aes = Aes.Create()
            Dim secret() As Byte = Encoding.UTF8.GetBytes(Assemble1())
            Using sha As SHA256 = SHA256.Create()
                a.Key = sha.ComputeHash(secret)
            End Using
            Using md5 As MD5 = MD5.Create()
                a.IV = md5.ComputeHash(secret)
            End Using
            Return a
        End Function

        ''' <summary>"CLIENT" followed by the Base64 of the AES-encrypted UTF-8 text.</summary>
        Public Shared Function EReal(ByVal text As String) As String
            If text Is Nothing Then text = ""
            Using a As Aes = Cipher(), enc As ICryptoTransform = a.CreateEncryptor()
                Dim plain() As Byte = Encoding.UTF8.GetBytes(text)
                Return Prefix & Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Function

        ''' <summary>Reverses EReal.</summary>
        Public Shared Function DReal(ByVal text As String) As String
            Using a As Aes = Cipher(), dec As ICryptoTransform = a.CreateDecryptor()
                Dim data() As Byte = Convert.FromBase64String(text.Substring(Prefix.Length))
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

    End Class

End Namespace
