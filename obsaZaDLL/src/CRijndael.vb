Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES (Rijndael) text encryption shared by every part. The result is Base64, so it never holds
''' ":" and is a valid registry string. The IV is an HMAC of the text under the key, which lets
''' StringDecrypt recognise a wrong key or damaged input and answer "".
''' </summary>
Public Class CRijndael

    ' The built-in key that an empty key stands for; the engine's SimpleEncrypt uses the same one.
    Private Const DefaultKey As String = "YOUR_AES_KEY_16B"

    Public Function StringEncrypt(ByVal Text As String, ByVal Key As String) As String
        Try
            Dim plain As Byte() = Encoding.UTF8.GetBytes(Text)
            Dim keyBytes As Byte() = KeyBytesOf(Key)
            Dim iv As Byte() = IVOf(keyBytes, plain)
            Using aes As New RijndaelManaged()
                Dim cipher As Byte() = aes.CreateEncryptor(keyBytes, iv).TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(iv.Concat(cipher).ToArray())
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function StringDecrypt(ByVal Text As String, ByVal Key As String) As String
        Try
            Dim data As Byte() = Convert.FromBase64String(Text)
            Dim keyBytes As Byte() = KeyBytesOf(Key)
            Dim iv As Byte() = data.Take(16).ToArray()
            Using aes As New RijndaelManaged()
                Dim plain As Byte() = aes.CreateDecryptor(keyBytes, iv).TransformFinalBlock(data, 16, data.Length - 16)
                If Not IVOf(keyBytes, plain).SequenceEqual(iv) Then Return ""
                Return Encoding.UTF8.GetString(plain)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function KeyBytesOf(ByVal Key As String) As Byte()
        If String.IsNullOrEmpty(Key) Then Key = DefaultKey
        Using sha As New SHA256Managed()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(Key))
        End Using
    End Function

    Private Function IVOf(ByVal KeyBytes As Byte(), ByVal Plain As Byte()) As Byte()
        Using mac As New HMACSHA256(KeyBytes)
            Return mac.ComputeHash(Plain).Take(16).ToArray()
        End Using
    End Function

End Class
