Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES-Verschlüsselung von Texten. Der Schlüssel ist das SHA-256 der UTF-8-Bytes des
''' Schlüsseltextes; ein frischer, zufälliger IV steht vor dem verschlüsselten Text, das Ganze als
''' Base64.
''' </summary>
Public Class AES_versschlüsseln
    Public Function Verschlüsseln(Text As String, Schluessel As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(Schluessel))
            aes.GenerateIV()
            Dim daten As Byte() = aes.EncryptCbc(Encoding.UTF8.GetBytes(Text), aes.IV)
            Return Convert.ToBase64String(aes.IV.Concat(daten).ToArray)
        End Using
    End Function

    Public Function Entschlüsseln(Text As String, Schluessel As String) As String
        Dim alles As Byte() = Convert.FromBase64String(Text)
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(Schluessel))
            Dim iv As Byte() = alles.Take(16).ToArray
            Return Encoding.UTF8.GetString(aes.DecryptCbc(alles.Skip(16).ToArray, iv))
        End Using
    End Function
End Class
