Imports System.Security.Cryptography

Namespace Ayudantes
''' <summary>
''' Reads what "openssl enc -aes-128-cbc -pbkdf2 -a -A -pass pass:clave" writes: Base64 of
''' "Salted__", an 8-byte salt and the ciphertext, whose key and IV come from PBKDF2 with
''' HMAC-SHA256 and 10000 iterations.
''' </summary>
Public Class Criptografia

    Public Function DecryptString128Bit(ByVal texto As String, ByVal clave As String) As String

        If String.IsNullOrEmpty(texto) Then Return texto

        Dim datos As Byte() = Convert.FromBase64String(texto)

        Using derivador As New Rfc2898DeriveBytes(clave, datos.Skip(8).Take(8).ToArray, 10000, HashAlgorithmName.SHA256), algoritmo As Aes = Aes.Create()
            Dim claveEIV As Byte() = derivador.GetBytes(32)
            algoritmo.Key = claveEIV.Take(16).ToArray
            algoritmo.IV = claveEIV.Skip(16).ToArray
            Using descifrador As ICryptoTransform = algoritmo.CreateDecryptor
                Return Text.Encoding.UTF8.GetString(descifrador.TransformFinalBlock(datos, 16, datos.Length - 16))
            End Using
        End Using

    End Function

End Class
End Namespace
