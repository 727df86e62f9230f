' Loads and saves an encryption-key record kept as prkeyfile.xml in a caller-given folder,
' serialising it with XmlSerializer through the PRKeyFile type. ReadConfiguration deserialises the
' file, trims and converts its text values into the key, expiry date, index and size fields, and
' validates them. UpdateConfiguration writes the current field values back, deriving the key size
' from the key length. Both refuse to act when the file is absent, so the file must exist before
' either is called. Failures are reported as FAILURE (1) together with strErrorMessage and
' lErrorCode.
Imports Zenvito.Library.Common
Imports System.IO
Imports System.Xml.Serialization

Friend Class TPrEncryptionKeyFile
    Private Const SUCCESS As Integer = 0
    Private Const FAILURE As Integer = 1

    ''' <summary>
    ''' Appended to the folder returned by FileSystem.ParsePath to form the full file path in both
    ''' methods.
    ''' </summary>
    Private Const KEYFILE_NAME As String = "prkeyfile.xml"

    'Error handling variables
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    Private m_strKey As String = ""
    Private m_dtKeyExpiryDate As Date
    Private m_lKeySize As Integer
    Private m_lKeyIndex As Integer

    Public Property strKey() As String
        Get
            strKey = m_strKey
        End Get
        Set(ByVal Value As String)
            m_strKey = Value
        End Set
    End Property

    Public Property dtKeyExpiryDate() As Date
        Get
            dtKeyExpiryDate = m_dtKeyExpiryDate
        End Get
        Set(ByVal Value As Date)
            m_dtKeyExpiryDate = Value
        End Set
    End Property

    Public Property lKeyIndex() As Integer
        Get
            lKeyIndex = m_lKeyIndex
        End Get
        Set(ByVal Value As Integer)
            m_lKeyIndex = Value
        End Set
    End Property

    Public Property lKeySize() As Integer
        Get
            lKeySize = m_lKeySize
        End Get
        Set(ByVal Value As Integer)
            m_lKeySize = Value
        End Set
    End Property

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

    '-----------------------------------------
    Public Function ReadConfiguration(strKeyFileLocation As String) As Integer

        Dim oXmlSerializer As New XmlSerializer(GetType(PRKeyFile))
        Dim oFileReader As TextReader = Nothing
        Dim oKeyData As New PRKeyFile

        Try
            Dim oFsLib As New FileSystem

            ReadConfiguration = FAILURE

            ' A missing file is an error here, and nothing is created.
            If Not oFsLib.DoesFileExist(FileSystem.ParsePath(strKeyFileLocation, FileSystem.OS.Windows) + KEYFILE_NAME) Then
                m_strErrorMessage = "Encryption key file not found."
                m_lErrorCode = ERRNO_ENCRYPTKEYFILE_FILENOTFOUND
                Exit Function
            End If

            ' Sentinel values in case parsing fails. On a validation failure the key, index and
            ' size still take the parsed values below, and only the expiry date stays at
            ' 1970-01-01.
            m_strKey = ""
            m_dtKeyExpiryDate = DateSerial(1970, 1, 1)
            m_lKeySize = -1
            m_lKeyIndex = -1

            oFileReader = File.OpenText(FileSystem.ParsePath(strKeyFileLocation, FileSystem.OS.Windows) + KEYFILE_NAME)
            ' Deserialize returns Object, which is assigned to PRKeyFile through implicit
            ' conversion.
            oKeyData = oXmlSerializer.Deserialize(oFileReader)

            Dim strExpDate As String

            m_strKey = Trim(oKeyData.RsaKey)
            strExpDate = Trim(oKeyData.RsaKeyExpiryDate)
            m_lKeyIndex = TextUtils.ConvertToInt(Trim(oKeyData.RsaKeyIndex))
            m_lKeySize = TextUtils.ConvertToInt(Trim(oKeyData.RsaKeySize))

            ' The first failing check wins and the function stays FAILURE. The key size is parsed
            ' but never validated.
            If Len(m_strKey) = 0 Then
                m_strErrorMessage = "Zero length encryption key."
                m_lErrorCode = ERRNO_ENCRYPTKEYFILE_ZEROLENGTHKEY

            ElseIf m_lKeyIndex < 0 Then
                m_strErrorMessage = "Invalid encryption key index."
                m_lErrorCode = ERRNO_ENCRYPTKEYFILE_INVALIDKEYINDEX

            ElseIf ((Not Len(strExpDate) = 8) Or (Not IsNumeric(strExpDate))) Then
                m_strErrorMessage = "Invaliid encryption expiry date."
                m_lErrorCode = ERRNO_ENCRYPTKEYFILE_INVALIDEXPDATE

            Else
                ' DateSerial normalises out-of-range parts, so a month of 13 rolls into January of
                ' the next year instead of failing.
                m_dtKeyExpiryDate = DateSerial(TextUtils.ConvertToInt(Mid(strExpDate, 1, 4)), TextUtils.ConvertToInt(Mid(strExpDate, 5, 2)), _
                                               TextUtils.ConvertToInt(Mid(strExpDate, 7, 2)))
                ReadConfiguration = SUCCESS
            End If

            ' Reached on both success and validation failure, so the file is released on every
            ' path that does not throw.
            oFileReader.Close()
            oFileReader = Nothing
            oXmlSerializer = Nothing

        Catch ex As Exception
            ' Closes the reader if the exception came after it was opened.
            If oFileReader IsNot Nothing Then oFileReader.Close()
            m_strErrorMessage = "TPrEncryptionKeyFile.ReadConfiguration() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ReadConfiguration = FAILURE
        End Try
    End Function

    '-----------------------------------------
    Public Function UpdateConfiguration(ByVal strKeyFileLocation As String) As Integer

        Dim oXmlSerializer As New XmlSerializer(GetType(PRKeyFile))
        Dim oFileWriter As TextWriter
        Dim oKeyData As New PRKeyFile

        Try
            Dim oFsLib As New FileSystem

            UpdateConfiguration = FAILURE

            If Not oFsLib.DoesFileExist(FileSystem.ParsePath(strKeyFileLocation, FileSystem.OS.Windows) + KEYFILE_NAME) Then
                m_strErrorMessage = "Encryption key file not found."
                m_lErrorCode = ERRNO_ENCRYPTKEYFILE_FILENOTFOUND
                Exit Function
            End If

            oKeyData.RsaKey = m_strKey
            ' Written in the same yyyyMMdd form that ReadConfiguration parses.
            oKeyData.RsaKeyExpiryDate = Format(m_dtKeyExpiryDate, "yyyyMMdd")
            oKeyData.RsaKeyIndex = m_lKeyIndex

            ' The size is derived from the key text length, not taken from m_lKeySize. A key of
            ' exactly 276 characters is stored as 1024, and any other length as 2048.
            If m_strKey.Length = 276 Then
                oKeyData.RsaKeySize = 1024
            Else
                oKeyData.RsaKeySize = 2048
            End If

            ' File.CreateText overwrites the existing file, replacing its whole contents with the
            ' serialised record.
            oFileWriter = File.CreateText(FileSystem.ParsePath(strKeyFileLocation, FileSystem.OS.Windows) + KEYFILE_NAME)

            oXmlSerializer.Serialize(oFileWriter, oKeyData)
            oFileWriter.Close()
            oFileWriter = Nothing
            oXmlSerializer = Nothing

            UpdateConfiguration = SUCCESS
            Exit Function

        Catch ex As Exception
            ' Serialisation or file errors are reported with the trapped-error code and FAILURE.
            m_strErrorMessage = "TPrEncryptionKeyFile.UpdateConfiguration() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            UpdateConfiguration = FAILURE
        End Try
    End Function
End Class
