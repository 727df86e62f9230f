' Loads error-handling rules from FilterError.xml in a configuration folder and answers lookups on
' error codes: whether a code is a general server error, whether it is retryable, and which
' alternate message replaces it. ReadConfiguration must run first; before that the code lists are
' empty, so the lookups return False or "". Each lookup divides the code by 100 before matching,
' so the file lists the hundreds part of raw codes. Server and retry lists are kept as raw text
' and matched by searching for the code wrapped in square brackets.
Imports Zenvito.Library.Common
Imports System.Xml

Friend Class TFilterErrors

    'Processing
    Private m_strErrorMessage As String = ""

    'Alternate Error Messages
    Private Structure ALTERNATEERRORMESSAGES
        ''' <summary>
        ''' Holds the code after division by 100, matching how GetAlternateErrorMessage compares it.
        ''' </summary>
        Dim lErrorCode As Long
        Dim strErrorMessage As String
    End Structure
    ''' <summary>
    ''' Grown one entry at a time and Nothing until the first entry, so loops go by
    ''' m_lNoAlternateErrorMsgs rather than the array bounds.
    ''' </summary>
    Private m_stAlternateErrorMsgs() As ALTERNATEERRORMESSAGES
    Private m_lNoAlternateErrorMsgs As Long

    Private Const FILTERERROR_FILE As String = "FilterError.xml"
    Private Const FE_SECTION_ALTERNATE As String = "ALTERNATEMESSAGES"
    Private Const FE_SECTION_SERVER As String = "SERVERERRORS"
    Private Const FE_SECTION_RETRYERRORS As String = "RETRYERRORS"
    Private Const FE_ITEM_ERRORCODES As String = "ErrorCodes"
    Private Const FE_ITEM_RETRYDECLINEDLOGIN As String = "RetryDeclinedLogin"
    Private Const FE_ITEM_LOGINONRETRY As String = "LoginOnRetry"

    'Server Errors
    Private m_strGeneralServerErrorCodes As String = ""

    'Retry errors
    Private m_strRetryErrorCodes As String = ""
    Private m_bRetryDeclinedLogin As Boolean
    Private m_bLoginOnRetry As Boolean

    ''' <summary>
    ''' Returns 0 on success and also when the file does not exist. The alternate message count is
    ''' reset before that check, so a missing file drops earlier messages while server and retry
    ''' settings keep their old values.
    ''' </summary>
    Public Function ReadConfiguration(ByVal strConfigFilePath As String) As Long

        Try
            Dim fsys As New FileSystem
            Dim xmlFilterErrorDoc As New XmlDocument With {.XmlResolver = Nothing}

            Dim strErrorCheckFilePath As String = ""
            Dim scnt As Long
            Dim xmlAlternateMsgList As XmlNodeList
            Dim xmlErrorList As XmlNodeList
            Dim xmlErrorRetry As XmlNodeList
            Dim strAlternateMsg As String = ""
            Dim lSeparatorPos As Long

            'Instantiate initial values ===================================================
            ReadConfiguration = 1
            m_lNoAlternateErrorMsgs = 0

            'Open XML File
            Dim settings As New XmlReaderSettings()
            ' With DTDs prohibited and no resolver, loading fails rather than fetching any DTD or
            ' external entity.
            settings.DtdProcessing = DtdProcessing.Prohibit
            settings.XmlResolver = Nothing
            strErrorCheckFilePath = FileSystem.ParsePath(strConfigFilePath, FileSystem.OS.Windows) & FILTERERROR_FILE
            If fsys.DoesFileExist(strErrorCheckFilePath) = False Then
                ReadConfiguration = 0
                Exit Function
            End If
            ' Using closes the reader after the load, including when Load throws.
            Using reader As XmlReader = XmlReader.Create(strErrorCheckFilePath, settings)
                xmlFilterErrorDoc.Load(reader)
            End Using

            'Populate Array
            'Alternate Messages ===========================================================
            xmlAlternateMsgList = xmlFilterErrorDoc.GetElementsByTagName(FE_SECTION_ALTERNATE)
            ' Only the first ALTERNATEMESSAGES element is read. Each child's text is
            ' "code=message": " 12 = Card declined " trims to "12 = Card declined", with '=' at
            ' position 4, so the code is 12 and the message is "Card declined". Entries with no
            ' code before '=' are skipped.
            If xmlAlternateMsgList.Count > 0 Then
                For scnt = 0 To xmlAlternateMsgList(0).ChildNodes.Count - 1
                    strAlternateMsg = VB6Wrapper.Trim(xmlAlternateMsgList(0).ChildNodes(scnt).InnerText)
                    lSeparatorPos = VB6Wrapper.Instr(strAlternateMsg, "=")
                    If lSeparatorPos > 1 Then
                        ReDim Preserve m_stAlternateErrorMsgs(m_lNoAlternateErrorMsgs)
                        m_stAlternateErrorMsgs(m_lNoAlternateErrorMsgs).lErrorCode = TextUtils.ConvertToInt(VB6Wrapper.Trim(VB6Wrapper.Mid(strAlternateMsg, 1, lSeparatorPos - 1)))
                        m_stAlternateErrorMsgs(m_lNoAlternateErrorMsgs).strErrorMessage = VB6Wrapper.Trim(VB6Wrapper.Mid(strAlternateMsg, lSeparatorPos + 1, -1))
                        m_lNoAlternateErrorMsgs = m_lNoAlternateErrorMsgs + 1
                    End If
                Next
            End If

            'General Server Errors ========================================================
            xmlErrorList = xmlFilterErrorDoc.GetElementsByTagName(FE_SECTION_SERVER)
            ' Only the first child's text of the first SERVERERRORS element is kept. It must list
            ' each code in brackets, for example [12][34], to match the lookup.
            If xmlErrorList.Count > 0 Then
                m_strGeneralServerErrorCodes = VB6Wrapper.Trim(xmlErrorList(0).ChildNodes(0).InnerText)
            End If

            'Retry Error Codes ==========================================================
            xmlErrorRetry = xmlFilterErrorDoc.GetElementsByTagName(FE_SECTION_RETRYERRORS)
            If xmlErrorRetry.Count > 0 Then
                For scnt = 0 To xmlErrorRetry(0).ChildNodes.Count - 1
                    ' Child names are matched ignoring case and surrounding spaces, and unknown
                    ' names are ignored. A flag is True only when its text is "true" in any case;
                    ' any other text sets it False.
                    Select Case VB6Wrapper.Trim(VB6Wrapper.UCase(xmlErrorRetry(0).ChildNodes.Item(scnt).Name))
                        Case FE_ITEM_ERRORCODES.ToUpper
                            m_strRetryErrorCodes = VB6Wrapper.Trim(xmlErrorRetry(0).ChildNodes(scnt).InnerText)
                        Case FE_ITEM_RETRYDECLINEDLOGIN.ToUpper
                            If VB6Wrapper.Trim(xmlErrorRetry(0).ChildNodes(scnt).InnerText).ToUpper = "TRUE" Then
                                m_bRetryDeclinedLogin = True
                            Else
                                m_bRetryDeclinedLogin = False
                            End If
                        Case FE_ITEM_LOGINONRETRY.ToUpper
                            If VB6Wrapper.Trim(xmlErrorRetry(0).ChildNodes(scnt).InnerText).ToUpper = "TRUE" Then
                                m_bLoginOnRetry = True
                            Else
                                m_bLoginOnRetry = False
                            End If
                    End Select
                Next
            End If

            ReadConfiguration = 0
        Catch ex As Exception
            ' On any exception the function returns 1, and entries loaded before the failure stay
            ' in place.
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

    End Function

    Public Function IsGeneralServerErrorCode(ByVal lErrorCode As Long) As Boolean
        Dim strComponent As String = ""

        ' Integer division keeps the hundreds part: 1234 becomes 12, so "[12]" is searched for.
        lErrorCode = lErrorCode \ 100

        'Put error into a list with token [] - for explicit searching
        strComponent = "[" & lErrorCode & "]"

        ' The brackets make the match exact, so code 1 finds "[1]" but not "[12]".
        IsGeneralServerErrorCode = VB6Wrapper.Iif(VB6Wrapper.Instr(m_strGeneralServerErrorCodes, strComponent) <> 0, True, False)
    End Function

    Public Function GetAlternateErrorMessage(ByVal lErrorCode As Long) As String
        Dim lcnt As Long

        'Initialise
        GetAlternateErrorMessage = ""

        lErrorCode = lErrorCode \ 100

        ' The first entry with a matching code wins when the file repeats a code; no match returns
        ' "".
        For lcnt = 0 To m_lNoAlternateErrorMsgs - 1
            If m_stAlternateErrorMsgs(lcnt).lErrorCode = lErrorCode Then
                GetAlternateErrorMessage = m_stAlternateErrorMsgs(lcnt).strErrorMessage
                Exit For
            End If
        Next
    End Function

    Public Function IsRetryErrorCode(ByVal lErrorCode As Long) As Boolean
        Dim strComponent As String = ""

        lErrorCode = lErrorCode \ 100

        'Put error into a list with token [] - for explicit searching
        strComponent = "[" & lErrorCode & "]"

        ' Same bracketed search as IsGeneralServerErrorCode, run against the RETRYERRORS
        ' ErrorCodes text.
        IsRetryErrorCode = VB6Wrapper.Iif(VB6Wrapper.Instr(m_strRetryErrorCodes, strComponent) <> 0, True, False)
    End Function

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' False until ReadConfiguration finds a LoginOnRetry element whose text is "true".
    ''' </summary>
    Public ReadOnly Property bLoginOnRetry() As Boolean
        Get
            bLoginOnRetry = m_bLoginOnRetry
        End Get
    End Property

    Public ReadOnly Property bRetryDeclinedLogin() As Boolean
        Get
            bRetryDeclinedLogin = m_bRetryDeclinedLogin
        End Get
    End Property

End Class
