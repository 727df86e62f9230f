Namespace Global.Zenvito.Library.GuardianConfiguration

   ''' <summary>
   ''' Encrypts the passwords kept in GuardianConfig.xml (MSP, integration and retail cloud) and
   ''' decrypts them for use. The callers (026, 027, 012) reach it in the GuardianConfiguration
   ''' namespace. A password is encrypted with AES-256 CBC (PKCS7 padding) under the SHA-256 of a
   ''' fixed phrase and a fresh IV, and stored as "ENC:", the 32-hex-digit IV, then the hex
   ''' ciphertext.
   ''' </summary>
   Public NotInheritable Class EncryptionUtils

      Private Const EncryptedPrefix As String = "ENC:"
      Private Const KeyPhrase As String = "Guardian configuration password"

      Private Sub New()
      End Sub

      ''' <summary>
      ''' True for text in the form EncrytPassword writes; False for Nothing, "" and plain text.
      ''' </summary>
      Public Shared Function IsPasswordEncrypted(password As String) As Boolean
         If password Is Nothing OrElse Not password.StartsWith(EncryptedPrefix, StringComparison.Ordinal) Then
            Return False
         End If
         Dim body = password.Substring(EncryptedPrefix.Length)
         Return body.Length >= 64 AndAlso body.Length Mod 32 = 0 AndAlso body.All(AddressOf Uri.IsHexDigit)
      End Function

      ''' <summary>
      ''' Replaces the password with its encrypted form. An empty password stays empty.
      ''' </summary>
      ''' <returns>0 Success, 1 Error (the password is left unchanged)</returns>
      Public Shared Function EncrytPassword(ByRef password As String) As Integer
         Dim aesCipher As New Encryption.Aes
         Dim initialisationVector = ""
         Dim cipherText = ""

         If String.IsNullOrEmpty(password) Then
            Return 0
         End If
         If aesCipher.GenerateInitialisationVector(initialisationVector) <> 0 OrElse
            aesCipher.Encrypt(Encryption.Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, GetKey(), initialisationVector, password, cipherText) <> 0 Then
            Return 1
         End If
         password = EncryptedPrefix & initialisationVector & cipherText
         Return 0
      End Function

      ''' <summary>
      ''' Gives the plain password. Text that is not encrypted comes back as it is; an encrypted
      ''' password that does not decrypt gives "" (the Aes class logs why).
      ''' </summary>
      Public Shared Function DecryptPassword(password As String) As String
         Dim plainText = ""

         If Not IsPasswordEncrypted(password) Then
            Return password
         End If
         Dim body = password.Substring(EncryptedPrefix.Length)
         If New Encryption.Aes().Decrypt(Encryption.Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, GetKey(), body.Substring(0, 32), body.Substring(32), plainText) <> 0 Then
            Return ""
         End If
         Return plainText
      End Function

      ''' <summary>
      ''' The 256-bit key as 64 hex digits.
      ''' </summary>
      Private Shared Function GetKey() As String
         Dim hasher As New Encryption.Hash
         Dim key = ""
         hasher.GenerateHash(Encryption.Hash.HashType.SHA256, KeyPhrase, key)
         Return key
      End Function

   End Class

End Namespace
