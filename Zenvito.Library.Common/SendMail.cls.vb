' Sends email through one SMTP server whose host, port, credentials and SSL flag are fixed by a
' constructor; two constructors also set the body encoding and the HTML flag. Each Send overload
' checks its arguments, builds an SmtpClient from the stored settings, then loops over the To
' addresses, building, sending and disposing a separate MailMessage for each. AddEmailAddresses
' stores semicolon-separated lists for the short Send; without that call, the short Send fails on
' the empty stored from address. Errors are logged through ApplicationLog into the shared
' _errorInfo rather than thrown, and Send returns 0 for success and 1 for failure.
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Security
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates


Public Class SendMail
    'Variables to hold property values
    Private _errorInfo As New ErrorInfo
    ''' <summary>
    ''' Stays empty when a constructor rejects its input, because assignment happens only in each
    ''' constructor's final Else branch.
    ''' </summary>
    Private _smtpIpAddress As String = ""
    ''' <summary>
    ''' Remains 0 after a rejected constructor, the same value the constructors themselves refuse.
    ''' </summary>
    Private _smtpPortNumber As Integer = 0
    ''' <summary>
    ''' Only the two eight-argument constructors replace this default; GetNewMailMessage copies it
    ''' onto every message body.
    ''' </summary>
    Private _encoding As System.Text.Encoding = System.Text.Encoding.Default
    ''' <summary>
    ''' True unless an eight-argument constructor passes False, so bodies go out as HTML by default.
    ''' </summary>
    Private _htmlBody As Boolean = True
    Private _sslEncryption As Boolean = False
    Private _smtpUserid As String = ""
    ''' <summary>
    ''' Nothing until a constructor accepts its input; GetSmtpClient reads its Length, so a Send
    ''' after a rejected constructor throws there and returns 1 from the catch block.
    ''' </summary>
    Private _smtpSecurePass As SecureString
    Private _smtpDomain As String = ""
    ''' <summary>
    ''' Each list starts as one empty string. Send skips empty CC and BCC entries, but an empty To
    ''' entry makes GetNewMailMessage return Nothing and ends the loop as a failure.
    ''' </summary>
    Private _toAddress() As String = {""}
    Private _fromAddress As String = ""
    Private _ccAddress() As String = {""}
    Private _bccAddress() As String = {""}

    'Enumerators
    Enum SendPriority
        ''' <summary>
        ''' GetNewMailMessage maps each member one-to-one onto MailPriority.
        ''' </summary>
        LowPriority
        NormalPriority
        HighPriority
    End Enum


    'SMTP SERVER CLASS INSTANCE
    Public Sub New(ByVal smtpIpAddress As String, ByVal smtpPortNumber As Integer, ByVal smtpUserid As String, ByVal smtpPassword As String, ByVal smtpDomain As String, ByVal sslEncryption As Boolean)
        Dim passwordCharacter As Char

        ' Only the first failing check is logged, and any failure leaves every field at its
        ' declared default.
        If smtpIpAddress Is Nothing Or smtpUserid Is Nothing Or smtpPassword Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpIpAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpPortNumber <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Smtp port number is invalid (", CStr(smtpPortNumber), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            'Set object properties
            _smtpIpAddress = smtpIpAddress
            _smtpPortNumber = smtpPortNumber
            _smtpUserid = smtpUserid
            _sslEncryption = sslEncryption
            _smtpDomain = smtpDomain
            'Create a secure string
            _smtpSecurePass = New SecureString
            If smtpPassword IsNot Nothing Then
                ' Copies the plain string into the SecureString one character at a time;
                ' GetSmtpClient later decrypts it again to build the credentials.
                For Each passwordCharacter In smtpPassword
                    _smtpSecurePass.AppendChar(passwordCharacter)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the caller's SecureString reference itself, so clearing or disposing it afterwards
    ''' changes what GetSmtpClient reads.
    ''' </summary>
    Public Sub New(ByVal smtpIpAddress As String, ByVal smtpPortNumber As Integer, ByVal smtpUserid As String, ByVal smtpSecurePass As SecureString, ByVal smtpDomain As String, ByVal sslEncryption As Boolean)

        If smtpIpAddress Is Nothing Or smtpUserid Is Nothing Or smtpSecurePass Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpIpAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpPortNumber <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Smtp port number is invalid (", CStr(smtpPortNumber), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            'Set object properties
            _smtpIpAddress = smtpIpAddress
            _smtpPortNumber = smtpPortNumber
            _smtpUserid = smtpUserid
            _sslEncryption = sslEncryption
            _smtpDomain = smtpDomain
            _smtpSecurePass = smtpSecurePass
        End If
    End Sub

    ''' <summary>
    ''' Only the address is checked for Nothing here. A Nothing user id turns off credentials in
    ''' GetSmtpClient, and a Nothing password leaves an empty SecureString.
    ''' </summary>
    Public Sub New(ByVal smtpIpAddress As String, ByVal smtpPortNumber As Integer, ByVal smtpUserid As String, ByVal smtpPassword As String, ByVal smtpDomain As String, ByVal sslEncryption As Boolean, ByVal encoding As System.Text.Encoding, ByVal htmlBody As Boolean)
        Dim passwordCharacter As Char

        If smtpIpAddress Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpIpAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Sero-length value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpPortNumber <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Smtp port number is invalid (", CStr(smtpPortNumber), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            'Set object properties
            _smtpIpAddress = smtpIpAddress
            _smtpPortNumber = smtpPortNumber
            _encoding = encoding
            _htmlBody = htmlBody
            _smtpUserid = smtpUserid
            _sslEncryption = sslEncryption
            _smtpDomain = smtpDomain
            'Create a secure string
            _smtpSecurePass = New SecureString
            If smtpPassword IsNot Nothing Then
                For Each passwordCharacter In smtpPassword
                    _smtpSecurePass.AppendChar(passwordCharacter)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The user id may be Nothing, which GetSmtpClient treats as sending without credentials.
    ''' </summary>
    Public Sub New(ByVal smtpIpAddress As String, ByVal smtpPortNumber As Integer, ByVal smtpUserid As String, ByVal smtpSecurePass As SecureString, ByVal smtpDomain As String, ByVal sslEncryption As Boolean, ByVal encoding As System.Text.Encoding, ByVal htmlBody As Boolean)

        If smtpIpAddress Is Nothing Or smtpSecurePass Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpIpAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Sero-length value(s) passed", 0, _errorInfo, -1)
        ElseIf smtpPortNumber <= 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Smtp port number is invalid (", CStr(smtpPortNumber), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            'Set object properties
            _smtpIpAddress = smtpIpAddress
            _smtpPortNumber = smtpPortNumber
            _encoding = encoding
            _htmlBody = htmlBody
            _smtpUserid = smtpUserid
            _sslEncryption = sslEncryption
            _smtpDomain = smtpDomain
            _smtpSecurePass = smtpSecurePass
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when an argument is missing or an address is empty, and Send treats that as
    ''' failure. MailAddress parses both addresses, so a malformed one throws and ends up in Send's
    ''' catch block.
    ''' </summary>
    Private Function GetNewMailMessage(ByVal fromAddress As String, ByVal toAddress As String, ByVal subjectText As String, ByVal bodyText As String, ByVal priority As SendPriority) As MailMessage
        'Create new MailMessage and set values
        Dim message As MailMessage = Nothing

        If fromAddress Is Nothing Or toAddress Is Nothing Or subjectText Is Nothing Or bodyText Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf fromAddress.Length = 0 Or toAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", 0, _errorInfo, -1)
        Else
            message = New MailMessage(New MailAddress(fromAddress), New MailAddress(toAddress))
            ' Leading and trailing whitespace is trimmed from both subject and body before
            ' sending.
            message.Subject = subjectText.Trim
            message.Body = bodyText.Trim
            message.IsBodyHtml = _htmlBody
            message.BodyEncoding = _encoding
            Select Case priority
                Case SendPriority.LowPriority
                    message.Priority = MailPriority.Low
                Case SendPriority.NormalPriority
                    message.Priority = MailPriority.Normal
                Case SendPriority.HighPriority
                    message.Priority = MailPriority.High
            End Select
        End If

        Return message
    End Function

    ''' <summary>
    ''' Installed as the certificate callback in GetSmtpClient; it accepts a server certificate only
    ''' when the SSL stack reports no policy errors.
    ''' </summary>
    Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        'Accept only certificates without policy errors
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Private Function GetSmtpClient() As SmtpClient
        Dim client As New SmtpClient
        Dim smtpPasswordInSecureString As String = ""
        Dim passwordBytes() As Char

        'Set values
        client.Host = _smtpIpAddress
        client.Port = _smtpPortNumber
        client.EnableSsl = _sslEncryption
        ' ServicePointManager holds this callback for the whole process, so it applies to every
        ' later SSL connection and is reassigned on each GetSmtpClient call.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate

        'Convert password to insecure string in memory
        Dim length As Integer = _smtpSecurePass.Length
        'Create a string buffer for the decrypted (converted) SecureString
        passwordBytes = New Char(length - 1) {}
        ' The decrypted password exists in unmanaged memory only between this call and
        ' ZeroFreeBSTR, which zeroes and frees it, so the copy must happen in between. For a
        ' 3-character password, the buffer holds 3 chars and Marshal.Copy takes exactly those 3
        ' from the BSTR start.
        Dim unmanagedString As IntPtr = Marshal.SecureStringToBSTR(_smtpSecurePass)

        'Immediately copy the unsecured (unencrypted) string into the buffer
        Marshal.Copy(unmanagedString, passwordBytes, 0, length)
        Marshal.ZeroFreeBSTR(unmanagedString)

        'Use the buffer to create a managed string used for the credentials of the smtp client
        smtpPasswordInSecureString = New String(passwordBytes)

        ' Credentials are attached only when a user id is set; otherwise the decrypted password
        ' and the domain go unused and the client connects anonymously.
        If _smtpUserid IsNot Nothing AndAlso _smtpUserid.Length > 0 Then
            client.Credentials = New Net.NetworkCredential(_smtpUserid, smtpPasswordInSecureString, _smtpDomain)
        End If


        Return client
    End Function

    ''' <summary>
    ''' CC.Add parses the address string, so a malformed entry throws and Send's catch block logs it
    ''' and returns 1.
    ''' </summary>
    Private Sub AddCcReceipient(ByRef [message] As MailMessage, ByVal ccAddress As String)

        If message Is Nothing Or ccAddress Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf ccAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length values passed", 0, _errorInfo, -1)
        Else
            message.CC.Add(ccAddress)
        End If
    End Sub

    Private Sub AddBccReceipient(ByRef [message] As MailMessage, ByVal bccAddress As String)

        If message Is Nothing Or bccAddress Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf bccAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length values passed", 0, _errorInfo, -1)
        Else
            message.Bcc.Add(bccAddress)
        End If
    End Sub

    ''' <summary>
    ''' Attachment opens the named file, so a missing or locked file throws into Send's catch block;
    ''' disposing the message releases the file.
    ''' </summary>
    Private Sub AddAttachment(ByRef [message] As MailMessage, ByVal attachment As String)

        If [message] Is Nothing Or attachment Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf attachment.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length values passed", 0, _errorInfo, -1)
        Else
            'Add the attachment to the message object
            [message].Attachments.Add(New Attachment(attachment))
        End If
    End Sub


    'Public Methods
    Public Sub AddEmailAddresses(ByVal fromAddress As String, ByVal toAddress As String, ByVal ccAddress As String, ByVal bccAddress As String)

        ' Only Nothing is rejected; empty strings are stored, and each list is broken out with a
        ' semicolon separator.
        If fromAddress Is Nothing Or toAddress Is Nothing Or ccAddress Is Nothing Or bccAddress Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            _toAddress = TextUtils.BreakoutListOfFieldValues(toAddress, ";")
            _fromAddress = fromAddress
            _ccAddress = TextUtils.BreakoutListOfFieldValues(ccAddress, ";")
            _bccAddress = TextUtils.BreakoutListOfFieldValues(bccAddress, ";")
        End If
    End Sub

    Public Function Send(ByVal subjectText As String, ByVal bodyText As String, ByVal priority As SendPriority, ByVal attachments() As String) As Integer

        ' Uses the lists stored by AddEmailAddresses, so those values decide the sender and every
        ' recipient.
        Return Send(_fromAddress, _toAddress, _ccAddress, _bccAddress, subjectText, bodyText, priority, attachments)
    End Function

    ''' <summary>
    ''' Sends one message per To address. Each message carries all CC and BCC recipients and
    ''' attachments. For To = {a, b} and CC = {c}, two messages go out and c receives both.
    ''' </summary>
    Public Function Send(ByVal fromAddress As String, ByVal toAddress() As String, ByVal ccAddress() As String, ByVal bccAddress() As String, ByVal subjectText As String, ByVal bodyText As String, ByVal priority As SendPriority, ByVal attachments() As String) As Integer
        Const FAILURE As Integer = 1
        Dim y As Integer
        Dim mailClient As SmtpClient
        Dim message As MailMessage = Nothing

        ' The function name serves as the result variable and is returned at the end, so every
        ' path that does not complete the loop returns 1.
        Send = FAILURE 'assume failure

        ' All arrays must be non-Nothing even when unused; an empty CC, BCC or attachment array is
        ' accepted.
        If fromAddress Is Nothing Or toAddress Is Nothing Or ccAddress Is Nothing Or bccAddress Is Nothing Or subjectText Is Nothing Or bodyText Is Nothing Or attachments Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf fromAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", 0, _errorInfo, -1)
        ElseIf toAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "No receipients (toAddress) specified", 0, _errorInfo, -1)
        Else

            Try

                'Create smtp mail client object
                mailClient = GetSmtpClient()

                If mailClient Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed creating smtp client object", 0, _errorInfo, -1)
                Else

                    'Send email for each receipient
                    Dim i As Integer = 0
                    Dim failed As Boolean = False

                    ' The loop stops at the first message that cannot be built. Messages already
                    ' sent to earlier addresses stay sent even though the result is 1.
                    While i < toAddress.Length And Not failed

                        'Create new MailMessage and set values
                        message = GetNewMailMessage(fromAddress, toAddress(i), subjectText, bodyText, priority)

                        If message Is Nothing Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed creating mail message object", 0, _errorInfo, -1)
                            failed = True
                        Else
                            'Add cc receipients
                            For y = 0 To ccAddress.Length - 1
                                If ccAddress(y) IsNot Nothing Then
                                    If ccAddress(y).Length > 0 Then
                                        AddCcReceipient(message, ccAddress(y))
                                    End If
                                End If
                            Next

                            'Add bcc receipients
                            For y = 0 To bccAddress.Length - 1
                                If bccAddress(y) IsNot Nothing Then
                                    If bccAddress(y).Length > 0 Then
                                        AddBccReceipient(message, bccAddress(y))
                                    End If
                                End If
                            Next

                            'Add attachments if any
                            For y = 0 To attachments.Length - 1
                                If attachments(y) IsNot Nothing Then
                                    If attachments(y).Length > 0 Then
                                        AddAttachment(message, attachments(y))
                                    End If
                                End If
                            Next

                            'Send the message
                            mailClient.Send([message])
                            ' Disposing releases any attachment files before the next iteration
                            ' rebuilds them, and clearing the variable keeps the catch block from
                            ' disposing it a second time.
                            message.Dispose()
                            message = Nothing

                            'Incrment to next email address
                            i += 1
                        End If

                    End While

                    ' 0 is returned only when every To address was sent.
                    If Not failed Then
                        Send = 0
                    End If

                End If

            Catch ex As Exception
                ' The exception is logged rather than rethrown, so callers learn of it only
                ' through the return value and ErrorInformation.
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                If message IsNot Nothing Then message.Dispose()
            End Try

        End If

        Return Send

    End Function

    ''' <summary>
    ''' A variant without CC or BCC and with one attachment path. The path must not be Nothing, but
    ''' an empty string means no attachment.
    ''' </summary>
    Public Function Send(ByVal fromAddress As String, ByVal toAddress() As String, ByVal subjectText As String, ByVal bodyText As String, ByVal priority As SendPriority, ByVal attachment As String) As Integer
        Const FAILURE As Integer = 1
        Dim mailClient As SmtpClient
        Dim message As MailMessage = Nothing

        Send = FAILURE 'assume failure

        If fromAddress Is Nothing Or toAddress Is Nothing Or subjectText Is Nothing Or bodyText Is Nothing Or attachment Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf fromAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", 0, _errorInfo, -1)
        ElseIf toAddress.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "No receipients (toAddress) specified", 0, _errorInfo, -1)
        Else

            Try
                'Create smtp mail client object
                Dim i As Integer = 0
                Dim failed As Boolean = False
                ' Any exception from building the client, such as a missing password, is caught
                ' below and gives the result 1.
                mailClient = GetSmtpClient()
                If mailClient Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed creating smtp client object", 0, _errorInfo, -1)
                Else

                    'Send email for each receipient


                    While i < toAddress.Length And Not failed

                        'Create new MailMessage and set values
                        message = GetNewMailMessage(fromAddress, toAddress(i), subjectText, bodyText, priority)

                        If message Is Nothing Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed creating mail message object", 0, _errorInfo, -1)
                            failed = True
                        Else
                            'Add attachment if any
                            If attachment IsNot Nothing Then
                                If attachment.Length > 0 Then
                                    AddAttachment(message, attachment)
                                End If
                            End If

                            'Send the message
                            mailClient.Send(message)
                            ' Disposing closes the attachment file so the next recipient's message
                            ' can open it again.
                            message.Dispose()
                            message = Nothing

                            'Incrment to next email address
                            i += 1
                        End If

                    End While

                    ' As in the other overload, success requires every To address to be sent; an
                    ' early stop leaves earlier messages delivered.
                    If Not failed Then
                        Send = 0
                    End If

                End If

            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                If message IsNot Nothing Then message.Dispose()
            End Try

        End If


        Return Send

    End Function


    'READ ONLY PROPERTIES
    ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            'Copies values into a new instance and returns a reference
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                ' Returning a copy keeps callers from changing the state that later log calls
                ' write into.
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

End Class
