Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts and decrypts the key file's line: TripleDES keyed by the MD5 hash of the phrase,
''' as Base64 text.
''' </summary>
Public Class EncDecMD5
    Private strFrase As String = "Tp_RbdBak LicSvr"

    Private Function Crear_Cifrador() As TripleDES
        Dim tdes As TripleDES = TripleDES.Create()
        tdes.Key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(strFrase))
        tdes.Mode = CipherMode.ECB
        tdes.Padding = PaddingMode.PKCS7
        Return tdes
    End Function

    Public Function EncryptPassword(ByVal strTexto As String) As String
        Dim bytTexto As Byte() = Encoding.UTF8.GetBytes(strTexto)
        Return Convert.ToBase64String(Crear_Cifrador().CreateEncryptor().TransformFinalBlock(bytTexto, 0, bytTexto.Length))
    End Function

    Public Function DecryptPassword(ByVal strTexto As String) As String
        Dim bytTexto As Byte() = Convert.FromBase64String(strTexto)
        Return Encoding.UTF8.GetString(Crear_Cifrador().CreateDecryptor().TransformFinalBlock(bytTexto, 0, bytTexto.Length))
    End Function
End Class
