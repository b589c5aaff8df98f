Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace WeChat
''' <summary>
''' DES encryption of the values the customer pages pass in their query strings (key: DESKey in web.config).
''' </summary>
Public Class DES
    Private Shared Function Provider() As DESCryptoServiceProvider
        ' A new provider is built on each call from the UTF-8 bytes of DESKey. DES takes an 8-byte
        ' key, so a setting of any other byte length makes the Key assignment throw.
        Dim key As Byte() = Encoding.UTF8.GetBytes(ConfigurationManager.AppSettings("DESKey"))
        Return New DESCryptoServiceProvider With {.Key = key, .IV = key}
    End Function

    ''' <summary>
    ''' Pushes the whole input through the transform into memory. FlushFinalBlock writes the padded
    ''' last block, so it must run before ToArray or the output loses its final bytes.
    ''' </summary>
    Private Shared Function Transform(ByVal data As Byte(), ByVal transformer As ICryptoTransform) As Byte()
        Using ms As New MemoryStream, cs As New CryptoStream(ms, transformer, CryptoStreamMode.Write)
            cs.Write(data, 0, data.Length)
            cs.FlushFinalBlock()
            Return ms.ToArray()
        End Using
    End Function

    Public Shared Function Encrypt(ByVal text As String) As String
        Using des As DESCryptoServiceProvider = Provider()
            ' The Base64 result may hold "+", "/" and "=", so callers escape it before putting it
            ' in a query string.
            Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(text), des.CreateEncryptor()))
        End Using
    End Function

    ''' <summary>Nothing or "" (a missing query value) gives "".</summary>
    Public Shared Function Decrypt(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Using des As DESCryptoServiceProvider = Provider()
            ' Input that is not Base64, such as "x", throws FormatException; bytes made with
            ' another key usually fail the padding check with a CryptographicException.
            Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(text), des.CreateDecryptor()))
        End Using
    End Function
End Class
End Namespace
