''' <summary>
''' Check digit, LRC, CRC-16 and length-header helpers for building message packets.
''' </summary>
Public Class CheckCharacters

#Region "Enumerations"

    ''' <summary>
    ''' Byte order of the two bytes returned by CalculateCRC16.
    ''' </summary>
    Public Enum Crc16Type
        Crc16_MSB_LSB = 0
        Crc16_LSB_MSB = 1
        Standard = Crc16_MSB_LSB
    End Enum

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the Luhn digit (0 to 9) to append to the right of data. Returns -1 when data is
    ''' Nothing, empty or not numeric.
    ''' </summary>
    Public Shared Function CalculateLuhnDigit(ByVal data As String) As Integer

        Dim numericArray() As Integer
        Dim checkSum As Integer = 0
        Dim digitMultiplier As Integer = 1
        Dim luhnDigit As Integer = Nothing
        Dim i As Integer = 0
        Dim length As Integer = 0

        If (data Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Null value(s) passed", 0, New ErrorInfo, -1)
            Return -1
        End If

        If (data.Length = 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Zero-length value(s) passed", 0, New ErrorInfo, -1)
            Return -1
        End If

        If (TextUtils.IsNumeric(data) = False) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               TextUtils.Concatenate("input data is not numeric (", data, ")", _
                                                     "", "", "", "", "", "", "", "", "", "", "", ""), _
                               0, New ErrorInfo, -1)
            Return -1
        End If

        length = data.Length
        ReDim numericArray(0 To length - 1)

        ' Walks from the rightmost digit. The first pass sets the multiplier to 3 - 1 = 2, and it
        ' then alternates 1, 2, 1 and so on. The rightmost data digit is doubled because the check
        ' digit will sit to its right.
        For i = length - 1 To 0 Step -1
            digitMultiplier = 3 - digitMultiplier
            numericArray(i) = TextUtils.ConvertToInt(data.Substring(i, 1)) * digitMultiplier
            ' A doubled digit is at most 18, so 1 + (n Mod 10) is the sum of its digits. For
            ' example, 7 * 2 = 14 adds 1 + 4 = 5.
            If (numericArray(i) > 9) Then
                checkSum = checkSum + 1 + (numericArray(i) Mod 10)
            Else
                checkSum = checkSum + numericArray(i)
            End If
        Next

        If (checkSum Mod 10 = 0) Then
            luhnDigit = 0
        Else
            ' Brings the total up to a multiple of 10. For "7992739871" the sum is 67, giving 10 -
            ' 7 = 3.
            luhnDigit = 10 - (checkSum Mod 10)
        End If

        Return luhnDigit
    End Function

    ''' <summary>
    '''     Calculates the LRC (CRC) characters an array of bytes.
    ''' </summary>
    ''' <param name="packet">Array for which LRC is calculated.</param>
    '''   <param name="endCharacter">End of message character (after packet) (default is 3).</param>
    ''' <returns>LRC character value.</returns>
    ''' <remarks>
    '''     Caller is responsible for converting returned value to a 
    '''     character for appending to the end of packet. The end
    '''     character (03 Hex) is considered part of the packet for
    '''     calculating the LRC character and hence should be assumed to
    '''     be the last character of the given packet.
    ''' </remarks>
    Public Shared Function CalculateLrc( _
                           ByVal packet() As Byte, _
            Optional ByVal endCharacter As Byte = &H3) As Short

        Dim lrc As Integer = 0
        Dim position As Integer = 0

        ' Grows the local array by two bytes. The byte before the end character stays zero and
        ' does not change the XOR. The caller's array keeps its size, because the parameter is
        ' ByVal and ReDim Preserve allocates a new array.
        ReDim Preserve packet(0 To packet.Length + 1)
        packet(packet.Length - 1) = endCharacter

        ' The LRC is the XOR of every byte including the end character, so it always lies in 0 to
        ' 255.
        For position = 0 To packet.Length - 1
            lrc = lrc Xor packet(position)
        Next

        Return CShort(lrc)
    End Function

    ''' <summary>
    '''     Calculates the CRC-16 characters for a given packet.
    ''' </summary>
    ''' <param name="packet">Packet for which CRC is calculated.</param>
    ''' <param name="format">CRC order.</param>
    ''' <returns>CRC 16 bytes.</returns>
    ''' <remarks>CRC is appended in the LSB/MSB order by AS2805-6 standard.</remarks>
    Public Shared Function CalculateCRC16( _
                           ByVal packet() As Byte, _
                           ByVal format As Crc16Type) As Byte()

        Dim key As Integer = 0
        Dim textByte As Integer
        Dim bitCount As Integer = 0
        Dim i As Integer = 0
        ' Starts empty, so invalid input or an exception yields a zero-length array rather than
        ' Nothing.
        Dim crc() As Byte = New Byte() {}

        ' ---- validate the input arguments
        If (packet Is Nothing) Then
            ApplicationLog.Log( _
                       ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", _
                       0, New ErrorInfo, -1)
            Return crc
        End If

        If (packet.Length = 0) Then
            ApplicationLog.Log( _
                       ApplicationLog.LogFileSeverity.LogError, "Zero length byte array passed", _
                       0, New ErrorInfo, -1)
            Return crc
        End If

        Try
            For i = 0 To packet.Length - 1
                ' Moves the byte into bits 8 to 15 so that bit 15 holds the next message bit, most
                ' significant bit first.
                textByte = packet(i) * 256 And &HFFFF
                For bitCount = 1 To 8
                    ' ---- shift the bits if MSBs match
                    If (((key Xor textByte) And &H8000) <> 0) Then
                        ' Polynomial 8005 hex (x^16 + x^15 + x^2 + 1). The key starts at 0 and
                        ' gets no final XOR.
                        key = (key * 2 Xor &H8005) And &HFFFF
                    Else
                        key = (key * 2) And &HFFFF
                    End If
                    ' Bits shifted above bit 15 are never masked off. Only bit 15 is tested, so
                    ' they have no effect, and after 8 shifts the value still fits in an Integer.
                    textByte = textByte * 2
                Next bitCount
            Next i

            ReDim crc(0 To 1)
            If (format = CheckCharacters.Crc16Type.Crc16_LSB_MSB) Then
                crc(0) = CByte(key And &HFF)
                ' The masked value is a multiple of 256, so the division is exact and the result
                ' is 0 to 255 before CByte.
                crc(1) = CByte(((key And &HFF00) / 256))
            Else
                crc(1) = CByte(key And &HFF)
                crc(0) = CByte(((key And &HFF00) / 256))
            End If

        Catch oException As Exception
            ApplicationLog.LogException(oException, _
                                        0, New ErrorInfo, -1)
        End Try

        Return crc
    End Function

    ''' <summary>
    '''     Calculates the 2-byte header for the given byte array.
    ''' </summary>
    ''' <param name="packet">the byte array for which length
    ''' is calculated.</param>
    ''' <returns>2 relevant bytes indicating length of data</returns>
    ''' <remarks>
    '''     Two length fields (L1 and L2), the value of which is equal 
    '''     to: integer division and modulus of the length of the 
    '''     data field by two hundred and fifty-six respectively
    ''' 
    '''     Integer Division: (the number of bytes in the data field modulo (2^8))
    '''     Modulus: (number of bytes in the data field modulo (2^8))'
    '''     2-byte field in the order: msb lsb
    ''' 
    '''     MSB is the most significant byte
    '''     LSB is the least significant byte
    ''' </remarks>
    Public Shared Function CalculateTwoByteHeader( _
                           ByVal packet() As Byte) As Byte()

        Dim msgHeader() As Byte = New Byte() {}

        If (packet Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Null value(s) passed", 0, New ErrorInfo, -1)
            Return msgHeader
        End If

        If (packet.Length = 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Packet length is zero", 0, New ErrorInfo, -1)
            Return msgHeader
        End If

        ReDim msgHeader(0 To 1)
        ' Big-endian length. A 300-byte packet gives {1, 44}. Above 65535 bytes the quotient
        ' exceeds 255 and CByte throws an OverflowException.
        msgHeader(0) = CByte(packet.Length \ 256)
        msgHeader(1) = CByte(packet.Length Mod 256)

        Return msgHeader
    End Function

    '''<summary>
    '''     Constructs the AS2805 packet by adding the 2-byte length of
    '''     fields (2byte header) and 2-byte CRC-16 from the given data.
    '''</summary>
    ''' <param name="packet">message content for which CRC-16 is calculated.</param>
    ''' <param name="format">indicates CRC-16 order.</param>
    ''' <returns>complete packet (2 byte header + data + CRC(2 bytes)).</returns>
    ''' <remarks>
    '''     1) constructs the packet by adding CRC-16 and 2-byte 
    '''        header to the data.
    ''' 
    ''' 2) CRC-16 is calculated as follows:
    '''    - break the input message into bytes m(1), m(2) ... m(n)
    '''      Let m(1) .. m(n) represent the sequence of n bytes in the
    '''      order they are transmitted.
    '''    - set key variable key to zero
    '''    
    ''' Format: Consider this order as length m(1)m(2)...m(n) (LSB First)
    '''    For i = 1 To n
    '''      - shift m(i) leftwise 8 times. return the value to b (make 15th bit as 
    '''        zero far the purpose of the calculation).
    '''      For j = 1 To 8
    '''        if the most significanr bits of key and b are different then {key = shift the 
    '''        bits in key leftwise once and inlude(the output of (key xor 2^15 xor 2^2 xor 2^0}.
    '''        Select the last 16 bits as key (others are ignored)
    '''        otherwise {key = shift the bits in key leftwise once.
    '''        Select the last 16 bits as key (others are ignored)}
    '''        shift the bits in b leftwise once (the most significant bit are ignored)
    '''      Next j
    '''    Next i
    ''' 
    ''' The last 16 bits of the content of key variable will beome the check characters
    '''</remarks>
    Public Shared Function Construct2BHPacketWithCrc16 _
                    (ByVal packet As String, ByVal format As Crc16Type) As Byte()

        ' Any failure below returns this empty array.
        Dim messagePacket() As Byte = New Byte() {}
        Dim parameters() As Byte
        Dim crc16() As Byte
        Dim msgHeader() As Byte

        If (packet Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Nul value(s) passed", 0, New ErrorInfo, -1)
            Return messagePacket
        End If

        ' This checks characters. The header and CRC are computed over UTF-8 bytes, and a
        ' non-ASCII character takes more than one byte.
        If (packet.Length = 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Sero length packet passed", 0, New ErrorInfo, -1)
            Return messagePacket
        End If

        ' ---- convert to byte array
        parameters = System.Text.Encoding.UTF8.GetBytes(packet)

        ' ---- calculate the CRC 16
        crc16 = CalculateCRC16(parameters, format)
        ' CalculateCRC16 signals failure with an empty array, so the length test is the check that
        ' catches it.
        If (crc16 Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "crc byte array is nothing", 0, New ErrorInfo, -1)
            Return messagePacket

        ElseIf (crc16.Length <> 2) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "crc byte array is not 2 bytes in length", _
                               0, New ErrorInfo, -1)
            Return messagePacket
        End If

        ' ---- calculate the 2-byte header
        msgHeader = CalculateTwoByteHeader(parameters)
        If (msgHeader Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Two byte header array is nothing", 0, _
                               New ErrorInfo, -1)
            Return messagePacket

        ElseIf (msgHeader.Length <> 2) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Two byte header array is not 2 bytes in length", _
                               0, New ErrorInfo, -1)
            Return messagePacket
        End If

        ' ---- populate the message packet
        ReDim messagePacket(0 To parameters.Length + 2 + 1)

        ' ---- append the message and crc16 to the packet
        msgHeader.CopyTo(messagePacket, 0)
        ' Layout: header at offsets 0 and 1, data from offset 2, CRC right after the data. A
        ' 5-byte message gives a 9-byte packet with the CRC at offsets 7 and 8. The CRC covers the
        ' data only, not the header.
        parameters.CopyTo(messagePacket, 2)
        crc16.CopyTo(messagePacket, parameters.Length + 2)
        Return messagePacket
    End Function

#End Region

End Class
