Option Explicit On
Imports Zenvito.Library.Common

''' <summary>
''' Derives a four-digit PIN from the last five digits of a transaction's card number and stores it
''' in the transaction's strPin. GetPin picks the algorithm and delegates to GetGarvotixPin. That
''' method does table lookups, sums and XORs, then reshapes the result into four decimal digits.
''' Both methods return 0 on success and 1 on failure, with the reason kept in strErrorMessage and
''' lErrorCode.
''' </summary>
Friend Class TPrFuelPin


  ''' <summary>
  ''' Both members share one value, so either one selects the Garvotix path in GetPin.
  ''' </summary>
  Enum PRPIN_ALGORITHM
    PRPIN_AL_GARVOTIX
    PRPIN_AL_MAXOL = PRPIN_AL_GARVOTIX
  End Enum

  Private m_strErrorMessage As String

  Private m_lErrorCode As Integer

  '----------------------------- constructor -----------------------------------
  Public Sub New()
    m_strErrorMessage = ""
  End Sub

  ''' <summary>
  ''' An algorithm value not equal to PRPIN_AL_GARVOTIX returns 0 without touching oTxInfo.strPin.
  ''' </summary>
  Public Function GetPin(ByRef oTxInfo As PRClientTransInfo, lAlgorithm As PRPIN_ALGORITHM) As Integer

    Try
      GetPin = 1  ' Assume fail

      If lAlgorithm = PRPIN_ALGORITHM.PRPIN_AL_GARVOTIX Then
        GetPin = GetGarvotixPin(oTxInfo)
      Else
        GetPin = 0
      End If

    Catch excError As Exception
      m_strErrorMessage = "TPRFuelPin.GetPin() Failed - " & excError.Message
      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
      GetPin = 1
    End Try

  End Function

  ''' <summary>
  ''' Reads only the last five characters of strPan. A digit value outside 0 to 9 throws when
  ''' indexing the ten-entry tables. A card number shorter than five characters gives Mid a start
  ''' below 1, which also throws. Either exception is caught and gives 1 with strPin unchanged.
  ''' </summary>
  Private Function GetGarvotixPin(ByRef oTxInfo As PRClientTransInfo) As Integer
    Try
      Dim oHex As New Hex
      Dim bTable1(9) As Byte
      Dim bTable2(9) As Byte
      Dim bBinaryPan(4) As Byte
      Dim bAddArray(11) As Byte
      Dim bReturn(4) As Byte
      Dim bEncryption(3) As Byte
      Dim lLen As Integer
      Dim strReturn As String = ""
      Dim lPin As Integer


      GetGarvotixPin = 1
      'Set up the static arrays
      bTable1(0) = 6
      bTable1(1) = 2
      bTable1(2) = 9
      bTable1(3) = 4
      bTable1(4) = 0
      bTable1(5) = 3
      bTable1(6) = 13
      bTable1(7) = 1
      bTable1(8) = 8
      bTable1(9) = 12

      bTable2(0) = 12
      bTable2(1) = 11
      bTable2(2) = 13
      bTable2(3) = 10
      bTable2(4) = 6
      bTable2(5) = 0
      bTable2(6) = 2
      bTable2(7) = 1
      bTable2(8) = 7
      bTable2(9) = 15

      'Get the 5 PVN digits from last 5 digits of the card num
      lLen = CInt(Len(oTxInfo.strPan))

      bBinaryPan(0) = CByte(TextUtils.ConvertToInt(Mid(oTxInfo.strPan, lLen - 4, 1)))
      bBinaryPan(1) = CByte(TextUtils.ConvertToInt(Mid(oTxInfo.strPan, lLen - 3, 1)))
      bBinaryPan(2) = CByte(TextUtils.ConvertToInt(Mid(oTxInfo.strPan, lLen - 2, 1)))
      bBinaryPan(3) = CByte(TextUtils.ConvertToInt(Mid(oTxInfo.strPan, lLen - 1, 1)))
      bBinaryPan(4) = CByte(TextUtils.ConvertToInt(Mid(oTxInfo.strPan, lLen - 0, 1)))

      ' Look up each digit, alternating between table 1 and table 2
      bReturn(0) = bTable1(bBinaryPan(0))
      bReturn(1) = bTable2(bBinaryPan(1))
      bReturn(2) = bTable1(bBinaryPan(2))
      bReturn(3) = bTable2(bBinaryPan(3))
      bReturn(4) = bTable1(bBinaryPan(4))

      ' Add pairs of digits together, and use only low-order 4 bits
      bAddArray(0) = CByte((bReturn(3) + bReturn(4)) And &HF)
      bAddArray(1) = CByte((bReturn(0) + bReturn(2)) And &HF)
      bAddArray(2) = CByte((bReturn(1) + bReturn(4)) And &HF)
      bAddArray(3) = CByte((bReturn(2) + bReturn(3)) And &HF)
      bAddArray(4) = CByte((bReturn(0) + bReturn(4)) And &HF)
      bAddArray(5) = CByte((bReturn(1) + bReturn(2)) And &HF)
      bAddArray(6) = CByte((bReturn(0) + bReturn(1)) And &HF)
      bAddArray(7) = CByte((bReturn(1) + bReturn(3)) And &HF)
      bAddArray(8) = CByte((bReturn(2) + bReturn(4)) And &HF)
      bAddArray(9) = CByte(((bReturn(0) + bReturn(1)) + bReturn(2)) And &HF)
      bAddArray(10) = CByte(((bReturn(2) + bReturn(3)) + bReturn(4)) And &HF)
      bAddArray(11) = CByte((bReturn(0) + bReturn(3)) And &HF)

      ' XOR the sums in groups of three to form 4 encryption digits
      bEncryption(0) = CByte((bAddArray(0) Xor bAddArray(1) Xor bAddArray(2)) And 3)
      bEncryption(1) = bAddArray(3) Xor bAddArray(4) Xor bAddArray(5)
      bEncryption(2) = bAddArray(6) Xor bAddArray(7) Xor bAddArray(8)
      bEncryption(3) = bAddArray(9) Xor bAddArray(10) Xor bAddArray(11)

      oHex.ConvertByteArrayToHexString(bEncryption, strReturn, True)

      ' The string is read as hexadecimal and rewritten in decimal, so hex digits A to F raise the
      ' value and can give five decimal digits.
      lPin = CInt("&h" & strReturn)  'convert this from hex
      strReturn = CStr(lPin)

      ' For example, 12345 becomes 4523, dropping the first digit.
      If lPin > 9999 Or Len(strReturn) > 4 Then

        'we have more than 4 digits, or one of the digits is > 9
        'in this case take the 4th ,5th,2nd, 3rd digits
        strReturn = Mid(strReturn, 4, 1) & Mid(strReturn, 5, 1) & Mid(strReturn, 2, 1) & Mid(strReturn, 3, 1)

      Else
        ' Pads to four digits and then swaps the two pairs; for example, 123 becomes 0123 and then
        ' 2301.
        Select Case Len(strReturn)

          Case 3 : strReturn = "0" & strReturn
          Case 2 : strReturn = "00" & strReturn
          Case 1 : strReturn = "000" & strReturn

        End Select

        strReturn = Mid(strReturn, 3, 1) & Mid(strReturn, 4, 1) & Mid(strReturn, 1, 1) & Mid(strReturn, 2, 1)

      End If

      ' Written only on success; after any exception strPin keeps its previous value.
      oTxInfo.strPin = strReturn

      GetGarvotixPin = 0 ' Now a success
    Catch excError As Exception
      m_strErrorMessage = "TPrFuelPin.ValidateGarvotixPin() Failed - " & excError.Message
      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
      GetGarvotixPin = 1

    End Try

  End Function

  Public ReadOnly Property strErrorMessage() As String
    Get
      strErrorMessage = m_strErrorMessage
    End Get
  End Property

  Public ReadOnly Property lErrorCode() As Integer
    Get
      lErrorCode = m_lErrorCode
    End Get
  End Property

End Class
