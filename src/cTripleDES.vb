Imports System.Security.Cryptography

' TripleDES (CBC, PKCS7) over UTF-8 text; ciphertext as upper-case hex, so only letters and digits.
' Key = first 24 bytes of SHA-256(UTF-8 Key), IV = first 8 bytes of SHA-256(UTF-8 IV).
Public Class cTripleDES
  Private ReadOnly _Key(), _IV() As Byte

  Public Sub New(ByVal Key As String, ByVal IV As String)
    Using h As SHA256 = SHA256.Create()
      _Key = h.ComputeHash(Encoding.UTF8.GetBytes(Key)).Take(24).ToArray()
      _IV = h.ComputeHash(Encoding.UTF8.GetBytes(IV)).Take(8).ToArray()
    End Using
  End Sub

  Private Function Run(ByVal Data() As Byte, ByVal Encrypt As Boolean) As Byte()
    Using t As TripleDES = TripleDES.Create()
      Dim x As ICryptoTransform = If(Encrypt, t.CreateEncryptor(_Key, _IV), t.CreateDecryptor(_Key, _IV))
      Return x.TransformFinalBlock(Data, 0, Data.Length)
    End Using
  End Function

  Public Function EncryptToAlphaNum(ByVal Data As String) As String
    Return BitConverter.ToString(Run(Encoding.UTF8.GetBytes(If(Data, "")), True)).Replace("-", "")
  End Function

  Public Function DecryptFrAlphaNum(ByVal Data As String) As String
    Try
      Dim b(Len(Data) \ 2 - 1) As Byte
      For i As Integer = 0 To b.Length - 1
        b(i) = Convert.ToByte(Data.Substring(i * 2, 2), 16)
      Next
      Return Encoding.UTF8.GetString(Run(b, False))
    Catch ex As Exception
      Return ""
    End Try
  End Function
End Class
