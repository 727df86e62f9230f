Imports System.IO
#If FIPSDEBUG = True Then
#Else
Imports System.Security
Imports System.Security.Cryptography
#End If
Imports System.Text
Imports Zenvito.Library.Common


''' <summary>
''' AES encryption and decryption class
''' </summary>
''' <remarks>CBC Mode encryption was chosen as no authentication data is needed</remarks>
Public Class Aes

#Region "Private data members"

   ''' <summary>
   ''' Error details passed to every ApplicationLog call in this class.
   ''' </summary>
   Private _errorInfo As ErrorInfo

#End Region


#Region "Constants, enumerations, structures and member variables"

   ''' <summary>
   ''' Encrypt and Decrypt reject AesEcb with a logged error and send AesOfb to the CryptAPI
   ''' routines. Every other value is treated as CBC.
   ''' </summary>
   Public Enum AesEncrytionType

      ''' <summary>
      ''' Use AES CBC encryption
      ''' </summary>
      AesCbc = 0

      ''' <summary>
      ''' Use AES ECB encryption - not supported so an error is returned
      ''' </summary>
      AesEcb

      ''' <summary>
      ''' Use AES OFB (CFB) encryption 28-bit block size in the cryptopp mode
      ''' </summary>
      AesOfb

      ''' <summary>
      ''' Use AES CBC encryption with PKCS7 padding, output as hex (PayRouter encryption level 2)
      ''' </summary>
      AES_CBC_PKCS7_PAD

      ''' <summary>
      ''' Use AES CBC encryption with PKCS7 padding, output as Base64 (offline transaction file)
      ''' </summary>
      AesEncryptAsBase64String

      ''' <summary>
      ''' Alias of AesCbc: no padding mode, the text is filled by PadInput
      ''' </summary>
      AES_CBC_NoPad = AesCbc

   End Enum

   ''' <summary>
   ''' GenerateKey uses 512 bits for any value other than KeySize128 and KeySize256.
   ''' </summary>
   Public Enum AesKeySize
      KeySize128 = 0
      KeySize256
      KeySize512
      AKS_16_Bytes = KeySize128
      AKS_32_Bytes = KeySize256
   End Enum

#End Region


#Region "Private methods"

   ''' <summary>
   ''' Builds the text that CBC encrypts with no padding mode: the input, then '-' fill, then a
   ''' four-character length field, so the total is a whole number of blocks. With 128-bit blocks
   ''' and input "HELLO", 5 + 4 = 9 and the fill is (16 - 9 Mod 16) Mod 16 = 7, giving 16
   ''' characters. Null input, or a block size that is not a positive multiple of 8, is logged and
   ''' gives an empty string.
   ''' </summary>
   Private Function PadInput(blockSizeInBits As Long, inputData As String) As String
      Dim blockSizeInBytes = 0
      Dim inputDataLength = 0
      Dim padLength = 0

      Dim padExtractor = New PadExtract
      Dim paddedStringBuilder = New StringBuilder("")

      If inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf blockSizeInBits <= 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Block size in bits is <=0", 0, _errorInfo)
      ElseIf (blockSizeInBits Mod 8 <> 0) Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Block size in bits MOD 8 <> 0", 0, _errorInfo)
      Else

         blockSizeInBytes = CInt(blockSizeInBits / 8)
         ' The extra 4 reserves room for the trailing length field.
         inputDataLength = Encoding.UTF8.GetByteCount(inputData) + 4
         ' The outer Mod gives no fill when the text already ends on a block boundary, instead of
         ' a whole block of dashes.
         padLength = ((blockSizeInBytes - (inputDataLength Mod blockSizeInBytes)) Mod blockSizeInBytes)
         paddedStringBuilder.Append(inputData)
         paddedStringBuilder.Append("-"c, padLength)
         ' The original length goes last because RemoveAesPadding reads exactly the final four
         ' characters back as a number.
         paddedStringBuilder.Append(padExtractor.PadString(CStr(inputData.Length), PadExtract.PaddingType.Left, 4))

      End If

      Return paddedStringBuilder.ToString
   End Function

   ''' <summary>
   ''' Reverses PadInput by reading the trailing four-character length and keeping that many leading
   ''' characters. Null, text under four characters or a non-numeric length field gives an empty
   ''' string.
   ''' </summary>
   Private Function RemoveAesPadding(inputData As String) As String
      Dim returnValue = ""
      Dim lengthField = ""

      If inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf inputData.Length >= 4 Then
         lengthField = inputData.Substring(inputData.Length - 4, 4)
         If TextUtils.IsNumeric(lengthField) Then
            ' A length larger than the text makes Substring throw; Decrypt catches this, logs it
            ' and returns 1.
            returnValue = inputData.Substring(0, CInt(lengthField))
         End If
      End If

      Return returnValue
   End Function

   ''' <summary>
   ''' AES OFB encryption using the supplied key and initialisation vector, encryption is carried out in cryptopp mode with 128-bit counter
   ''' </summary>
   ''' <param name="aesKey">256-bit key expressed as a 64 digit hex string</param>
   ''' <param name="aesIv">128-bit initialisation vector expressed as a 32 digit hex string</param>
   ''' <param name="inputData">Data to be encrypted</param>
   ''' <param name="outputData">Encrypted output string</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks></remarks>
   Private Function EncryptAesOfb(aesKey As String,
                                  aesIv As String,
                                  inputData As String,
                                  ByRef outputData As String) As Integer
      Dim returnValue As Integer
      Dim encryptResult As Integer

      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0

      encryptResult = functionReturnValueError

      If aesKey Is Nothing Or aesIv Is Nothing Or inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf aesKey.Length = 0 Or aesIv.Length = 0 Or inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      Else
         Try
            ' Cleared first so that, if the call throws, the caller gets an empty string rather
            ' than an earlier value.
            outputData = ""
            outputData = CryptAPI.Aes.AesOfbEncrypt(aesKey, aesIv, inputData)
            ' An empty result counts as failure.
            If outputData.Length > 0 Then
               encryptResult = functionReturnValueOK
            End If
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         End Try
         returnValue = encryptResult
      End If

      EncryptAesOfb = returnValue
   End Function

   ''' <summary>
   ''' AES OFB decryption using the supplied key and initialisation vector decryption is carried out in cryptopp mode with 128-bit counter
   ''' </summary>
   ''' <param name="aesKey">256-bit key expressed as a 64 digit hex string</param>
   ''' <param name="aesIV">128-bit initialisation vector expressed as a 32 digit hex string</param>
   ''' <param name="inputData"></param>
   ''' <param name="outputData">Decrypted output string</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks></remarks>
   Private Function DecryptAesOfb(aesKey As String,
                                  aesIV As String,
                                  inputData As String,
                                  ByRef outputData As String) As Integer
      Dim returnValue As Integer

      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0

      returnValue = functionReturnValueError

      If aesKey Is Nothing Or aesIV Is Nothing Or inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf aesKey.Length = 0 Or aesIV.Length = 0 Or inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      Else
         Try
            ' Cleared first so a throwing call leaves an empty string.
            outputData = ""
            outputData = CryptAPI.Aes.AesOfbDecrypt(aesKey, aesIV, inputData)
            If outputData.Length > 0 Then
               returnValue = functionReturnValueOK
            End If
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         End Try
      End If

      DecryptAesOfb = returnValue
   End Function

#End Region


#Region "Public methods"

   ''' <summary>
   ''' Generates a 128-bit, 256-bit or 512-bit AES Key
   ''' </summary>
   ''' <param name="keySize">Key size</param>
   ''' <param name="outputKey">Generated AES key</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks></remarks>
   Public Function GenerateKey(keySize As AesKeySize,
                               ByRef outputKey As String) As Integer
      ' 0 means success and 1 an error, as in every public method here.
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer = functionReturnValueError

      Dim hexConverter = New Library.Common.Hex

      Dim rijndael As RijndaelManaged = New RijndaelManaged()

      Try
         ' Set the AES key length, either 128, 256 or 512 bits
         If keySize = AesKeySize.KeySize128 Then
            rijndael.KeySize = 128
         ElseIf keySize = AesKeySize.KeySize256 Then
            rijndael.KeySize = 256
         Else
            rijndael.KeySize = 512
         End If

         ' Generate the AES Key
         rijndael.GenerateKey()

         ' Convert back to a hexadecimal string
         hexConverter.ConvertByteArrayToHexString(rijndael.Key, outputKey)

         returnValue = functionReturnValueOK
      Catch ex As Exception
         ApplicationLog.LogException(ex, 0, _errorInfo)
      End Try

      GenerateKey = returnValue
   End Function

   ''' <summary>
   ''' Generates a 128-bit AES initialisation vector
   ''' </summary>
   ''' <param name="outputVector">Generated initialisation vector</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks></remarks>
   Public Function GenerateInitialisationVector(ByRef outputVector As String) As Integer
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer = functionReturnValueError

      Dim hexConverter = New Library.Common.Hex

      ' GenerateIV uses the default 128-bit block size, giving 16 bytes, or 32 hex digits.
      Dim rijndael As RijndaelManaged = New RijndaelManaged()

      Try
         ' Generate the initialisation vector
         rijndael.GenerateIV()

         ' Convert back to a hexadecimal string
         hexConverter.ConvertByteArrayToHexString(rijndael.IV, outputVector)

         returnValue = functionReturnValueOK
      Catch ex As Exception
         ApplicationLog.LogException(ex, 0, _errorInfo)
      End Try

      GenerateInitialisationVector = returnValue
   End Function

   ''' <summary>
   ''' Encrypts the supplied input data using AES
   ''' </summary>
   ''' <param name="encryptType">Type of encryption: CBC OK, ECB Error, OFB 28-bit blocks</param>
   ''' <param name="aesKey">Encryption key as a hexadecimal string</param>
   ''' <param name="aesIv">Initialisation vector as a hexadecimal string</param>
   ''' <param name="inputData">Input data to encrypt</param>
   ''' <param name="outputData">Encrypted data as a hexadecimal string</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks>CBC Mode encryption was chosen as no authentication data is needed</remarks>
   Public Function Encrypt(encryptType As AesEncrytionType,
                           aesKey As String,
                           aesIv As String,
                           inputData As String,
                           ByRef outputData As String) As Integer
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer = functionReturnValueError

      Dim rijndael As RijndaelManaged = Nothing

      Dim outputStream As MemoryStream = Nothing
      Dim binaryKey As Byte() = New Byte(0) {}
      Dim binaryIV As Byte() = New Byte(0) {}
      Dim binaryData As Byte() = New Byte(0) {}

      Dim hexConverter = New Library.Common.Hex
      Dim pkcs7Padding = (encryptType = AesEncrytionType.AES_CBC_PKCS7_PAD Or encryptType = AesEncrytionType.AesEncryptAsBase64String)

      If aesKey Is Nothing Or aesIv Is Nothing Or inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf aesKey.Length = 0 Or aesIv.Length = 0 Or inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      ElseIf encryptType = AesEncrytionType.AesEcb Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "AES ECB encryption type not supported", 0, _errorInfo)
      ElseIf encryptType = AesEncrytionType.AesOfb Then
         returnValue = EncryptAesOfb(aesKey, aesIv, inputData, outputData)
      ElseIf Not pkcs7Padding AndAlso inputData.Length > 9999 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Input data too long for the length field", 0, _errorInfo)
      Else
         Try
            ' Convert input strings to byte array
            rijndael = New RijndaelManaged()

            hexConverter.ConvertHexStringToByteArray(aesKey, binaryKey)
            hexConverter.ConvertHexStringToByteArray(aesIv, binaryIV)

            ' The key length follows the hex text: 32 hex digits give 16 bytes (AES-128) and 64
            ' give 32 bytes (AES-256). A key or IV of illegal length makes these setters throw,
            ' which is logged and returns 1.
            rijndael.Key = binaryKey
            rijndael.IV = binaryIV

            ' Use cipher block chaining encryption with 128-bit blocks
            rijndael.Mode = CipherMode.CBC
            ' Without PKCS7, PadInput already aligns the text to the block size, so no padding
            ' mode is applied. Decrypt must then also use PaddingMode.None and strip the fill with
            ' RemoveAesPadding.
            rijndael.Padding = If(pkcs7Padding, PaddingMode.PKCS7, PaddingMode.None)
            ' PadInput is given this block size, so 128 here means the text is filled to multiples
            ' of 16 bytes.
            rijndael.BlockSize = 128

            ' Create an encryptor to perform the stream transform
            Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor(rijndael.Key, rijndael.IV)

            outputStream = New MemoryStream()

            ' Create the streams used for encryption
            Using encryptStream As CryptoStream = New CryptoStream(outputStream,
                                                                   encryptor,
                                                                   CryptoStreamMode.Write)
               ' StreamWriter writes UTF-8 by default, matching the StreamReader in Decrypt.
               ' Closing the writer and then the CryptoStream flushes the final block, so ToArray
               ' must come after both Using blocks. MemoryStream.ToArray still works on a closed
               ' stream.
               Using writer As StreamWriter = New StreamWriter(encryptStream)
                  ' Write all data to the stream.
                  writer.Write(If(pkcs7Padding, inputData, PadInput(rijndael.BlockSize, inputData)))
               End Using
            End Using

            ' Clear the RijndaelManaged object
            rijndael.Clear()

            ' Convert the memory stream to a byte array
            binaryData = outputStream.ToArray

            ' Convert the byte array to a hexadecimal or Base64 string
            If encryptType = AesEncrytionType.AesEncryptAsBase64String Then
               outputData = Convert.ToBase64String(binaryData)
            Else
               hexConverter.ConvertByteArrayToHexString(binaryData, outputData)
            End If

            ' Close the memory stream
            outputStream.Close()

            returnValue = functionReturnValueOK
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         End Try
      End If

      Encrypt = returnValue
   End Function

   ''' <summary>
   ''' Decrypts an encrypted string using a 256-bit key
   ''' </summary>
   ''' <param name="decryptType">AES encryption type: AesCcb, AesEcb or AesOfb</param>
   ''' <param name="aesKey">256-bit AES key expressed as a 64 digit hex string</param>
   ''' <param name="aesIv">128-bit initialisation vector expressed as a 32 digit hex string</param>
   ''' <param name="inputData">Input data to decrypt</param>
   ''' <param name="outputData">Original string</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks>CBC Mode encryption is in use and therefore padding is removed after decryption</remarks>
   Public Function Decrypt(decryptType As AesEncrytionType,
                           aesKey As String,
                           aesIv As String,
                           inputData As String,
                           ByRef outputData As String) As Integer
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer = functionReturnValueError

      Dim rijndael As RijndaelManaged = Nothing

      Dim hexConverter = New Library.Common.Hex
      Dim binaryKey As Byte() = New Byte(0) {}
      Dim binaryIV As Byte() = New Byte(0) {}
      Dim binaryData As Byte() = New Byte(0) {}
      Dim pkcs7Padding = (decryptType = AesEncrytionType.AES_CBC_PKCS7_PAD Or decryptType = AesEncrytionType.AesEncryptAsBase64String)

      If aesKey Is Nothing Or aesIv Is Nothing Or inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf aesKey.Length = 0 Or aesIv.Length = 0 Or inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      ElseIf decryptType = AesEncrytionType.AesEcb Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "AES ECB encryption type not supported", 0, _errorInfo)
      ElseIf decryptType = AesEncrytionType.AesOfb Then
         returnValue = DecryptAesOfb(aesKey, aesIv, inputData, outputData)
      Else
         Try
            rijndael = New RijndaelManaged()

            ' Convert input strings to byte array
            hexConverter.ConvertHexStringToByteArray(aesKey, binaryKey)
            hexConverter.ConvertHexStringToByteArray(aesIv, binaryIV)

            rijndael.Key = binaryKey
            rijndael.IV = binaryIV

            ' Mode and BlockSize are left at their defaults, CBC and 128 bits, which match
            ' Encrypt.
            rijndael.Padding = If(pkcs7Padding, PaddingMode.PKCS7, PaddingMode.None)

            ' Create a decryptor to perform the stream transform
            Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor(rijndael.Key, rijndael.IV)

            ' The ciphertext arrives as hex (Base64 for AesEncryptAsBase64String), and its byte
            ' count must be a multiple of 16.
            If decryptType = AesEncrytionType.AesEncryptAsBase64String Then
               binaryData = Convert.FromBase64String(inputData)
            Else
               hexConverter.ConvertHexStringToByteArray(inputData, binaryData)
            End If

            ' Create the streams used for decryption
            Using inputStream As MemoryStream = New MemoryStream(binaryData)

               ' Read the decrypted memory stream into a CRT stream, reading will decrypt the data
               Using decryptStream As CryptoStream = New CryptoStream(inputStream,
                                                                      decryptor,
                                                                      CryptoStreamMode.Read)

                  ' Read the decrypted bytes from the decrypting stream
                  Using reader As StreamReader = New StreamReader(decryptStream)
                     ' Without PKCS7 the decrypted text still carries the '-' fill and length
                     ' field added by PadInput, and RemoveAesPadding strips them.
                     outputData = If(pkcs7Padding, reader.ReadToEnd, RemoveAesPadding(reader.ReadToEnd))
                  End Using

               End Using

            End Using

            ' Clear the RijndaelManaged object
            rijndael.Clear()

            If pkcs7Padding OrElse outputData.Length > 0 Then
               returnValue = functionReturnValueOK
            End If
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         End Try
      End If

      Decrypt = returnValue
   End Function

#End Region


#Region "Public properties"

   ''' <summary>
   ''' ErrorInformation - public property providing access to the error information for this class
   ''' </summary>
   Public ReadOnly Property ErrorInformation() As ErrorInfo
      Get
         ' Callers get a copy, or an empty ErrorInfo when none exists, so they cannot change this
         ' instance's error state.
         If _errorInfo Is Nothing Then
            ErrorInformation = New ErrorInfo
         Else
            ErrorInformation = _errorInfo.GetCopy
         End If
      End Get
   End Property

#End Region

End Class
