' Wraps a packet payload for sending and unwraps a received one, according to the encryption level
' the caller passes in. BuildPacket encrypts the payload, puts a one-character packet id and a
' comma in front, and then prepends a header from TPRHeaderPkt built from the stored session.
' BreakOutPacket reads that id, decrypts the rest, and splits the result into header and payload.
' When either method fails it returns RTN_ERROR and leaves the reason in the error fields, which
' the two read-only properties expose.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption

Friend Class TPRClientEncrypt
    Private Const RTN_SUCCESS As Integer = 0
    Private Const RTN_ERROR As Integer = 1

	''' <summary>
	''' These are written by whichever method failed last. Neither method clears them at the start
	''' of a call, so after a later success they still hold the earlier failure.
	''' </summary>
	Private m_strErrorMessage As String = ""
	Private m_lErrorCode As Integer

	Private _session As PRClientSession

	Private Const FLDID_ENCRYPTTYPE As Short = 0
	Private Const FLDID_ENCRYPTPKT As Short = 1

	''' <summary>
	''' A packet id is written in front of the encrypted data and separated from it by a comma, so
	''' the receiver can pick the matching decryption.
	''' </summary>
	Private Const ENCRYPT_LEVEL1_PKTID = "3"
	Private Const ENCRYPT_LEVEL2_PKTID = "4"
    Private Const ENCRYPT_LEVEL3_PKTID = "9"
    Private Const ENCRYPT_LEVEL4_PKTID = "K"
	Private Const ENCRYPT_LEVEL5_PKTID = "S"

	Enum PRENCRYPT_ENCRYPTIONTYPES
		PRENCRYPT_TYPE_NOENCRYPTION = 0
		PRENCRYPT_TYPE_LEVEL1 = 1
		PRENCRYPT_TYPE_LEVEL2 = 2
		PRENCRYPT_TYPE_LEVEL3 = 3
		PRENCRYPT_TYPE_LEVEL4 = 4
	End Enum

	''' <summary>
	''' A Nothing session is only logged. In that case _session stays Nothing, and it is later
	''' passed to each TPRHeaderPkt this class creates.
	''' </summary>
	Sub New(ByRef session As PRClientSession)
		If session Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
		Else
			_session = session
		End If
	End Sub

	''' <summary>
	''' Returns RTN_SUCCESS (0) or RTN_ERROR (1). On success strOutPacket holds the header, then the
	''' id and comma, then the ciphertext; for NOENCRYPTION it holds only the unchanged input.
	''' strSessionKey and strIV are passed to Aes unchanged.
	''' </summary>
	Function BuildPacket(ByVal lEncryptionType As PRENCRYPT_ENCRYPTIONTYPES, _
                        ByVal strInPacket As String, _
                        ByRef strOutPacket As String, _
                        ByVal strSessionKey As String, _
                        ByVal strIV As String, _
                        Optional ByVal bResponsePkt As Boolean = False, _
                        Optional ByVal strMerchantId As String = "", _
                        Optional ByVal strClientID As String = "", _
                        Optional ByVal bActivationPublicKeyRequest As Boolean = False, _
						Optional ByVal bSmRequest As Boolean = False) As Integer
		Try
			BuildPacket = RTN_ERROR

			Dim cHeader As TPRHeaderPkt
			Dim cEncrypt As Aes
			Dim sHeader As String = ""
			Dim bBuildPktError As Boolean
			Dim sEncryptPktId As String = ""
            Dim sDecryptPacket As String = ""

			cEncrypt = New Aes
			strOutPacket = ""
			bBuildPktError = False

			' An activation public-key request at LEVEL2 or LEVEL3 is encrypted without padding.
			' Its result is then converted from a hex string to a character string, so the payload
			' carries raw characters instead of hex text.
			If bActivationPublicKeyRequest And (lEncryptionType = PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL2 Or lEncryptionType = PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL3) Then
                If cEncrypt.Encrypt(Aes.AesEncrytionType.AES_CBC_NoPad, strSessionKey, strIV, strInPacket, strOutPacket) <> 0 Then
                    m_strErrorMessage = cEncrypt.ErrorInformation.ErrorMessage
                    m_lErrorCode = 30068
                    bBuildPktError = True
                Else
                    Dim cHex As New Hex
                    cHex.ConvertHexStringToCharString(strOutPacket, sDecryptPacket)
                    strOutPacket = sDecryptPacket
                End If
			Else
				Select Case lEncryptionType
					Case PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_NOENCRYPTION
						' This is the only path that returns success without a header or an id
						' prefix, because the block below is skipped for NOENCRYPTION.
						strOutPacket = strInPacket
						BuildPacket = RTN_SUCCESS
					Case PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL1
						Dim cVisibleCharacter As New VisibleCharacter

						If cVisibleCharacter.Encrypt(strInPacket, strOutPacket) <> 0 Then
							m_strErrorMessage = cVisibleCharacter.ErrorInformation.ErrorMessage
							m_lErrorCode = 30068
							bBuildPktError = True
						End If
					Case PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL2
						If cEncrypt.Encrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, strSessionKey, strIV, strInPacket, strOutPacket) <> 0 Then
							m_strErrorMessage = cEncrypt.ErrorInformation.ErrorMessage
							m_lErrorCode = 30068
							bBuildPktError = True
						End If
					' This branch handles LEVEL3 and LEVEL4, and any other non-zero value, using
					' AES-CBC with no padding.
					Case Else
                        If cEncrypt.Encrypt(Aes.AesEncrytionType.AES_CBC_NoPad, strSessionKey, strIV, strInPacket, strOutPacket) <> 0 Then
							m_strErrorMessage = cEncrypt.ErrorInformation.ErrorMessage
							m_lErrorCode = 30068
							bBuildPktError = True
						End If
				End Select
			End If

			If lEncryptionType <> PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_NOENCRYPTION And Not bBuildPktError Then
				' Any activation request that got this far is tagged "K", whatever its level. This
				' is the id BreakOutPacket checks for to undo the hex conversion.
				If bActivationPublicKeyRequest Then
                    sEncryptPktId = ENCRYPT_LEVEL4_PKTID
				Else
					' The id depends on the level: LEVEL1 gives "3", LEVEL2 gives "4", LEVEL4
					' gives "S", and LEVEL3 or any other value gives "9".
					Select Case lEncryptionType
						Case PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL1
                            sEncryptPktId = ENCRYPT_LEVEL1_PKTID
						Case PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL2
                            sEncryptPktId = ENCRYPT_LEVEL2_PKTID
                        Case PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL4
                            sEncryptPktId = ENCRYPT_LEVEL5_PKTID
                        Case Else
                            sEncryptPktId = ENCRYPT_LEVEL3_PKTID
					End Select
				End If
				' For example, LEVEL2 ciphertext "AB12" becomes "4,AB12".
				strOutPacket = sEncryptPktId & "," & strOutPacket

				cHeader = New TPRHeaderPkt(_session)

                cHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
				' The payload length counts the id and the comma as well. For "4,AB12" it is 6.
				cHeader.lPayLoadLength = Len(strOutPacket)

                cHeader.lPacketDirection = Iif(bResponsePkt, TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE, TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST)
				cHeader.lAttempt = 1
				cHeader.lPktErrorCode = 0

				' Client and merchant ids go into the header only for activation requests; every
				' other packet sends them empty.
				If bActivationPublicKeyRequest Then
					cHeader.strClientId = strClientID
					cHeader.strMerchantId = strMerchantId
				Else
					cHeader.strClientId = ""
					cHeader.strMerchantId = ""
				End If
				If cHeader.BuildPacket(sHeader, bSmRequest) <> 0 Then
					m_strErrorMessage = cHeader.strErrorMessage
					m_lErrorCode = cHeader.lErrorCode
					bBuildPktError = True
				Else
					' The header is placed in front of the already-prefixed payload. If the header
					' build fails, the return value stays RTN_ERROR.
					strOutPacket = sHeader & strOutPacket
					BuildPacket = RTN_SUCCESS
				End If
			End If


		Catch ex As Exception
			' Any exception, for example from string handling or the crypto classes, becomes a
			' general trapped error rather than propagating to the caller.
			m_strErrorMessage = "TPRClientEncrypt.BuildPacket() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			BuildPacket = RTN_ERROR
		End Try
	End Function

	''' <summary>
	''' The id must sit at the start of strInPacket. The header is then taken from the decrypted
	''' text by CheckForCSVHeader and split into strOutHeader and strOutPayload.
	''' </summary>
	Function BreakOutPacket(ByVal lEncryptionType As PRENCRYPT_ENCRYPTIONTYPES, _
                            ByVal strInPacket As String, _
                            ByRef strOutHeader As String, _
                            ByRef strOutPayload As String, _
                            ByVal strSessionKey As String, _
                            ByVal strIV As String) As Integer
		Try
			BreakOutPacket = RTN_ERROR

			Dim cHeader As New TPRHeaderPkt(_session)
			Dim sPktParts(1) As String
			Dim cCSVRecord As New CSVRecord
			Dim cAes As New Aes
			Dim strEncryptPkt As String = ""
			Dim lPktParts As Integer
			Dim bBreakPktError As Boolean
			Dim strDecryptPkt As String = ""
			Dim sHexValue As String = ""

			bBreakPktError = False
			strEncryptPkt = ""

			If lEncryptionType <> PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_NOENCRYPTION Then
				' The packet is split at its first comma only, so commas inside the ciphertext
				' stay in part 1. For example, "4,x,y" gives "4" and "x,y".
				Dim iCommaPos As Short = InStr(strInPacket, ",")
                sPktParts(0) = Trim(Mid(strInPacket, 1, iCommaPos - 1))
                sPktParts(1) = Mid(strInPacket, iCommaPos + 1)

                ' A "K" id overrides lEncryptionType. The character data is converted back to hex
                ' and decrypted without padding, reversing the activation branch of BuildPacket.
                If sPktParts(0) = ENCRYPT_LEVEL4_PKTID Then
                    Dim cHex As New Hex
                    cHex.ConvertCharStringToHexString(sPktParts(1), sHexValue)
                    sPktParts(1) = sHexValue

                    If cAes.Decrypt(Aes.AesEncrytionType.AES_CBC_NoPad, strSessionKey, strIV, sPktParts(1), strDecryptPkt) <> RTN_SUCCESS Then
                        m_strErrorMessage = cAes.ErrorInformation.ErrorMessage
                        m_lErrorCode = 30068
                        bBreakPktError = True
                    End If
				Else
					' Without "K", the id is not checked any further, and the caller's
					' lEncryptionType alone selects the decryption mode, mirroring the choice made
					' in BuildPacket.
					If lEncryptionType = PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL1 Then
						Dim cVisibleCharacter As New VisibleCharacter

						If cVisibleCharacter.Decrypt(sPktParts(1), strDecryptPkt) <> RTN_SUCCESS Then
							m_strErrorMessage = cVisibleCharacter.ErrorInformation.ErrorMessage
							m_lErrorCode = 30068
							bBreakPktError = True
						End If
					ElseIf lEncryptionType = PRENCRYPT_ENCRYPTIONTYPES.PRENCRYPT_TYPE_LEVEL2 Then
                        If cAes.Decrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, strSessionKey, strIV, sPktParts(1), strDecryptPkt) <> RTN_SUCCESS Then
							m_strErrorMessage = cAes.ErrorInformation.ErrorMessage
							m_lErrorCode = 30068
							bBreakPktError = True
						End If
                    ElseIf cAes.Decrypt(Aes.AesEncrytionType.AES_CBC_NoPad, strSessionKey, strIV, sPktParts(1), strDecryptPkt) <> RTN_SUCCESS Then
						m_strErrorMessage = cAes.ErrorInformation.ErrorMessage
						m_lErrorCode = 30068
						bBreakPktError = True
                    End If
				End If
			Else
				' Unencrypted input is passed straight to the header split, so it must already
				' start with a CSV header.
				strDecryptPkt = strInPacket

			End If

			If Not bBreakPktError Then
				'Extract Header
				If cHeader.CheckForCSVHeader(strDecryptPkt, strOutHeader, strOutPayload, lPktParts) <> RTN_SUCCESS Then
					m_strErrorMessage = "Unable to break out header from decrypted PayRouter Packet"
					m_lErrorCode = ERRNO_PRENCRYPT_BRAKHEADER
				Else
					BreakOutPacket = RTN_SUCCESS
				End If
			End If

		Catch ex As Exception
			m_strErrorMessage = "TPRClientEncrypt.BreakOutPacket() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			BreakOutPacket = RTN_ERROR
		End Try
	End Function


	''' <summary>
	''' Returns True only when the payload starts with the "S" id followed by a comma, which is the
	''' prefix BuildPacket writes for LEVEL4. For example, "S,abc" gives True and "9,abc" gives
	''' False. An exception also yields False.
	''' </summary>
	Function IsSmartManagerEncryptedPacket(ByVal strInPayload As String) As Boolean

		Try
			IsSmartManagerEncryptedPacket = False

			If Left(strInPayload, 2) = ENCRYPT_LEVEL5_PKTID & "," Then
				IsSmartManagerEncryptedPacket = True
				Exit Function
			End If

		Catch ex As Exception
		End Try
	End Function

	ReadOnly Property strErrorMessage() As String
		Get
			strErrorMessage = m_strErrorMessage
		End Get
	End Property

	ReadOnly Property lErrorCode() As Integer
		Get
			lErrorCode = m_lErrorCode
		End Get
	End Property


End Class
