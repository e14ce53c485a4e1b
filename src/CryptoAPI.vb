Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Reads passwords stored by the earlier settings format: Base64 of TripleDES (key the MD5 hash
''' of the given key text, ECB, PKCS7) over the UTF-8 password.
''' </summary>
Public Class CryptoAPI

    Public Shared Function DecryptData(ByVal data As String, ByVal key As String) As String
        Using md5 As MD5 = MD5.Create(), des As TripleDES = TripleDES.Create()
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
            des.Mode = CipherMode.ECB
            des.Padding = PaddingMode.PKCS7
            Using dec As ICryptoTransform = des.CreateDecryptor()
                Dim bytes() As Byte = Convert.FromBase64String(data)
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Using
    End Function

End Class
