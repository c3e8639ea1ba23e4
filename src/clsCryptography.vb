Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Decrypts the DbPassword that an ini file's SharedResource section holds: Base64 text of
''' TripleDES (CBC, PKCS7) cipher bytes of the UTF-8 password, with key and IV hashed from the
''' passphrase below.
''' </summary>
Public Class clsCryptography

  Private Const mPassphrase As String = "PnDat03 shared resource"

  '*****************************************************************
  'Purpose: To decrypt a value encrypted with this class's key.
  'Inputs:  vEncrypted - Base64 text of the cipher bytes
  'Outputs: The plain text. Text that does not decrypt throws.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function DecryptData(ByVal vEncrypted As String) As String
    ' SHA384 gives 48 bytes: the first 24 are the key and the next 8 the IV.
    Dim vHash() As Byte = SHA384.HashData(Encoding.UTF8.GetBytes(mPassphrase))
    Using vDes As TripleDES = TripleDES.Create()
      vDes.Key = vHash.Take(24).ToArray
      Return Encoding.UTF8.GetString(vDes.DecryptCbc(Convert.FromBase64String(vEncrypted), vHash.Skip(24).Take(8).ToArray))
    End Using
  End Function

End Class
