Imports Zenvito.Library.Common

''' <summary>
''' RSA encryption and decryption class
''' </summary>
''' <remarks></remarks>
Public Class Rsa

#Region "Private data members"

   Private _errorInfo As ErrorInfo

#End Region


#Region "Public methods"

   ''' <summary>
   ''' Encrypts a string using RSA
   ''' </summary>
   ''' <param name="rsaKey">RSA public key to use for encryption</param>
   ''' <param name="inputData">Data to encrypt</param>
   ''' <param name="outputData">Encrypted output string</param>
   ''' <returns>0 Success, 1 Error</returns>
   ''' <remarks>
   ''' This function only returns a 0 value if the encryption is successful
   ''' </remarks>
   Public Function Encrypt(rsaKey As String,
                           inputData As String,
                           ByRef outputData As String) As Integer
      ' Returns 1 on null or empty arguments, on an exception, or when CryptAPI returns an empty
      ' string.
      Const functionReturnValueError = 1
      Const functionReturnValueOK = 0
      Dim returnValue As Integer

      returnValue = functionReturnValueError

      If rsaKey Is Nothing Or inputData Is Nothing Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      ElseIf rsaKey.Length = 0 Or inputData.Length = 0 Then
         ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo)
      Else
         Try
            ' Cleared first so a throwing call leaves an empty string in outputData.
            outputData = ""
            outputData = CryptAPI.Rsa.RsaEncrypt(rsaKey, inputData)
            If outputData.Length > 0 Then
               returnValue = functionReturnValueOK
            End If
         Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
         End Try
      End If

      Encrypt = returnValue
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
