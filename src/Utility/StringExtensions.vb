Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Namespace Utility
    Public Module StringExtensions
        ''' <summary>
        ''' The key and IV of the password encryption; DES takes 8 bytes.
        ''' </summary>
        Private Const CRYPT_KEY As String = "MMUpdFix"

        ''' <summary>
        ''' A bracketed SQL identifier, as Instance.QuoteName makes it: ab]c becomes [ab]]c].
        ''' </summary>
        <Extension()>
        Public Function QuoteName(ByVal str As String) As String
            If str Is Nothing Then str = ""
            Return "[" & str.Replace("]", "]]") & "]"
        End Function

        ''' <summary>
        ''' Equal ignoring case.
        ''' </summary>
        <Extension()>
        Public Function CiEq(ByVal str As String, ByVal other As String) As Boolean
            Return String.Equals(str, other, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The Like operator ignoring case: "A.MDF" is like "*.mdf".
        ''' </summary>
        <Extension()>
        Public Function CiLike(ByVal str As String, ByVal pattern As String) As Boolean
            Return str.ToLower Like pattern.ToLower
        End Function

        ''' <summary>
        ''' DES-encrypts the text into Base64, so an 8-character password becomes 24 printable
        ''' characters. Decrypt gives it back.
        ''' </summary>
        <Extension()>
        Public Function Encrypt(ByVal str As String) As String
            Return Convert.ToBase64String(Crypt(Encoding.UTF8.GetBytes(str), True))
        End Function

        <Extension()>
        Public Function Decrypt(ByVal str As String) As String
            Return Encoding.UTF8.GetString(Crypt(Convert.FromBase64String(str), False))
        End Function

        Private Function Crypt(ByVal data As Byte(), ByVal encrypt As Boolean) As Byte()
            Using des As New DESCryptoServiceProvider
                des.Key = Encoding.ASCII.GetBytes(CRYPT_KEY)
                des.IV = Encoding.ASCII.GetBytes(CRYPT_KEY)
                Using t As ICryptoTransform = If(encrypt, des.CreateEncryptor, des.CreateDecryptor)
                    Return t.TransformFinalBlock(data, 0, data.Length)
                End Using
            End Using
        End Function
    End Module
End Namespace
