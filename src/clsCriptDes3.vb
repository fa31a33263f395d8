Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Triple DES for the encrypted fields of the record file and License.dat. The key and IV come
''' from an MD5 hash of the key string; the encrypted text is Base64, so it stays one line with no tab.
''' </summary>
Public Class clsCriptDes3

    Public Shared Function CryptDesStrs(ByVal str As String, ByVal encrypt As Boolean, ByVal key As String) As String
        If str Is Nothing OrElse str = "" Then
            Return ""
        End If
        Dim hash() As Byte
        Using md5 As MD5 = MD5.Create()
            hash = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
        End Using
        Using des As New TripleDESCryptoServiceProvider
            des.Key = hash
            des.IV = New Byte() {hash(15), hash(13), hash(11), hash(9), hash(7), hash(5), hash(3), hash(1)}
            If encrypt Then
                Dim src() As Byte = Encoding.UTF8.GetBytes(str)
                Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(src, 0, src.Length))
            Else
                Dim src() As Byte = Convert.FromBase64String(str)
                Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(src, 0, src.Length))
            End If
        End Using
    End Function

End Class
