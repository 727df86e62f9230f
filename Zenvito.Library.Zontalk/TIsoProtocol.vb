Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common


''' <summary>
''' Methods return 0 on success and 1 on failure, and set strErrorMessage and lErrorCode. 1000000 is
''' an exception, 1000011 a packet timeout, 1000012 no ENQ.
''' </summary>
Public Class TIsoProtocol

    'Checksum Types
    Enum ISO_CHECKSUMTYPE
        ''' <summary>
        ''' LRC is one character; both CRC16 types are two characters, differing only in byte order.
        ''' </summary>
        ISO_CT_LRC = 0
        ISO_CT_CRC16LSBMSB = 1
        ISO_CT_CRC16MSBLSB = 2
    End Enum

    Private Enum ISO_READPACKETSTATUS
        ISO_ST_WAITFIRSTCHAR = 0    'Waiting for start char
        ISO_ST_WAITETX = 1          'Waiting for ETX
        ISO_ST_WAITCHECKSUM = 2     'Waiting for checksum after ETX
        ISO_ST_FINISHED = 3         'Reading complete
    End Enum

    Private Enum ISO_READPACKETRESPONSE
        ISO_RR_TIMEOUT = 0          'Timed out reading packet, no data read
        ISO_RR_SINGLECHAR = 1       'Timed out reading packet, char read in
        ISO_RR_PACKET = 2           'Packet read and accepted with valid checksum
        ISO_RR_BADPACKET = 3        'Bad packet read in, fatal error
        ISO_RR_BADCHECKSUM = 4
        ISO_RR_FATALERROR = 5       'Fatal error reading packet eg lSer Port Failure
    End Enum

    Dim m_strErrorMessage As String
    Dim m_lErrorCode As Integer

    'PROPERRT SETTINGS
    Dim m_oComm As Object
    Dim m_oLog As TPRClientLog
    Dim m_oCheckSum As TChecksum
    Dim m_lChecksumType As ISO_CHECKSUMTYPE
    Dim m_lEnqTimeout As Integer
    Dim m_lPacketTimeout As Integer
    Dim m_lCharTimeout As Integer
    Dim m_iFirstChar As Short
    Dim m_lPacketReadAttempts As Integer
    Dim m_lPacketSendAttempts As Integer
    Dim m_bServer As Boolean
    Dim m_bAckPackets As Boolean

    ''' <summary>
    ''' Must be called before any send or read, since the comm, log and checksum objects are set
    ''' only here. Timeouts are in seconds. Returns 0, or 1 on an exception.
    ''' </summary>
    Public Function InitialiseObject(ByRef oComm As Object, ByRef olog As TPRClientLog, lChecksumType As ISO_CHECKSUMTYPE, lEnqTimeout As Integer, lPacketTimeout As Integer, lCharTimeout As Integer, iFirstChar As Short, lPacketReadAttempts As Integer, lPacketSendAttempts As Integer, bServer As Boolean, bAckPacket As Boolean) As Integer
        'DESC: Store settings for later use during read and write
        'imports: oComm          - comms control to use
        'imports: lPacketTimeout - timeout for complete packet
        'imports: lCharTimeout   - timeout for single char

        On Error GoTo Error_Renamed

        InitialiseObject = 0

        'Set properties
        m_oComm = oComm
        m_oLog = olog
        m_oCheckSum = New TChecksum
        m_lChecksumType = lChecksumType
        m_lEnqTimeout = lEnqTimeout
        m_lPacketTimeout = lPacketTimeout
        m_lCharTimeout = lCharTimeout
        m_lPacketReadAttempts = lPacketReadAttempts
        m_lPacketSendAttempts = lPacketSendAttempts
        m_iFirstChar = iFirstChar
        m_bServer = bServer
        m_bAckPackets = bAckPacket
        Exit Function

Error_Renamed:
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        m_strErrorMessage = "TIsoProtocol.InitialiseObject() Failed - " & Err.Description
        InitialiseObject = 1


    End Function

    ''' <summary>
    ''' Reads and logs whatever is waiting, then drops it. Errors are ignored and the return is
    ''' always 0.
    ''' </summary>
    Public Function FlushBuffer() As Integer

        Dim strData As String

        strData = ""
        On Error GoTo Error_Renamed
        m_oComm.ReadData(strData)
        If strData <> "" Then
            m_oLog.Logit("Flushed Buffer: strData=" & strData, False)
        End If
        Exit Function

Error_Renamed:


    End Function

    Public Function SendPacket(ByVal strPacket As String) As Integer
        'DESC: Sends packet out to PR

        'IMPORTS: strPacket - string starting with "I", "R" or "W" to be sent out

        On Error GoTo Error_Renamed
        Dim bAckRcvd As Boolean
        Dim bNakRcvd As Boolean
        Dim datTimeOut As Double
        Dim bStopSending As Boolean
        Dim strTemp As String
        Dim strData2 As String
        Dim i As Integer

        SendPacket = 1

        'Generate checksum based on ISO type
        If Left(strPacket, 1) = "W" Then
            'Zontalk write
            strPacket = Chr(m_iFirstChar) & strPacket & m_oCheckSum.GenerateCRC16(strPacket, TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_MSBLSB)
        Else
            ' ETX is appended before the checksum is computed, so the checksum covers data plus
            ' ETX but not the start char.
            strPacket = strPacket & Convert.ToChar(ETX)
            Select Case m_lChecksumType
                Case ISO_CHECKSUMTYPE.ISO_CT_LRC
                    strPacket = Convert.ToChar(m_iFirstChar) & strPacket & m_oCheckSum.GenerateLRC(strPacket)
                Case ISO_CHECKSUMTYPE.ISO_CT_CRC16LSBMSB
                    strPacket = Convert.ToChar(m_iFirstChar) & strPacket & m_oCheckSum.GenerateCRC16(strPacket, TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_LSBMSB)
                Case Else
                    'ISO_CT_CRC16MSBLSB
                    strTemp = m_oCheckSum.GenerateCRC16(strPacket, TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_MSBLSB)
                    strPacket = Convert.ToChar(m_iFirstChar) & strPacket & m_oCheckSum.GenerateCRC16(strPacket, TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_MSBLSB)
            End Select
        End If


        'Send the packet and wait for ACK
        bStopSending = False
        bAckRcvd = False
        i = 1
        ' bStopSending is the stop flag; it is also set on write errors and timeouts. Only a
        ' NAK counts as an attempt and causes a resend.
        Do While Not bStopSending And Not bAckRcvd
            If i <= m_lPacketSendAttempts Then

                'Send the command
                If m_oComm.WriteData(strPacket) <> 0 Then
                    m_strErrorMessage = m_oComm.strErrorMessage
                    m_lErrorCode = m_oComm.lErrorCode
                    bStopSending = True
                Else
                    'Log the command
                    m_oLog.LogPacket(False, True, strPacket, m_bServer)
                    ' Without acknowledgements a successful write counts as success.
                    If Not m_bAckPackets Then
                        bAckRcvd = True
                        SendPacket = 0
                    Else
                        datTimeOut = Now.AddSeconds(m_lCharTimeout).ToOADate()
                        bNakRcvd = False
                        Do Until Now.ToOADate() > datTimeOut Or bNakRcvd Or bStopSending
                            strData2 = ""
                            If m_oComm.ReadCharacter(strData2) <> 0 Then
                                m_strErrorMessage = m_oComm.strErrorMessage
                                m_lErrorCode = m_oComm.lErrorCode
                                bStopSending = True
                            Else
                                If Len(strData2) > 0 Then
                                    m_oLog.LogPacket(False, False, strData2, m_bServer)
                                    Select Case Mid(strData2, 1, 1)
                                        Case Chr(ACK)
                                            bAckRcvd = True
                                            bStopSending = True
                                            SendPacket = 0
                                        ' With m_lPacketSendAttempts = 3, the third NAK makes i =
                                        ' 4, and the next pass stops with return 1.
                                        Case Chr(NAK)
                                            i = i + 1
                                            bNakRcvd = True
                                        ' Other characters are logged and ignored while waiting
                                        ' for ACK or NAK.
                                        Case Else
                                    End Select
                                End If
                            End If
                        Loop
                    End If
                    ' No reply within the timeout ends the send; after a NAK the outer loop sends
                    ' again.
                    If Not bAckRcvd And Not bNakRcvd And Not bStopSending Then
                        m_strErrorMessage = "Timed out reading ISO packet"
                        m_lErrorCode = ERRNO_ISOCOMMS_READTIMEOUT
                        bStopSending = True
                    End If
                End If
            Else
                m_strErrorMessage = "Timed out reading ISO packet"
                m_lErrorCode = ERRNO_ISOCOMMS_READTIMEOUT
                bStopSending = True
            End If
        Loop
        Exit Function

Error_Renamed:
        m_strErrorMessage = "TIsoProtocol.SendPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        SendPacket = 1
    End Function

    Public Function ReadArbitraryData(ByRef strData As String, ByVal lCharTimeout As Integer, Optional ByVal bReturnOnAnyChar As Boolean = True) As Integer
        'DESC: Reads characters in from the port and puts them into strData.

        On Error GoTo Error_Renamed
        Dim datTimeOut As Double
        Dim bReadError As Boolean
        Dim bComplete As Boolean

        ReadArbitraryData = 1
        strData = ""

        bComplete = False
        bReadError = False
        ' A zero timeout means a single poll with no waiting.
        If lCharTimeout = 0 Then
            If m_oComm.ReadCharacter(strData) <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
                bReadError = True
            Else
                If Len(strData) > 0 Then
                    If bReturnOnAnyChar Then
                        bComplete = True
                    Else
                        'One character read in, if ACK or NAK then return
                        If Asc(strData) = ACK Or Asc(strData) = NAK Then
                            bComplete = True
                            'If is StartChar then start reading in text string
                        ElseIf Asc(strData) = STX Then
                            ' The rest of the buffer is read into strData and the STX is put back
                            ' at its front.
                            Call m_oComm.ReadData(strData)
                            strData = Chr(STX) & strData
                            bComplete = True
                        Else
                            'Character read is not what is expected - either ACK, NAK or StartChar
                        End If
                    End If
                End If
            End If
        Else
            datTimeOut = Now.AddSeconds(lCharTimeout).ToOADate()
            Do Until bReadError Or bComplete Or Now.ToOADate() > datTimeOut
                If m_oComm.ReadCharacter(strData) <> 0 Then
                    m_strErrorMessage = m_oComm.strErrorMessage
                    m_lErrorCode = m_oComm.lErrorCode
                    bReadError = True
                Else
                    If Len(strData) > 0 Then
                        If bReturnOnAnyChar Then
                            bComplete = True
                        Else
                            If Asc(strData) = ACK Or Asc(strData) = NAK Then
                                bComplete = True
                            ElseIf Asc(strData) = STX Then
                                Call m_oComm.ReadData(strData)
                                strData = Chr(STX) & strData
                                bComplete = True

                            End If
                        End If
                    End If
                End If
                ' Keeps the Windows Forms message loop running during the busy-wait.
                System.Windows.Forms.Application.DoEvents()
            Loop
        End If

        ' bReadError is set on a comm read error. In that case the comm's error fields are
        ' kept and the return stays 1.
        If Not bReadError And Not bComplete Then
            m_strErrorMessage = "Timed out reading ISO packet"
            m_lErrorCode = ERRNO_ISOCOMMS_READTIMEOUT
            Exit Function
        End If

        If bComplete Then
            m_oLog.LogPacket(False, False, strData, m_bServer)
            ReadArbitraryData = 0
        End If


        Exit Function

Error_Renamed:
        m_strErrorMessage = "TIsoProtocol.ReadArbitraryData() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        ReadArbitraryData = 1
    End Function

    Private Sub SendAck()
        On Error GoTo Error_Renamed
        m_oComm.WriteData(Chr(ACK))
        m_oLog.LogPacket(False, True, Chr(ACK), m_bServer)
' Errors are swallowed; on success execution simply falls through the label.
Error_Renamed:
    End Sub

    Private Sub SendNak()
        On Error GoTo Error_Renamed
        m_oComm.WriteData(Chr(NAK))
        m_oLog.LogPacket(False, True, Chr(NAK), m_bServer)
Error_Renamed:
    End Sub
    Private Sub SendDleEot()
        On Error GoTo Error_Renamed
        m_oComm.WriteData(Chr(DLE) & Chr(EOT))
        m_oLog.LogPacket(False, True, Chr(DLE) & Chr(EOT), m_bServer)
Error_Renamed:
    End Sub

    Private Sub SendEnq()
        On Error GoTo Error_Renamed
        ' Unlike the other control sends, the ENQ is not logged.
        m_oComm.WriteData(Chr(ENQ))
Error_Renamed:
    End Sub

    Public Function SendArbitraryData(ByVal strData As String) As Integer


        On Error GoTo Error_Renamed

        ' A nonzero WriteData result, like an exception, returns 1 with strErrorMessage and
        ' lErrorCode set.
        SendArbitraryData = 0
        If m_oComm.WriteData(strData) <> 0 Then
            m_strErrorMessage = m_oComm.strErrorMessage
            m_lErrorCode = m_oComm.lErrorCode
            SendArbitraryData = 1
            Exit Function
        Else
            m_oLog.LogPacket(False, True, strData, m_bServer)
        End If
        Exit Function

Error_Renamed:
        m_strErrorMessage = "TIsoProtocol.SendABitraryData() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        SendArbitraryData = 1
    End Function

    Public Function WaitForEnq() As Integer
        On Error GoTo Error_Renamed
        Dim strDataString As String
        Dim datTimeOut As Double
        Dim bStopWaiting As Boolean

        ' The ENQ wait is fixed at 10 seconds and ignores m_lEnqTimeout.
        datTimeOut = Now.AddSeconds(10).ToOADate()

        'Wait for 10 seconds for ENQ
        WaitForEnq = 1
        bStopWaiting = False
        ' bStopWaiting stops the loop on success as well as on a read error. The return value already
        ' tells them apart.
        Do While Now.ToOADate() <= datTimeOut And Not bStopWaiting
            System.Windows.Forms.Application.DoEvents()
            strDataString = ""
            If m_oComm.ReadData(strDataString) <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
                bStopWaiting = True
            Else
                If Len(strDataString) > 0 Then
                    m_oLog.LogPacket(True, False, strDataString, m_bServer)
                    ' An ENQ anywhere in the chunk read counts; the other characters are only
                    ' logged.
                    If InStr(strDataString, Chr(ENQ)) > 0 Then
                        WaitForEnq = 0
                        bStopWaiting = True
                    End If
                End If
            End If
        Loop

        'Return
        If bStopWaiting Then
            Exit Function
        Else
            m_strErrorMessage = "Failed reading ENQ character"
            m_lErrorCode = ERRNO_ISOCOMMS_NOENQ
            WaitForEnq = 1
        End If
        Exit Function

Error_Renamed:
        m_strErrorMessage = "TIsoProtocol.WaitForEnq() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        WaitForEnq = 1
    End Function

    Public Function ReadPacket(ByRef strPacket As String, Optional ByVal strStartPacket As String = "") As Integer

        'DESC: Reads in iso format packet
        'with check on checksum
        'Gives up after (m_lPacketReadAttempts) if either times out or bad checksum

        'combinations of check sums are: ackpacket,lrc
        '                                ackpacket,crc16 lsbmsb
        '                                ackpacket,crc16msblsb
        '                                         ,lrc
        '                                         ,crc16lsbmsb
        '                                         ,crc16msblsb

        'Exports: Returns respones in ReadPacket or in case of error ,lErrorcode
        'STX<data>Etx<checksum> where checksum is expected on the basis of property settings and checksum type

        '   bChecksumType can be one of: ISO_CT_LRC,ISO_CT_CRC16LSBMSB,ISO_CT_CRC16MSBLSB
        '                                for checksum of LRC,CRC16 LSB MSB,CRC16 MSB LSB respectively
        '  m_bAckPackets states whether acknowledgements (ACK and NAK) are used
        '  m_lPacketReadAttempts is the maximum number of ACKS or lNAKS before fatal comms error



        On Error GoTo Error_Renamed
        Dim bComplete As Boolean
        Dim lThisTry As Integer

        ReadPacket = 1
        lThisTry = 1
        bComplete = False
        ' lThisTry never drops below 1, so this is effectively "Not bComplete". True converts to
        ' -1, and -1 And 3 = 3, which is nonzero.
        Do While Not bComplete And lThisTry

            strPacket = ""

            'Attempt to read packet
            Select Case InternalReadPacket(strPacket, strStartPacket)

                Case ISO_READPACKETRESPONSE.ISO_RR_TIMEOUT 'No response received
                    'Timed out, exit if maximum attempts reached, else attempt to read in again
                    If lThisTry <= m_lPacketReadAttempts Then
                        lThisTry = lThisTry + 1                'attempt to read again
                    Else
                        'Have timed out, exit after max number of attempts
                        m_strErrorMessage = "Timed out reading ISO packet"
                        m_lErrorCode = ERRNO_ISOCOMMS_READTIMEOUT
                        bComplete = True
                    End If

                Case ISO_READPACKETRESPONSE.ISO_RR_PACKET 'Packet received (with valid checksum if checksum required)
                    'Packet received - send ACK and exit
                    bComplete = True
                    If m_bAckPackets Then SendAck()
                    ReadPacket = 0 'ok

                ' strPacket is reset on every try and strStartPacket is dropped after a NAK, so a
                ' NAKed packet is discarded.
                Case ISO_READPACKETRESPONSE.ISO_RR_BADCHECKSUM 'Bad checksum or no checksum (with ACKPACKETS on)
                    'If packets are NOT acknowledged then return with what we have in the buffer
                    If Not m_bAckPackets Then
                        bComplete = True
                        ReadPacket = 0 'ok
                        ' Otherwise give up and throw fatal communications error
                    Else
                        If lThisTry <= m_lPacketReadAttempts Then
                            SendNak()
                            strStartPacket = ""
                            lThisTry = lThisTry + 1                'attempt to read again
                        Else
                            'Have timed out, exit after max number of attempts
                            m_strErrorMessage = "Timed out reading ISO packet"
                            m_lErrorCode = ERRNO_ISOCOMMS_READTIMEOUT
                            bComplete = True
                        End If
                    End If

                ' Error fields are left as InternalReadPacket set them, and the return stays 1.
                Case ISO_READPACKETRESPONSE.ISO_RR_FATALERROR
                    'Fatal comms error - give up
                    bComplete = True

            End Select

        Loop

        Exit Function

Error_Renamed:
        m_strErrorMessage = "TIsoProtocol.ReadPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        ReadPacket = 1

    End Function

    Private Function InternalReadPacket(ByRef strPacket As String, Optional ByVal strStartPacket As String = "") As ISO_READPACKETRESPONSE

        'DESC: Attempts to read and build string packet in strPacket
        'Reads in <first char><data>ETX<checksum> or a short form write packet,
        'where checksum is expected on the basis of m_lChecksumType (CRC16 MSB-LSB for short form)
        'Returns: ISO_RR_PACKET       if the packet is complete and its checksum is correct
        '         ISO_RR_BADCHECKSUM  if the packet is complete but its checksum is bad
        '         ISO_RR_TIMEOUT      if no complete packet was read
        '         ISO_RR_FATALERROR   on error


        'Variables
        Dim sReceivedCheckSum As String
        Dim strData As String
        Dim datExitTime As Double
        Dim bComplete As Boolean
        Dim strComputedCheckSum As String
        Dim lFirstCharPos As Integer
        Dim lETXPos As Integer
        Dim bShortFormWriteFound As Boolean
        Dim bChecksumFound As Boolean
        Dim retVal As Integer


        On Error GoTo Error_Renamed

        InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_FATALERROR
        ' strStartPacket lets a caller pass in bytes already read; they are searched together with
        ' new data.
        strPacket = strStartPacket
        strComputedCheckSum = ""

        datExitTime = Now.AddSeconds(m_lPacketTimeout).ToOADate()
        sReceivedCheckSum = ""
        bComplete = False
        bShortFormWriteFound = False
        ' Debug trace of each packet read attempt.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "InternalReadPacket 1", 0, Nothing, -1)

        Do Until bComplete Or 'EXIT when we have the complete packet or
                 Now.ToOADate() > datExitTime         'When the time is up

            'REceive data from the port
            System.Windows.Forms.Application.DoEvents()

            'Receive a character from the port
            strData = ""
            lFirstCharPos = 0
            lETXPos = 0
            bChecksumFound = False
            If m_oComm.ReadData(strData) <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
                bComplete = True
            Else

                'Place this first character in the readpacket string
                strPacket = strPacket & strData

                ' The whole accumulated buffer is searched each pass, so positions refer to the
                ' first start char and first ETX in it.
                lFirstCharPos = InStr(strPacket, Chr(m_iFirstChar))
                lETXPos = InStr(strPacket, Chr(ETX))
                ' At least one character must follow the start char before it can be tested for
                ' "W".
                If lFirstCharPos > 0 And Len(strPacket) > lFirstCharPos Then
                    'STX is present in the first position
                    If Mid(strPacket, lFirstCharPos + 1, 1) = "W" Then
                        ' Once "W" follows the start char, only the short-form test is applied for
                        ' the rest of this call. The ETX path below is skipped even if an ETX
                        ' arrives.
                        bShortFormWriteFound = True
                        retVal = ReadZontalkWritePacket(strPacket, lFirstCharPos, sReceivedCheckSum)
                        If retVal = 0 Then
                            bChecksumFound = True
                            bComplete = True
                        End If
                    End If
                End If

                If Not bChecksumFound And Not bShortFormWriteFound Then
                    If lFirstCharPos > 0 And lETXPos > 0 And lETXPos > lFirstCharPos Then
                        If m_lChecksumType = ISO_CHECKSUMTYPE.ISO_CT_LRC Then
                            ' LRC is one character after ETX; CRC16 is two. Example: STX "R01" ETX
                            ' gives lETXPos = 5, so a CRC16 packet is complete at 7 characters.
                            If Len(strPacket) > lETXPos Then
                                ' sReceivedCheckSum holds the checksum characters taken from the
                                ' received data. They are compared below with one computed here.
                                sReceivedCheckSum = Mid(strPacket, lETXPos + 1, 1)
                                bChecksumFound = True
                                bComplete = True
                            End If
                        Else
                            If Len(strPacket) > lETXPos + 1 Then
                                sReceivedCheckSum = Mid(strPacket, lETXPos + 1, 2)
                                bChecksumFound = True
                                bComplete = True
                            End If
                        End If
                    End If
                End If
            End If
        Loop

        If Len(strPacket) > 0 Then
            If bShortFormWriteFound And bComplete And bChecksumFound Then
                ' ReadZontalkWritePacket cut the start char off strPacket, so it is put back for
                ' the log.
                Me.m_oLog.LogPacket(False, False, Chr(m_iFirstChar) & strPacket, Me.m_bServer)
            Else
                m_oLog.LogPacket(False, False, strPacket, m_bServer)
            End If

        End If

        ' A comm read error also lands here as ISO_RR_TIMEOUT, with the comm error fields set, so
        ' ReadPacket retries it.
        If Not bComplete Or Not bChecksumFound Then
            InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_TIMEOUT
            Exit Function
        End If

        If Not bShortFormWriteFound Then
            'Have success, so now remove STX ETX and CHecksum from front and rear
            strPacket = Mid(strPacket, 1, lETXPos - 1)
            strPacket = Mid(strPacket, lFirstCharPos + 1)
        End If

        'Now have complete packet - check checksum and
        Select Case If(bShortFormWriteFound, ISO_CHECKSUMTYPE.ISO_CT_CRC16MSBLSB, m_lChecksumType)
            Case ISO_CHECKSUMTYPE.ISO_CT_LRC
                ' ETX is added back because the sender's checksum covers data plus ETX but not the
                ' start char. Short-form packets have no ETX.
                If sReceivedCheckSum = m_oCheckSum.GenerateLRC(strPacket & IIf(bShortFormWriteFound, "", Chr(ETX))) Then
                    InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_PACKET
                Else
                    InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_BADCHECKSUM
                End If
            Case ISO_CHECKSUMTYPE.ISO_CT_CRC16LSBMSB
                If sReceivedCheckSum = m_oCheckSum.GenerateCRC16(strPacket & IIf(bShortFormWriteFound, "", Chr(ETX)), TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_LSBMSB) Then
                    InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_PACKET
                Else
                    InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_BADCHECKSUM
                End If
            Case Else   'ISO_CT_CRC16MSBLSB
                strComputedCheckSum = m_oCheckSum.GenerateCRC16(strPacket & IIf(bShortFormWriteFound, "", Chr(ETX)), TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_MSBLSB)
                If sReceivedCheckSum = strComputedCheckSum Then
                    InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_PACKET
                Else
                    InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_BADCHECKSUM
                End If
        End Select
        Exit Function

Error_Renamed:
        m_strErrorMessage = "TIsoProtocol.InternalReadPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        InternalReadPacket = ISO_READPACKETRESPONSE.ISO_RR_FATALERROR
    End Function

    ''' <summary>
    ''' Short-form layout after the start char at p: "W", 2 length characters, 4 more header
    ''' characters, lDataLen data characters, then 2 checksum characters.
    ''' </summary>
    Private Function ReadZontalkWritePacket(ByRef strInData As Object, ByRef lFirstCharPos As Integer, ByRef strCheckSum As String) As Integer
        'DESC: returns 0 if packet matched and passed a check, or 1 if packet mismatch or bad check

        Dim lDataLen As Integer

        ReadZontalkWritePacket = 1

        strCheckSum = ""

        ' At least the header must be present before the length can be read.
        If Len(strInData) < lFirstCharPos + 7 Then
            Exit Function
        End If
        ' The 2 characters after "W" give the data length.
        lDataLen = CommandLine.ByteStringToLong(Mid(strInData, lFirstCharPos + 2, 2))

        ' The length must match exactly. With lDataLen = 4 and p = 1, the buffer must be 14
        ' characters; an extra trailing byte fails this test.
        If Len(Mid(strInData, lFirstCharPos + 7)) <> lDataLen + 3 Then
            Exit Function
        End If

        strCheckSum = Mid(strInData, lFirstCharPos + 7 + lDataLen + 1, 2)
        ' Keeps "W" through the end of the data (lDataLen + 7 characters) and drops the start char
        ' and checksum. The trimmed text returns to the caller's strPacket through ByRef.
        strInData = Mid(strInData, lFirstCharPos + 1, lDataLen + 7)
        ReadZontalkWritePacket = 0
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
    Public Property bAckPackets() As Boolean
        Get
            bAckPackets = m_bAckPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bAckPackets = Value
        End Set
    End Property
    Public Property lChecksumType() As ISO_CHECKSUMTYPE
        Get
            lChecksumType = m_lChecksumType
        End Get
        Set(ByVal Value As ISO_CHECKSUMTYPE)
            m_lChecksumType = Value
        End Set
    End Property
    Public Property lPacketReadAttempts() As Integer
        Get
            lPacketReadAttempts = m_lPacketReadAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lPacketReadAttempts = Value
        End Set
    End Property
    Public Property lPacketTimeout() As Integer
        Get
            lPacketTimeout = m_lPacketTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lPacketTimeout = Value
        End Set
    End Property
End Class
