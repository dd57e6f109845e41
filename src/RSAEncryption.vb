Imports System.Security.Cryptography

' RSA (PKCS#1 v1.5) with the application's one key pair, kept in the persistent key container "SyveVexRSA".
Public Class RSAEncryption
  ''' <summary>
  ''' Each call opens the same named container with PersistKeyInCsp set, so the key pair created on
  ''' first use is kept and reused by every later call.
  ''' </summary>
  Private Shared Function KeyPair() As RSACryptoServiceProvider
    Return New RSACryptoServiceProvider(2048, New CspParameters() With {.KeyContainerName = "SyveVexRSA"}) With {.PersistKeyInCsp = True}
  End Function

  Public Shared Function RSA_EncryptToBase64(ByVal Data As String) As String
    Using r As RSACryptoServiceProvider = KeyPair()
      ' The text is encoded as UTF-16 and padded with PKCS#1 v1.5 (False means no OAEP), so a
      ' 2048-bit key takes at most 256 - 11 = 245 bytes, about 122 characters.
      Return Convert.ToBase64String(r.Encrypt(Encoding.Unicode.GetBytes(If(Data, "")), False))
    End Using
  End Function

  Public Shared Function RSA_DecryptToUnicodeStr(ByVal Data As String) As String
    Using r As RSACryptoServiceProvider = KeyPair()
      Return Encoding.Unicode.GetString(r.Decrypt(Convert.FromBase64String(Data), False))
    End Using
  End Function
End Class
