' Stand-in for the vendor's CryptAPI assembly, which can't be had here: a small working replacement
' with only the members that 003 Encryption calls, doing the RSA and AES-OFB work with .NET's own
' cryptography classes. Keys, IVs and ciphertext are hexadecimal strings; text is UTF-8.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' RSA encryption with a public key.
''' </summary>
Public Class Rsa

   ''' <summary>
   ''' Encrypts the text with RSA-OAEP under the public key given in .NET's XML form
   ''' (&lt;RSAKeyValue&gt;&lt;Modulus&gt;...&lt;/Modulus&gt;&lt;Exponent&gt;...&lt;/Exponent&gt;&lt;/RSAKeyValue&gt;)
   ''' and returns the ciphertext as hex. A bad key or text too long for the key throws.
   ''' </summary>
   Public Shared Function RsaEncrypt(key As String, data As String) As String
      Using provider As New RSACryptoServiceProvider()
         provider.FromXmlString(key)
         Return HexText.FromBytes(provider.Encrypt(Encoding.UTF8.GetBytes(data), True))
      End Using
   End Function

End Class

''' <summary>
''' AES in output feedback mode with a 128-bit feedback block. .NET Framework's AES classes do not
''' offer OFB, so the key stream is made by ECB-encrypting the feedback block over and over.
''' </summary>
Public Class Aes

   ''' <summary>
   ''' Encrypts the text and returns the ciphertext as hex, one byte per byte of UTF-8 input.
   ''' </summary>
   Public Shared Function AesOfbEncrypt(hexKey As String, hexIv As String, data As String) As String
      Return HexText.FromBytes(Ofb(hexKey, hexIv, Encoding.UTF8.GetBytes(data)))
   End Function

   ''' <summary>
   ''' Decrypts hex ciphertext made by AesOfbEncrypt back to the text.
   ''' </summary>
   Public Shared Function AesOfbDecrypt(hexKey As String, hexIv As String, data As String) As String
      Return Encoding.UTF8.GetString(Ofb(hexKey, hexIv, HexText.ToBytes(data)))
   End Function

   ''' <summary>
   ''' XORs the input with the key stream; the same call encrypts and decrypts.
   ''' </summary>
   Private Shared Function Ofb(hexKey As String, hexIv As String, input As Byte()) As Byte()
      Dim output(input.Length - 1) As Byte
      Using cipher As New AesManaged()
         cipher.Mode = CipherMode.ECB
         cipher.Padding = PaddingMode.None
         Using encryptor As ICryptoTransform = cipher.CreateEncryptor(HexText.ToBytes(hexKey), New Byte(15) {})
            Dim feedback As Byte() = HexText.ToBytes(hexIv)
            If feedback.Length <> 16 Then Throw New CryptographicException("The IV must be 16 bytes")
            For i As Integer = 0 To input.Length - 1
               If i Mod 16 = 0 Then feedback = encryptor.TransformFinalBlock(feedback, 0, 16)
               output(i) = input(i) Xor feedback(i Mod 16)
            Next
         End Using
      End Using
      Return output
   End Function

End Class

Friend Module HexText

   Function FromBytes(bytes As Byte()) As String
      Return BitConverter.ToString(bytes).Replace("-", "")
   End Function

   Function ToBytes(hex As String) As Byte()
      If hex.Length Mod 2 <> 0 Then Throw New FormatException("Odd number of hex digits")
      Dim bytes(hex.Length \ 2 - 1) As Byte
      For i As Integer = 0 To bytes.Length - 1
         bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
      Next
      Return bytes
   End Function

End Module
