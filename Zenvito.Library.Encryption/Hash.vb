' Computes SHA-1, MD5, SHA-256 or SHA-512 digests of text and returns them as hexadecimal strings,
' with one overload for a plain String and one for a SecureString. Both overloads encode the text
' as UTF-8, choose the algorithm from the HashType value and return 0 on success or 1 on failure,
' logging each failure against _errorInfo. ErrorInformation then hands callers a copy of that
' state. SHA-1 and MD5 digests are converted through Library.Common.Hex, while SHA-256 and SHA-512
' digests go through GetStringFromHash.
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Zenvito.Library.Common

''' <summary>
''' Hash class
''' </summary>
''' <remarks></remarks>
Public Class Hash

#Region "Private data members"

   ''' <summary>
   ''' Handed to every ApplicationLog call made on a failure in either GenerateHash overload, and
   ''' read back only through ErrorInformation.
   ''' </summary>
   Private _errorInfo As ErrorInfo

#End Region


#Region "Constants, enumerations, structures and member variables"

   ''' <summary>
   ''' Every alias shares its value with one of the four base members, so for example SHA1,
   ''' HASH_SHA1 and HT_SHA1 all equal Sha1Hash (0) and take the same branch in GenerateHash.
   ''' </summary>
   Public Enum HashType
      Sha1Hash = 0
      Md5Hash
      SHA256
      SHA512
      ' Aliases used by the callers
      SHA1 = Sha1Hash
      HashSHA1 = Sha1Hash
      HASH_SHA1 = Sha1Hash
      HT_SHA1 = Sha1Hash
      SHA__1 = Sha1Hash
      HT_MD5 = Md5Hash
      HASH_SHA256 = SHA256
      HASH_SHA512 = SHA512
   End Enum

#End Region


#Region "Private methods"

   ''' <summary>
   ''' Each byte becomes two uppercase hex digits through "X2", so byte 10 gives "0A". A 32-byte
   ''' SHA-256 digest therefore yields 64 characters, and a 64-byte SHA-512 digest yields 128.
   ''' </summary>
   Private Shared Function GetStringFromHash(hashBytes As Byte()) As String
      Dim result = New StringBuilder
      For i As Integer = 0 To hashBytes.Length - 1
         result.Append(hashBytes(i).ToString("X2"))
      Next
      Return result.ToString
   End Function

#End Region


#Region "Public methods"


   ''' <summary>
   ''' Hash routine SHA-1, SHA-256, SHA-512 or MD5
   ''' </summary>
   ''' <param name="hashingMethod">Method to hash with: SHA1, MD5, SHA256 or SHA512</param>
   ''' <param name="inputData">String to hash</param>
   ''' <param name="outputHash">Generated hash</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks></remarks>
   Public Function GenerateHash(hashingMethod As HashType,
                                inputData As String,
                          ByRef outputHash As String) As Integer
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer = functionReturnValueError
      Dim binaryData As Byte()
      Dim hexConverter = New Library.Common.Hex

      ' Nothing and empty input are both rejected with a return of 1, and outputHash is left as
      ' the caller passed it, so an empty string never gets a digest here.
      If inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      Else
         Try
            ReDim binaryData(inputData.Length - 1)

            ' binaryData feeds only the SHA-1 and MD5 branches; the SHA-256 and SHA-512 branches
            ' encode inputData again themselves with Encoding.UTF8.
            binaryData = TextUtils.GetUtf8ByteArray(inputData)

            ' SHA-1 is tested first, then SHA-256 and SHA-512, and any other HashType value,
            ' including Md5Hash and HT_MD5, falls through to MD5.
            If hashingMethod = HashType.Sha1Hash Then
               Using sha1Provider As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
                  ' Compute hash and convert back to hexadecimal string
                  hexConverter.ConvertByteArrayToHexString(sha1Provider.ComputeHash(binaryData), outputHash)
               End Using
            Else
               If hashingMethod = HashType.SHA256 Then
                  Using sha256Managed As SHA256 = SHA256.Create()
                     Dim valueUtf8Data = Encoding.UTF8.GetBytes(inputData)
                     Dim checksumHash = sha256Managed.ComputeHash(valueUtf8Data)
                     outputHash = Zenvito.Library.Encryption.Hash.GetStringFromHash(checksumHash)
                  End Using
               ElseIf hashingMethod = HashType.SHA512 Then
                  Using sha512Managed As SHA512 = SHA512.Create()
                     Dim valueUtf8Data = Encoding.UTF8.GetBytes(inputData)
                     Dim checksumHash = sha512Managed.ComputeHash(valueUtf8Data)
                     outputHash = Zenvito.Library.Encryption.Hash.GetStringFromHash(checksumHash)
                  End Using
               Else
                  Using md5Provider = New MD5CryptoServiceProvider()
                     ' Compute hash and convert back to hexadecimal string
                     hexConverter.ConvertByteArrayToHexString(md5Provider.ComputeHash(binaryData), outputHash)
                  End Using
               End If
            End If

            ' Reached only when no exception was thrown; if hashing or conversion throws, the
            ' result stays 1.
            returnValue = functionReturnValueOK
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         End Try
      End If
      GenerateHash = returnValue
   End Function

   ''' <summary>
   ''' Hash routine SHA-1, SHA-256, SHA-512 or MD5
   ''' </summary>
   ''' <param name="hashingMethod">Method to hash with: SHA1, SHA256, SHA512 or MD5</param>
   ''' <param name="inputData">String to hash</param>
   ''' <param name="outputHash">Generated hash</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks></remarks>
   Public Function GenerateHash(hashingMethod As HashType,
                                inputData As SecureString,
                                ByRef outputHash As String) As Integer
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer = functionReturnValueError
      Dim binaryData As Byte() = Nothing
      Dim hexConverter = New Library.Common.Hex

      If inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      Else
         ' The Char array is sized from inputData.Length, so Marshal.Copy reads exactly that many
         ' UTF-16 characters from the BSTR; for example, a 5-character SecureString copies 5
         ' characters.
         Dim securePasswordLength As Integer = inputData.Length
         Dim securePasswordBytes(securePasswordLength - 1) As Char
         Dim securePasswordPointer As IntPtr = IntPtr.Zero
         Try
            ' The BSTR holds the plaintext in unmanaged memory. If this call throws, the pointer
            ' stays IntPtr.Zero, and the Finally block checks for that before freeing.
            securePasswordPointer = Marshal.SecureStringToBSTR(inputData)

            ' Copy the unmanaged memory into a managed array
            Marshal.Copy(securePasswordPointer, securePasswordBytes, 0, securePasswordLength)
            ' SHA-1 and MD5 hash the UTF-8 bytes, as the String overload does.
            binaryData = Encoding.UTF8.GetBytes(securePasswordBytes)

            If hashingMethod = HashType.Sha1Hash Then
               Using sha1Provider As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
                  ' Compute hash and convert back to hexadecimal string
                  hexConverter.ConvertByteArrayToHexString(sha1Provider.ComputeHash(binaryData), outputHash)
               End Using
            Else
               If hashingMethod = HashType.SHA256 Then
                  Using sha256Managed As SHA256 = SHA256.Create()
                     Dim valueUtf8Data = Encoding.UTF8.GetBytes(securePasswordBytes)
                     Dim checksumHash = sha256Managed.ComputeHash(valueUtf8Data)
                     ' The UTF-8 copy made for this branch is wiped as soon as the digest exists,
                     ' so the plaintext bytes are not left behind in this array.
                     Array.Clear(valueUtf8Data, 0, valueUtf8Data.Length)
                     outputHash = Zenvito.Library.Encryption.Hash.GetStringFromHash(checksumHash)
                  End Using
               ElseIf hashingMethod = HashType.SHA512 Then
                  Using sha512Managed As SHA512 = SHA512.Create()
                     Dim valueUtf8Data = Encoding.UTF8.GetBytes(securePasswordBytes)
                     Dim checksumHash = sha512Managed.ComputeHash(valueUtf8Data)
                     Array.Clear(valueUtf8Data, 0, valueUtf8Data.Length)
                     outputHash = Zenvito.Library.Encryption.Hash.GetStringFromHash(checksumHash)
                  End Using
               Else
                  Using md5Provider = New MD5CryptoServiceProvider()
                     ' Compute hash and convert back to hexadecimal string
                     hexConverter.ConvertByteArrayToHexString(md5Provider.ComputeHash(binaryData), outputHash)
                  End Using
               End If
            End If

            returnValue = functionReturnValueOK
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         Finally
            ' Runs on success and on failure alike. ZeroFreeBSTR zeroes and releases the unmanaged
            ' copy, and then the Char array and binaryData are cleared. binaryData is still
            ' Nothing if the code failed before encoding, hence the check.
            If securePasswordPointer <> IntPtr.Zero Then
               Marshal.ZeroFreeBSTR(securePasswordPointer)
            End If
            Array.Clear(securePasswordBytes, 0, securePasswordBytes.Length)
            If binaryData IsNot Nothing Then
               Array.Clear(binaryData, 0, binaryData.Length)
            End If
         End Try
      End If
      GenerateHash = returnValue
   End Function

#End Region


#Region "Public properties"

   ''' <summary>
   ''' ErrorInformation - public property providing access to the error information for this class
   ''' </summary>
   Public ReadOnly Property ErrorInformation() As ErrorInfo
      Get
         ' While _errorInfo is still Nothing, callers get a new empty ErrorInfo; otherwise they
         ' get a copy made by GetCopy rather than the stored object.
         If _errorInfo Is Nothing Then
            ErrorInformation = New ErrorInfo
         Else
            ErrorInformation = _errorInfo.GetCopy
         End If
      End Get
   End Property

#End Region

End Class
