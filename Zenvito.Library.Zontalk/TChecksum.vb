' Computes packet check values. GenerateLRC XORs every character code into one character.
' GenerateCRC16 runs a bit-by-bit CRC-16 with generator &H8005 and start value 0, and returns its
' two bytes as characters in the chosen byte order. On an error, GenerateLRC returns "", and
' GenerateCRC16 logs the exception and returns "".
Imports Zenvito.Library.Common

Public Class TChecksum

#Region "Member Declarations"

  Public Enum CHECKSUM_CRC16_BYTEORDERING As Integer
    CRC16_BO_MSBLSB
    CRC16_BO_LSBMSB
  End Enum

  Private Const CRC_GENERATOR As Integer = &H8005

#End Region

#Region "Public Methods"
  Public Function GenerateLRC(ByVal strPacket As String) As String
    '-----------------------------------------------------
    'Purpose : Calculate the LRC Checksum value for given packet
    'Inputs  : Buffer
    '          Buffer Length
    'Outputs : Checksum value
    '-----------------------------------------------------
    Dim nPos As Integer
    Dim nCount As Short
    Dim chrCheckSumString As CheckCharacters

    Const FUNCTION_NAME As String = "CChecksum::GenerateLRC"

    On Error GoTo ErrorHandler

    chrCheckSumString = New CheckCharacters
    GenerateLRC = ""

    ' For example, "AB" gives &H41 Xor &H42 = &H03, and an empty packet gives the character with
    ' code 0.
    nCount = 0
    For nPos = 1 To Len(strPacket)
      nCount = CShort(nCount Xor GetAsciiCode(Mid(strPacket, nPos, 1)))
    Next

    GenerateLRC = Convert.ToChar(nCount)
    Exit Function

  ErrorHandler:
    GenerateLRC = ""
    Exit Function
  End Function

  Public Function GenerateCRC16(ByVal strPacket As String, ByVal lFormat As CHECKSUM_CRC16_BYTEORDERING) As String
    '-----------------------------------------------------
    'Purpose : Calculate the CRC16 Checksum value for given packet
    'Inputs  : Buffer
    '          Buffer Length
    'Outputs : Checksum value
    '-----------------------------------------------------
    Dim lPos As Integer
    Dim lCount As Integer
    Dim lCrc As Integer
    Dim lData As Integer
    Dim lJ As Integer

    Const FUNCTION_NAME As String = "CChecksum::GenerateCRC16"

    lCrc = 0
    GenerateCRC16 = ""

    Try
      For lPos = 1 To Len(strPacket)
        ' The character code is moved into the top byte, so bit 15 of lCrc Xor lCount pairs each
        ' data bit, most significant first, with the CRC's top bit.
        lCount = GetAsciiCode(Mid(strPacket, lPos, 1)) * 256
        lCount = lCount And &HFFFF

        For lJ = 1 To 8
          If (((lCrc Xor lCount) And &H8000) <> 0) Then
            lCrc = (lCrc * 2) Xor CRC_GENERATOR
            ' Masking after each shift keeps lCrc within 16 bits.
            lCrc = lCrc And &HFFFF
          Else
            lCrc = lCrc * 2
            lCrc = lCrc And &HFFFF
          End If
          lCount = lCount * 2
        Next
      Next

      ' LSBMSB puts the low byte first. For example, a CRC of &H1234 gives &H34 then &H12, while
      ' MSBLSB gives &H12 then &H34.
      If lFormat = CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_LSBMSB Then
        GenerateCRC16 = ConvertAsciiCodeToCharacter(CByte(CShort(lCrc And &HFF))) & _
        ConvertAsciiCodeToCharacter(CByte(CShort((lCrc And &HFF00) / 256)))
      Else
        GenerateCRC16 = ConvertAsciiCodeToCharacter(CByte(CShort((lCrc And &HFF00) / 256))) & _
                        ConvertAsciiCodeToCharacter(CByte(CShort(lCrc And &HFF)))
      End If

    Catch ex As Exception
      ' The result stays "" from the assignment before the Try.
      LogException(ex, 0, New ErrorInfo, -1)
    End Try
  End Function

#End Region
End Class
