Option Explicit On 

Imports System
Imports System.Text

Imports Zenvito.Library.Common

''' <summary>
''' This class contains functions for perfoming Visible Character encryption and decryption.
''' </summary>
Public Class VisibleCharacter

#Region " Private Members "
	''' <summary>
	''' Passed to every ApplicationLog call in this class and read back through ErrorInformation.
	''' </summary>
	Private _errorInfo As ErrorInfo
	''' <summary>
	''' Number of per-position table entries; positions are taken Mod 96, so the 97th plaintext
	''' character uses entry 0 again.
	''' </summary>
	Private Const EncryptLevel1Size As Integer = 96
	Private Const DecryptLevel1Size As Integer = 96
#End Region

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Populates the DecryptLevel1 array
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private Sub FillDecryptLevel1Array(ByRef decrypt As Integer())
		' ReDim with a bound of 96 creates indexes 0 to 96 and replaces the caller's array through
		' ByRef; only 0 to 95 are filled and lookups use Mod 96, so slot 96 stays 0 and is never
		' read.
		ReDim decrypt(DecryptLevel1Size)

		decrypt(0) = 41
		decrypt(1) = 42
		decrypt(2) = 43
		decrypt(3) = 44
		decrypt(4) = 45
		decrypt(5) = 46
		decrypt(6) = 47
		decrypt(7) = 48
		decrypt(8) = 49
		decrypt(9) = 50
		decrypt(10) = 51
		decrypt(11) = 52
		decrypt(12) = 53
		decrypt(13) = 54
		decrypt(14) = 55
		decrypt(15) = 56
		decrypt(16) = 57
		decrypt(17) = 58
		decrypt(18) = 59
		decrypt(19) = 60
		decrypt(20) = 31
		decrypt(21) = 32
		decrypt(22) = 33
		decrypt(23) = 34
		decrypt(24) = 35
		decrypt(25) = 36
		decrypt(26) = 37
		decrypt(27) = 38
		decrypt(28) = 39
		decrypt(29) = 40
		decrypt(30) = 61
		decrypt(31) = 62
		decrypt(32) = 63
		decrypt(33) = 64
		decrypt(34) = 65
		decrypt(35) = 66
		decrypt(36) = 67
		decrypt(37) = 68
		decrypt(38) = 69
		decrypt(39) = 70
		decrypt(40) = 21
		decrypt(41) = 22
		decrypt(42) = 23
		decrypt(43) = 24
		decrypt(44) = 25
		decrypt(45) = 26
		decrypt(46) = 27
		decrypt(47) = 28
		decrypt(48) = 29
		decrypt(49) = 30
		decrypt(50) = 71
		decrypt(51) = 72
		decrypt(52) = 73
		decrypt(53) = 74
		decrypt(54) = 75
		decrypt(55) = 76
		decrypt(56) = 77
		decrypt(57) = 78
		decrypt(58) = 79
		decrypt(59) = 80
		decrypt(60) = 11
		decrypt(61) = 12
		decrypt(62) = 13
		decrypt(63) = 14
		decrypt(64) = 15
		decrypt(65) = 16
		decrypt(66) = 17
		decrypt(67) = 18
		decrypt(68) = 19
		decrypt(69) = 20
		decrypt(70) = 81
		decrypt(71) = 82
		decrypt(72) = 83
		decrypt(73) = 84
		decrypt(74) = 85
		decrypt(75) = 86
		decrypt(76) = 87
		decrypt(77) = 88
		decrypt(78) = 89
		decrypt(79) = 90
		decrypt(80) = 1
		decrypt(81) = 2
		decrypt(82) = 3
		decrypt(83) = 4
		decrypt(84) = 5
		decrypt(85) = 6
		decrypt(86) = 7
		decrypt(87) = 8
		decrypt(88) = 9
		decrypt(89) = 10
		decrypt(90) = 91
		decrypt(91) = 92
		decrypt(92) = 93
		decrypt(93) = 94
		decrypt(94) = 95
		decrypt(95) = 96

	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Populates the EncryptLevel1 array
	''' </summary>
	''' -----------------------------------------------------------------------------
	Private Sub FillEncryptLevel1Array(ByRef encrypt As Integer())

		' Same sizing as the decrypt table: indexes 0 to 96 exist, 0 to 95 are filled, and Encrypt
		' only reaches 0 to 95 through Mod EncryptLevel1Size.
		ReDim encrypt(EncryptLevel1Size)

		encrypt(0) = 71
		encrypt(1) = 67
		encrypt(2) = 88
		encrypt(3) = 86
		encrypt(4) = 69
		encrypt(5) = 19
		encrypt(6) = 64
		encrypt(7) = 95
		encrypt(8) = 2
		encrypt(9) = 33
		encrypt(10) = 78
		encrypt(11) = 28
		encrypt(12) = 11
		encrypt(13) = 9
		encrypt(14) = 30
		encrypt(15) = 26
		encrypt(16) = 80
		encrypt(17) = 92
		encrypt(18) = 74
		encrypt(19) = 76
		encrypt(20) = 72
		encrypt(21) = 94
		encrypt(22) = 50
		encrypt(23) = 20
		encrypt(24) = 61
		encrypt(25) = 62
		encrypt(26) = 21
		encrypt(27) = 23
		encrypt(28) = 5
		encrypt(29) = 17
		encrypt(30) = 35
		encrypt(31) = 36
		encrypt(32) = 77
		encrypt(33) = 47
		encrypt(34) = 3
		encrypt(35) = 25
		encrypt(36) = 42
		encrypt(37) = 10
		encrypt(38) = 45
		encrypt(39) = 79
		encrypt(40) = 37
		encrypt(41) = 75
		encrypt(42) = 38
		encrypt(43) = 93
		encrypt(44) = 66
		encrypt(45) = 56
		encrypt(46) = 18
		encrypt(47) = 52
		encrypt(48) = 87
		encrypt(49) = 55
		encrypt(50) = 41
		encrypt(51) = 31
		encrypt(52) = 4
		encrypt(53) = 59
		encrypt(54) = 22
		encrypt(55) = 60
		encrypt(56) = 63
		encrypt(57) = 51
		encrypt(58) = 70
		encrypt(59) = 57
		encrypt(60) = 53
		encrypt(61) = 89
		encrypt(62) = 15
		encrypt(63) = 7
		encrypt(64) = 13
		encrypt(65) = 91
		encrypt(66) = 40
		encrypt(67) = 27
		encrypt(68) = 46
		encrypt(69) = 34
		encrypt(70) = 6
		encrypt(71) = 84
		encrypt(72) = 90
		encrypt(73) = 82
		encrypt(74) = 8
		encrypt(75) = 44
		encrypt(76) = 29
		encrypt(77) = 43
		encrypt(78) = 12
		encrypt(79) = 83
		encrypt(80) = 1
		encrypt(81) = 49
		encrypt(82) = 65
		encrypt(83) = 73
		encrypt(84) = 39
		encrypt(85) = 81
		encrypt(86) = 14
		encrypt(87) = 85
		encrypt(88) = 54
		encrypt(89) = 68
		encrypt(90) = 16
		encrypt(91) = 58
		encrypt(92) = 24
		encrypt(93) = 32
		encrypt(94) = 48
		encrypt(95) = 96

	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Encrypts the input character array passed in
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Function Encrypt(ByVal inputData As String, ByRef outputData As String) As Integer
		' Return code: 1 means failure and becomes 0 only after every character has been encoded.
		Dim state As Integer = 1
		Dim buffer(0) As Byte
		Dim encryptLevel1() As Integer

		Dim inputDataChar As Integer = 0
		Dim encInputDataChar As Integer = 0

		Dim index As Integer = 0
		Dim invalidCharacterExists As Boolean = False
		Dim encryptedString As New StringBuilder("")

		' Null or empty input is logged and returns 1 without assigning outputData.
		If inputData Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exclamation, "Null value(s) passed", 0, _errorInfo, -1)
		ElseIf inputData.Length = 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exclamation, "Zero length value(s) passed", 0, _errorInfo, -1)
		Else
			Try
				ReDim encryptLevel1(0)

				FillEncryptLevel1Array(encryptLevel1)

				' Cleared before the loop, so a failure part way through leaves "" rather than an
				' earlier value.
				outputData = ""
				While index < inputData.Length And Not invalidCharacterExists

					' Only the first byte from TextUtils.GetByteArray is checked; anything outside
					' printable ASCII 32 to 126 is rejected.
					inputDataChar = TextUtils.GetByteArray(inputData.Substring(index, 1))(0)
					' The first rejected character sets the flag, which ends the loop and keeps
					' the partial result out of outputData.
					If inputDataChar < 32 Or inputDataChar > 126 Then
						invalidCharacterExists = True
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exclamation, "input character [" & inputDataChar & "] is out of range", 0, _errorInfo, -1)
					Else
						'-------------------------------------------------------------------------------------------------
						' the input character is in range  so encrypt...
						' optimise for the range of the input character set ([32 - 126])...
						' reduce encryption set by the offset (32) of the starting character...
						' i.e...
						' original character - 32 e.g. 32 - 32 = 0, 126 - 32 = 95
						'-------------------------------------------------------------------------------------------------
						inputDataChar -= 32

						'-------------------------------------------------------------------------------------------------
						' encrypt the input character by multiplying its value by the table value for its position...
						'-------------------------------------------------------------------------------------------------
						encInputDataChar = (inputDataChar * encryptLevel1(index Mod EncryptLevel1Size)) Mod 97

						'-------------------------------------------------------------------------------------------------
						' replace the inverted commas in the encrypted string which should always be represented as ""
						'-------------------------------------------------------------------------------------------------
						Select Case encInputDataChar
							' Worked example: "A" (65) at position 0 gives 65 - 32 = 33, 33 * 71 =
							' 2343, 2343 Mod 97 = 15, which takes Case Else and appends Chr(47)
							' "/". Results range from 0 to 96, and 95 * 96 is the largest product,
							' so there is no overflow. Value 7 would map to character 39, so it is
							' written as character 41 followed by 32 instead.
							Case 7
								encryptedString.Append(Convert.ToChar(41) & Convert.ToChar(32))
							' Each of 7, 92, 9, 95 and 96 becomes character 41 plus a distinct
							' second character; 9 must be escaped too, since 9 + 32 is 41, the
							' pair's lead character.
							Case 92
								encryptedString.Append(Convert.ToChar(41) & Convert.ToChar(33))
							Case 9
								encryptedString.Append(Convert.ToChar(41) & Convert.ToChar(41))
							Case 95
								encryptedString.Append(Convert.ToChar(41) & Convert.ToChar(37))
							Case 96
								encryptedString.Append(Convert.ToChar(41) & Convert.ToChar(38))
							' 93 and 94 produce a single character exactly as Case Else does.
							Case 93
								encryptedString.Append(Convert.ToChar(encInputDataChar + 32))
							Case 94
								encryptedString.Append(Convert.ToChar(encInputDataChar + 32))
							Case Else
								encryptedString.Append(Convert.ToChar(encInputDataChar + 32))
						End Select
					End If
					' Advances once per plaintext character even when two output characters were
					' appended, so the table position tracks the plaintext position that Decrypt
					' recovers with seed.
					index += 1
				End While

				' The output is published and success is returned only if no character was
				' rejected.
				If Not invalidCharacterExists Then
					outputData = encryptedString.ToString
					state = 0
				End If
			Catch ex As Exception
				' Any exception is logged and the function returns 1, with outputData left as ""
				' if it was already cleared.
				ApplicationLog.LogException(ex, 0, _errorInfo, -1)
			End Try
		End If

		Encrypt = state

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Decrypts the input character array passed in
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Function Decrypt(ByVal inputData As String, ByRef outputData As String) As Integer
		' Same return convention as Encrypt: 0 on success, 1 on any rejection or exception.
		Dim state As Integer = 1
		Dim decryptLevel1() As Integer

		Dim inputDataChar As Integer = 0
		Dim decInputDataChar As Integer = 0

		Dim index As Integer = 0
		' Counts decoded characters starting at 1; seed - 1 selects the table entry, matching
		' Encrypt's plaintext index even after a two-character pair moves index on by 2.
		Dim seed As Integer = 1
		Dim decryptedString As New StringBuilder("")
		Dim invalidCharacterExists As Boolean = False

		If inputData Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exclamation, "Null value(s) passed", 0, _errorInfo, -1)
		ElseIf inputData.Length = 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exclamation, "Zero length value(s) passed", 0, _errorInfo, -1)
		Else
			Try
				ReDim decryptLevel1(0)

				FillDecryptLevel1Array(decryptLevel1)

				outputData = ""

				' Stops at the end of input or at the first rejected character.
				While index <= inputData.Length - 1 And Not invalidCharacterExists

					' Ciphertext must also be printable ASCII, since Encrypt only emits 32 to 126
					' once its escapes are applied.
					inputDataChar = TextUtils.GetByteArray(inputData.Substring(index, 1))(0)

					If	inputDataChar = 0 Or _
						inputDataChar < 32 Or _
						inputDataChar > 126 Then

						invalidCharacterExists = True
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exclamation, "Out of range character", 0, _errorInfo, -1)
					Else
						'-------------------------------------------------------------------------------------------------
						' The input character is in range  so decrypt it...
						' Optimise for the range of the input character set ([32 - 126])...
						' reduce encryption set by the offset (32) of the starting character...
						' i.e...
						' original character - 32 e.g. 32 - 32 = 0, 126 - 32 = 95
						'-------------------------------------------------------------------------------------------------
						inputDataChar -= 32

						decInputDataChar = (inputDataChar * decryptLevel1(index Mod DecryptLevel1Size)) Mod 97

						'-------------------------------------------------------------------------------------------------
						' Beware of the inverted commas (39)...
						'-------------------------------------------------------------------------------------------------
						If inputDataChar = 9 Then
							' Character 41 (value 9) starts a pair; the next character minus 32
							' picks the encoded value: 0 gives 7, 1 gives 92, 5 gives 95, 6 gives
							' 96, and anything else, including 41, gives 9. If character 41 is
							' last, Substring(index + 1, 1) throws and the handler returns 1.
							Select Case (System.Text.Encoding.ASCII.GetBytes(inputData.Substring(index + 1, 1)))(0) - 32
								Case 0
									inputDataChar = 7
								Case 1
									inputDataChar = 92
								Case 5
									inputDataChar = 95
								Case 6
									inputDataChar = 96
								Case Else
									inputDataChar = 9
							End Select

							' Uses the recovered encoded value with the table entry for this
							' plaintext position, not the input index.
							decInputDataChar = (inputDataChar * decryptLevel1((seed - 1) Mod DecryptLevel1Size)) Mod 97
							' Skips the pair's second character; together with the increment
							' below, index moves on by 2.
							index += 1
						Else
							' Worked example: "/" at seed 1 gives 47 - 32 = 15, 15 * 41 = 615, 615
							' Mod 97 = 33, so 33 + 32 appends "A".
							decInputDataChar = (inputDataChar * decryptLevel1((seed - 1) Mod DecryptLevel1Size)) Mod 97
						End If
						seed += 1

						index += 1
						' Adds 32 back, reversing the offset removed before the multiplication.
						decryptedString.Append(Convert.ToChar(decInputDataChar + 32))

					End If

				End While

				' The decrypted text is published only if every character was accepted.
				If Not invalidCharacterExists Then

					outputData = decryptedString.ToString
					state = 0

				End If

			Catch ex As Exception
				' Exceptions, including the one from a trailing character 41, are logged and the
				' function returns 1.
				ApplicationLog.LogException(ex, 0, _errorInfo, -1)
			End Try
		End If

		Decrypt = state

	End Function
	''' <summary>
	''' Returns a new ErrorInfo when _errorInfo is Nothing, otherwise whatever _errorInfo.GetCopy
	''' returns.
	''' </summary>
	Public ReadOnly Property ErrorInformation() As ErrorInfo
		Get
			If _errorInfo Is Nothing Then
				ErrorInformation = New ErrorInfo
			Else
				ErrorInformation = _errorInfo.GetCopy
			End If
		End Get
	End Property
End Class
