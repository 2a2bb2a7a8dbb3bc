Imports System.Security.Cryptography
Imports System.Text

Namespace Activation
''' <summary>
''' Symmetric transform used by Deentinf for the licence files and keys: Triple DES with the
''' 24-byte key and 8-byte IV that GetHomeServer hands over, text as UTF-8, cipher text as Base64.
''' </summary>
Friend Class CipherTransform
    Private ReadOnly m_Key As Byte(), m_IV As Byte()

    Public Sub New(ByVal key As Byte(), ByVal iv As Byte())
        m_Key = key
        m_IV = iv
    End Sub

    Public Function Encrypt(ByVal strPlain As String) As String
        Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(strPlain), True))
    End Function

    Public Function Decrypt(ByVal strCipher As String) As String
        Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(strCipher.Trim()), False))
    End Function

    Private Function Transform(ByVal data As Byte(), ByVal blnEncrypt As Boolean) As Byte()
        Using tdes As TripleDES = TripleDES.Create()
            Using t As ICryptoTransform = If(blnEncrypt, tdes.CreateEncryptor(m_Key, m_IV), tdes.CreateDecryptor(m_Key, m_IV))
                Return t.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Using
    End Function
End Class
End Namespace
