Imports System.Security.Cryptography
Imports System.Text

Public Class clMD5
    ''' <summary>
    ''' MD5 der UTF-8-Bytes des Textes als Hex-Ziffern (klein).
    ''' </summary>
    Public Shared Function GetMd5Hash(Text As String) As String
        Return Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(Text))).ToLowerInvariant
    End Function
End Class
