Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.GuardianConfiguration

Public Class EncryptionTests

   ' AES-128 key and IV of NIST SP 800-38A; the expected values below are 32 zero bytes under them.
   Private Const NistKey As String = "2B7E151628AED2A6ABF7158809CF4F3C"
   Private Const NistIv As String = "000102030405060708090A0B0C0D0E0F"

   ''' <summary>
   ''' Each row encrypts 32 NUL characters under the fixed key and IV, checks the result and its
   ''' decryption, then carries a comma-separated packet through a fresh 32-byte key and IV. With
   ''' zero plaintext, CBC block n is the cipher of block n−1, and block 1 is the cipher of the IV.
   ''' That chain is also OFB's keystream, so all four rows share their first 64 hex digits. NoPad
   ''' and PKCS7 give 96 hex digits (48 bytes) and differ only in the third block. The 64 Base64
   ''' characters also hold 48 bytes, and OFB gives exactly the input's 32.
   ''' </summary>
   <Theory>
   <InlineData(Aes.AesEncrytionType.AES_CBC_NoPad, "50FE67CC996D32B6DA0937E99BAFEC60D9A4DADA0892239F6B8B3D7680E15674C0611BB6B7AE9B6A2F2442C495A397D1")>
   <InlineData(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, "50FE67CC996D32B6DA0937E99BAFEC60D9A4DADA0892239F6B8B3D7680E156749A69DE5AE1F57AB6FCC4AFFDFE08E47C")>
   <InlineData(Aes.AesEncrytionType.AesEncryptAsBase64String, "UP5nzJltMrbaCTfpm6/sYNmk2toIkiOfa4s9doDhVnSaad5a4fV6tvzEr/3+COR8")>
   <InlineData(Aes.AesEncrytionType.AesOfb, "50FE67CC996D32B6DA0937E99BAFEC60D9A4DADA0892239F6B8B3D7680E15674")>
   Public Sub AesModesGiveTheKnownCipherTextAndRoundTrip(mode As Aes.AesEncrytionType, expected As String)
      Dim cipher As New Aes
      Dim zeros As New String(ChrW(0), 32)
      Dim output As String = ""
      Assert.Equal(0, cipher.Encrypt(mode, NistKey, NistIv, zeros, output))
      ' Hex may come back in either case, but in Base64 the case carries data, so only that mode
      ' is compared exactly.
      Assert.Equal(expected, output, ignoreCase:=(mode <> Aes.AesEncrytionType.AesEncryptAsBase64String))
      Assert.Equal(0, cipher.Decrypt(mode, NistKey, NistIv, expected, output))
      Assert.Equal(zeros, output)

      Dim key As String = "", iv As String = "", text As String = "", packet As String = "0,12,SALE,4111,5.00"
      ' AKS_32_Bytes is checked as 64 characters, two hex digits per byte.
      Assert.Equal(0, cipher.GenerateKey(Aes.AesKeySize.AKS_32_Bytes, key))
      Assert.Equal(64, key.Length)
      Assert.Equal(0, cipher.GenerateInitialisationVector(iv))
      Assert.Equal(0, cipher.Encrypt(mode, key, iv, packet, output))
      Assert.Equal(0, cipher.Decrypt(mode, key, iv, output, text))
      Assert.Equal(packet, text)
   End Sub

   <Fact>
   Public Sub AesRejectsEcbAndAWrongKey()
      Dim cipher As New Aes
      Dim output As String = ""
      ' ECB is refused with return code 1 instead of producing output.
      Assert.Equal(1, cipher.Encrypt(Aes.AesEncrytionType.AesEcb, NistKey, NistIv, "data", output))
      cipher.Encrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, NistKey, NistIv, "data", output)
      ' The same cipher text under a different 16-byte key must give return code 1.
      Assert.Equal(1, cipher.Decrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, "000102030405060708090A0B0C0D0E0F", NistIv, output, output))
   End Sub

   <Fact>
   Public Sub AesWithoutPaddingModeKeepsAccentedAndLongTextWhole()
      Dim cipher As New Aes
      Dim output As String = "", text As String = ""
      ' Accented characters must come back whole from NoPad mode's round trip.
      Assert.Equal(0, cipher.Encrypt(Aes.AesEncrytionType.AES_CBC_NoPad, NistKey, NistIv, "Café crème", output))
      Assert.Equal(0, cipher.Decrypt(Aes.AesEncrytionType.AES_CBC_NoPad, NistKey, NistIv, output, text))
      Assert.Equal("Café crème", text)
      ' Under NoPad, decrypting with the wrong key is detected and reported as 1, as in PKCS7
      ' mode.
      Assert.Equal(1, cipher.Decrypt(Aes.AesEncrytionType.AES_CBC_NoPad, "000102030405060708090A0B0C0D0E0F", NistIv, output, text))
      ' NoPad refuses a 10000-character text with 1, while PKCS7 accepts the same text, so the two
      ' modes limit length differently.
      Assert.Equal(1, cipher.Encrypt(Aes.AesEncrytionType.AES_CBC_NoPad, NistKey, NistIv, New String("x"c, 10000), output))
      Assert.Equal(0, cipher.Encrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, NistKey, NistIv, New String("x"c, 10000), output))
   End Sub

   <Fact>
   Public Sub RsaEncryptsASessionKeyThatThePrivateKeyRecovers()
      Using keyPair As New System.Security.Cryptography.RSACryptoServiceProvider(1024)
         Dim encrypted As String = "", bytes() As Byte = Nothing
         ' ToXmlString(False) exports only the public key, so only keyPair's private half can undo
         ' the result, which Encrypt returns as hex.
         Assert.Equal(0, New Rsa().Encrypt(keyPair.ToXmlString(False), "00112233445566778899AABBCCDDEEFF", encrypted))
         Call New Hex().ConvertHexStringToByteArray(encrypted, bytes)
         ' Decrypt(bytes, True) uses OAEP padding, and the recovered UTF-8 text equals the hex
         ' string itself, so Encrypt encrypts the string's characters, not the bytes they spell.
         Assert.Equal("00112233445566778899AABBCCDDEEFF", Text.Encoding.UTF8.GetString(keyPair.Decrypt(bytes, True)))
         ' Key text that is not RSA key XML gives return code 1.
         Assert.Equal(1, New Rsa().Encrypt("not a key", "data", encrypted))
      End Using
   End Sub

   <Fact>
   Public Sub HashGivesTheKnownShaValues()
      Dim hasher As New Hash
      Dim output As String = ""
      ' Digests come back as uppercase hex: 40 digits for SHA1's 20 bytes, 64 for SHA-256's 32.
      Assert.Equal(0, hasher.GenerateHash(Hash.HashType.SHA1, "abc", output))
      Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", output)
      Assert.Equal(0, hasher.GenerateHash(Hash.HashType.HASH_SHA256, "abc", output))
      Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", output)
   End Sub

   <Theory>
   <InlineData(Hash.HashType.SHA1)>
   <InlineData(Hash.HashType.HT_MD5)>
   Public Sub HashOfASecurePasswordMatchesTheStringOverloadForAccentedText(method As Hash.HashType)
      Dim hasher As New Hash
      Dim expected As String = "", output As String = "", other As String = ""
      ' changed differs from password only in its two accented symbols, so an equal digest for it
      ' would mean those characters were lost in conversion.
      Using password As New Security.SecureString, changed As New Security.SecureString
         For Each c As Char In "Café£1" : password.AppendChar(c) : Next
         For Each c As Char In "Cafè€1" : changed.AppendChar(c) : Next
         Assert.Equal(0, hasher.GenerateHash(method, "Café£1", expected))
         Assert.Equal(0, hasher.GenerateHash(method, password, output))
         Assert.Equal(0, hasher.GenerateHash(method, changed, other))
      End Using
      ' Matching digests show that the SecureString overload encodes characters the same way the
      ' String overload does.
      Assert.Equal(expected, output)
      Assert.NotEqual(output, other)
   End Sub

   <Fact>
   Public Sub VisibleCharacterEncodesAndDecodesEveryPrintableCharacter()
      Dim cipher As New VisibleCharacter
      ' Range(32, 95) yields codes 32 through 126, every printable ASCII character.
      Dim printable As New String(Enumerable.Range(32, 95).Select(Function(c) ChrW(c)).ToArray())
      Dim encoded As String = "", decoded As String = ""
      Assert.Equal(0, cipher.Encrypt(printable, encoded))
      Assert.NotEqual(printable, encoded)
      ' Printable input maps onto printable output only.
      Assert.True(encoded.All(Function(c) AscW(c) >= 32 AndAlso AscW(c) <= 126))
      Assert.Equal(0, cipher.Decrypt(encoded, decoded))
      Assert.Equal(printable, decoded)
      ' A line feed (code 10) is outside that range and is refused with 1.
      Assert.Equal(1, cipher.Encrypt("line" & vbLf, encoded))
   End Sub

   <Fact>
   Public Sub EncryptionUtilsEncryptsRecognisesAndDecryptsAPassword()
      Dim password As String = "Msp-Pa55word£"
      Assert.False(EncryptionUtils.IsPasswordEncrypted(password))
      ' EncrytPassword rewrites password in place through its ByRef argument.
      Assert.Equal(0, EncryptionUtils.EncrytPassword(password))
      Assert.DoesNotContain("Msp-Pa55word£", password)
      Assert.True(EncryptionUtils.IsPasswordEncrypted(password))
      Assert.Equal("Msp-Pa55word£", EncryptionUtils.DecryptPassword(password))
      ' Text that isn't encrypted comes back unchanged, so DecryptPassword can be given either
      ' form.
      Assert.Equal("typed in plain", EncryptionUtils.DecryptPassword("typed in plain"))
   End Sub

End Class
