''' <summary>
''' Triple DES with one key of its own, shared by makeCryptedCode and the DualMike code service.
''' Texts are UTF-8 and cipher texts Base64. Decrypt throws on text that is no cipher text.
''' </summary>
Public Class _3desLib
    Private des As Security.Cryptography.TripleDES = Security.Cryptography.TripleDES.Create()

    Sub New()
        des.Key = Text.Encoding.ASCII.GetBytes("Zd7#kq2LwX9p!Rt4vB6nYc1M")
        des.Mode = Security.Cryptography.CipherMode.ECB
        des.Padding = Security.Cryptography.PaddingMode.PKCS7
    End Sub

    Function Encrypt(ByVal value As String) As String
        Dim data As Byte() = Text.Encoding.UTF8.GetBytes(value)
        Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
    End Function

    Function Decrypt(ByVal value As String) As String
        Dim data As Byte() = Convert.FromBase64String(value)
        Return Text.Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
    End Function

End Class
