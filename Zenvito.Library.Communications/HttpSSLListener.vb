' Runs an HttpListener on one configured prefix and answers each request with a string built by a
' delegate given to the constructor. StartServer opens the listener and queues one asynchronous
' accept. ListenerCallback finishes that accept, checks the client certificate if required, reads
' and logs the body, and passes it to the delegate. It writes the returned string as a UTF-8
' text/xml 200 response, and its Finally block queues the next accept. StopServer closes the
' listener and clears the field, and a pending callback checks that field before it does anything.
Imports System.Net
Imports System.IO
Imports Zenvito.Library.Common

Public Class HttpSSLListener
    Private _connectionInfo As HttpListenerParameters
    Private _httpServer As HttpListener = Nothing
    Private _errorInfo As ErrorInfo
    Private _processRequest As ProcessIncomingRequest
    Private _log As New CommunicationsLog(True, True, True)
    ''' <summary>
    ''' Set while the delegate runs and the response is written, and cleared afterwards, so it reads
    ''' False between requests.
    ''' </summary>
    Private _isTransactioninProgress As Boolean

    Public Delegate Function ProcessIncomingRequest(ByVal request As String) As String

    ''' <summary>
    ''' A Nothing connectionInfo is only logged, and the object is still created without settings,
    ''' yet StartServer reads _connectionInfo. processRequest is stored unchecked and is first
    ''' called inside ListenerCallback's Try block.
    ''' </summary>
    Public Sub New(ByVal connectionInfo As HttpListenerParameters, ByVal processRequest As ProcessIncomingRequest)
        If connectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Null value(s) passed", , _errorInfo)
            Exit Sub
        End If
        _connectionInfo = connectionInfo
        _processRequest = processRequest
    End Sub

    Public Sub StartServer()
        ' A listener is created only when none exists, so a second call while running does
        ' nothing. StopServer clears the field so that a later call builds a fresh listener.
        If _httpServer Is Nothing Then
            _httpServer = New System.Net.HttpListener()
            ' HttpListener requires the prefix to end with '/', and Add throws otherwise; nothing
            ' here catches that exception.
            _httpServer.Prefixes.Add(_connectionInfo.Prefix)

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.information, "Starting HTTPS Listener")
            _log.LogWaitBeginConnection(_connectionInfo.Prefix)

            _httpServer.Start()
            ' Only the first accept is queued here; ListenerCallback's Finally queues each later
            ' one, so requests are handled one at a time.
            ListenForRequests()
        End If
    End Sub

    Public Sub StopServer()
        If _httpServer IsNot Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.information, "Stopping HTTPS Listener")
            _httpServer.Stop()
            _httpServer.Close()
            _httpServer = Nothing
        End If
    End Sub

    Private Sub ListenForRequests()
        Try
            ' If the listener has stopped, no accept is queued and the loop ends. Because
            ' _httpServer is still set, StartServer cannot restart it until StopServer has run.
            If _httpServer.IsListening Then
                _httpServer.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), _httpServer)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Https Listener is not listening", , New ErrorInfo)
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, , _errorInfo)
        End Try
    End Sub

    Private Sub ListenerCallback(ByVal result As IAsyncResult)
        Dim body As String
        Dim request As HttpListenerRequest
        Dim response As HttpListenerResponse
        ' This exit comes before the Try, so the Finally does not queue another accept; this is
        ' how the loop ends after StopServer.
        If _httpServer Is Nothing Then
            Exit Sub
        End If

        Try
            Dim context As HttpListenerContext = _httpServer.EndGetContext(result)
            request = context.Request
            response = context.Response

            ' A rejected request gets an empty response. Exit Sub still runs the Finally, so the
            ' next accept is queued.
            If (ValidateClientCertificate(request) = ErrorInfo.PaymentsError) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.important, "Client Certificate in the incoming request could not be validated ", , _errorInfo)

                response.OutputStream.Close()
                Exit Sub
            End If

            body = New StreamReader(request.InputStream, request.ContentEncoding).ReadToEnd()
            Dim headerValues As New Text.StringBuilder("")
            Dim requestDetails As New Text.StringBuilder("")
            Dim result_ As String = ""
            ' Cleared after the response has been written, and again in the Finally block so an
            ' exception in between does not leave it set.
            _isTransactioninProgress = True

            'log this information
            requestDetails.Append(TextUtils.Concatenate("PATH=", request.Url.AbsolutePath, ", ", , , , , , , , , , , , , ))
            requestDetails.Append(TextUtils.Concatenate("URL=", request.Url.OriginalString, ", ", , , , , , , , , , , , , ))
            requestDetails.Append(TextUtils.Concatenate("METHOD=", request.HttpMethod.ToString(), ", ", , , , , , , , , , , , , ))
            requestDetails.Append(TextUtils.Concatenate("PROTOCOLVERSION=", request.ProtocolVersion.ToString(), ", ", , , , , , , , , , , , , ))
            For Each s As String In request.Headers.AllKeys
                headerValues.Append(request.Headers(s))
                headerValues.Append(" ")
            Next
            requestDetails.Append(TextUtils.Concatenate("HEADERS=", headerValues.ToString(), , , , , , , , , , , , , , ))

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.information, requestDetails.ToString())
            _log.LogReadData("HTTPS", body)

            ' The delegate runs on the callback thread and the next accept is queued only after it
            ' returns, so a slow handler delays every later request.
            result_ = _processRequest.Invoke(body)
            _log.LogSentData("HTTPS", result_)

            'code here to send a response
            Dim responseBody() As Byte = System.Text.Encoding.UTF8.GetBytes(result_)
            response.ContentType = "text/xml"
            response.StatusCode = CType(HttpStatusCode.OK, Int32)
            response.ContentEncoding = System.Text.Encoding.UTF8
            response.ContentLength64 = responseBody.Length
            response.OutputStream.Write(responseBody, 0, responseBody.Length)
            response.OutputStream.Close()
            _isTransactioninProgress = False
        Catch ex As Exception
            ApplicationLog.LogException(ex, , New ErrorInfo)
            If response IsNot Nothing Then
                Try
                    ' If setting the status or closing throws, for example because the body was
                    ' already sent, Abort drops the connection instead.
                    response.StatusCode = CType(HttpStatusCode.InternalServerError, Int32)
                    response.Close()
                Catch
                    response.Abort()
                End Try
            End If
        Finally
            _isTransactioninProgress = False
            ' Make sure to always call the next get context or the service will not recieve requests
            ListenForRequests()
        End Try
    End Sub

    ''' <summary>
    ''' Returns NoError when client certificates are not required. Otherwise the client must present
    ''' a certificate whose chain builds with no status entries, and revocation is not checked.
    ''' </summary>
    Private Function ValidateClientCertificate(ByVal request As HttpListenerRequest) As Integer
        Dim returnValue As Integer = ErrorInfo.PaymentsError
        Dim x509 As System.Security.Cryptography.X509Certificates.X509Certificate2

        If _connectionInfo.ClientCertificateEnabled Then
            x509 = request.GetClientCertificate()
            If x509 IsNot Nothing Then
                Dim chain As System.Security.Cryptography.X509Certificates.X509Chain = New System.Security.Cryptography.X509Certificates.X509Chain
                chain.ChainPolicy.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.NoCheck
                chain.Build(x509)

                ' Build's return value is ignored. Any ChainStatus entry, such as an untrusted
                ' root, leaves the result as PaymentsError.
                If chain.ChainStatus.Length = 0 Then
                    returnValue = ErrorInfo.NoError
                End If
            End If
        Else
            returnValue = ErrorInfo.NoError
        End If

        Return returnValue
    End Function

    Public ReadOnly Property IsTransactionInProgress() As Boolean
        Get
            Return _isTransactioninProgress
        End Get
    End Property

End Class
