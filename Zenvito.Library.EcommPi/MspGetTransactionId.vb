' Looks up, through an HTTP form post, the transactions related to the one whose reference is in
' TransactionInfo.Token, then replaces that token with the vpstxid of the first suitable related
' transaction. GetTransactionId drives the sequence. BuildRequestPacket makes a signed XML body,
' then ProcessGetRelatedTransactionDetail posts it through SendAndReceive and deserializes the
' reply into MspGetRelatedTransactions, and finally FindAppropriateTransactionId picks the row.
' Each step returns 0 for success and 1 for failure, logs its own problems, and runs only when the
' step before it returned 0. The TransactionInfo passed in is the shared state: it is read to
' build the request and overwritten only on success.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Serialization

Public Class MspGetTransactionId

    ''' <summary>
    ''' Resource path appended straight after the endpoint string in SendAndReceive with nothing
    ''' between them, so the endpoint must supply any separating slash itself.
    ''' </summary>
    Private Const Uri_Msp As String = "access/access.htm"
    Private _transactionId As String = ""

    ''' <summary>
    ''' Writes the form body "XML=&lt;vspaccess&gt;...&lt;/vspaccess&gt;" into requestXml and
    ''' returns 0, or returns 1 if any argument is Nothing. The password is never sent; it only
    ''' feeds the SHA1 hash that goes out as the &lt;signature&gt; element.
    ''' </summary>
    Private Function BuildRequestPacket(ByRef transactionInfo As TransactionInfo, _
                                        ByVal vendorName As String, ByVal userName As String, ByVal userPassword As String, _
                                        ByRef requestXml As String) As Integer

        Dim result As Integer = 1

        ' Or evaluates every operand, which does no harm here because each one is only compared
        ' with Nothing. requestXml must be non-Nothing on entry even though it is overwritten.
        If transactionInfo Is Nothing Or vendorName Is Nothing Or userName Is Nothing Or userPassword Is Nothing Or requestXml Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Return result
        End If

        Dim chunk As New StringBuilder("")
        Dim hashGenerator As New Hash
        Dim signature As String = ""
        Dim strSpData As String = ""

        requestXml = ""


        chunk.Append("<command>getRelatedTransactions</command>")
        chunk.Append(TextUtils.Concatenate("<vendor>", vendorName, "</vendor>"))
        chunk.Append(TextUtils.Concatenate("<user>", userName, "</user>"))
        ' The current Token is sent as the reference whose related transactions are wanted;
        ' FindAppropriateTransactionId later overwrites this same field with the chosen row's
        ' vpstxid.
        chunk.Append(TextUtils.Concatenate("<vpstxid>", transactionInfo.Token, "</vpstxid>"))
        ' Fixed start date literal, identical on every request.
        chunk.Append("<startdate>01/07/2022 00:00:00</startdate>")

        ' Snapshot taken before the password is appended: strSpData is what gets sent, while the
        ' full chunk including the password is what gets hashed. Moving this line below the next
        ' Append would put the password into the request.
        strSpData = chunk.ToString

        chunk.Append(TextUtils.Concatenate("<password>", userPassword, "</password>"))

        'Generate Hash using password from passed in signature string
        Call hashGenerator.GenerateHash(Hash.HashType.SHA1, chunk.ToString, signature)

        'Construct Xml request with Password replacing with Signature
        requestXml = TextUtils.Concatenate("XML=<vspaccess>",
                                                strSpData,
                                                "<signature>", signature, "</signature>",
                                            "</vspaccess>")

        result = 0

        Return result

    End Function

    ''' <summary>
    ''' Posts requestXml to endpoint plus Uri_Msp and deserializes the reply into a new
    ''' MspGetRelatedTransactions that replaces the caller's response object. Returns 0 only when
    ''' the transport succeeded and ErrorCode is not above 0. response must be non-Nothing on entry,
    ''' though its contents are discarded.
    ''' </summary>
    Private Function ProcessGetRelatedTransactionDetail(endPoint As String, requestXml As String, ByRef response As MspGetRelatedTransactions) As Integer
        Dim result As Integer = 1
        Dim responseString As String

        If endPoint Is Nothing Or requestXml Is Nothing Or response Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Return result
        End If

        Try

            responseString = ""

            Dim responseDeserializer As New XmlSerializer(GetType(MspGetRelatedTransactions))

            ' A transport failure leaves response as it was passed in and result at 1; any body
            ' read from an error reply is not deserialized.
            If SendAndReceive(Uri_Msp, endPoint, requestXml, responseString) <> 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed get related transaction detail request", 0, New ErrorInfo)
            Else
                Using responseReader As TextReader = New StringReader(responseString)
                    ' Malformed or unexpected XML makes Deserialize throw, which the Catch below
                    ' logs before the method returns 1.
                    response = CType(responseDeserializer.Deserialize(responseReader), MspGetRelatedTransactions)
                End Using

                ' An ErrorCode of 0 or less counts as success. Any positive code is logged with
                ' its description and yields 1 even though response has already been replaced.
                If response.ErrorCode > 0 Then
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, TextUtils.Concatenate("Error response received to get related transaction detail request. Error Code=", CStr(response.ErrorCode), ". Description=", response.Description), 0, New ErrorInfo)
                Else
                    result = 0
                End If

            End If

        Catch ex As Exception
            Call ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Performs one HTTP POST of requestXml to endpoint &amp; resource and returns the whole reply
    ''' text in responseXml. Returns 0 only when a response was read without an exception. On a
    ''' WebException that carries a response, the error body is still read into responseXml and
    ''' logged, but the result stays 1.
    ''' </summary>
    Private Function SendAndReceive(ByVal resource As String, ByVal endpoint As String, ByVal requestXml As String, ByRef responseXml As String) As Integer
        Dim result As Integer = 1

        If endpoint Is Nothing Or requestXml Is Nothing Or responseXml Is Nothing Or resource Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Return result
        End If

        Try
            Dim responseStream As System.IO.Stream
            Dim responseStreamReader As System.IO.StreamReader
            Dim byteStream As Byte()
            Dim requestStream As System.IO.Stream
            Dim httpRequest As Net.HttpWebRequest

            responseXml = ""

            ' Encoding.ASCII turns each non-ASCII character into '?', so vendor, user or token
            ' values outside ASCII arrive altered. ContentLength below is taken from this byte
            ' count, which must equal the bytes written.
            byteStream = System.Text.Encoding.ASCII.GetBytes(requestXml)

            httpRequest = CType(WebRequest.Create(TextUtils.Concatenate(endpoint, resource)), Net.HttpWebRequest)

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("HTTP POST: ", endpoint, resource), 0)

            With httpRequest
                .Method = "POST"
                .ContentType = "application/x-www-form-urlencoded"
                .ContentLength = byteStream.Length
                ' HttpWebRequest.Timeout covers GetRequestStream and GetResponse. 10000 ms is 10
                ' seconds, after which a WebException ends in the handler below.
                .Timeout = 10000 'in msecs
            End With

            'use the webrequest obj, get the request stream obj, which uses write method 
            requestStream = httpRequest.GetRequestStream()
            requestStream.Write(byteStream, 0, byteStream.Length)
            ' Closing the request stream completes the body before GetResponse is called.
            requestStream.Close()

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.TRACE, "--> " & requestXml, 0)

            ' GetResponse throws WebException for HTTP error statuses, so reaching the next line
            ' means a success status was received.
            responseStream = CType(httpRequest.GetResponse(), System.Net.HttpWebResponse).GetResponseStream()

            'Since the request has been made, we need to check the response.
            responseStreamReader = New System.IO.StreamReader(responseStream)

            responseXml = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.TRACE, "<-- " & responseXml, 0)

            result = 0

        Catch wEx As WebException
            ' Timeouts and connection failures carry no Response, which leaves responseXml as the
            ' empty string set above.
            If wEx.Response IsNot Nothing Then
                Dim responseStream = wEx.Response.GetResponseStream
                Dim responseStreamReader As New System.IO.StreamReader(responseStream)
                responseXml = responseStreamReader.ReadToEnd
                responseStreamReader.Close()
            End If

            If responseXml IsNot Nothing And responseXml.Length > 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.TRACE, "<-- " & responseXml, 0)
            End If

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, TextUtils.Concatenate("Request Failed. Http Error=", wEx.Message), 0, New ErrorInfo)
        Catch ex As Exception
            Call ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Scans response.Transactions.mspTransaction from the start for the first row that meets three
    ''' conditions: its type is AUTHORISE or PAYMENT, ignoring case; its result is SUCCESS; and its
    ''' amount covers the transaction amount. It copies that row's vpstxid into
    ''' transactionInfo.Token and returns 0. It returns 1 with Token unchanged when totalrows is 0
    ''' or less or when no row qualifies.
    ''' </summary>
    Private Function FindAppropriateTransactionId(ByRef transactionInfo As TransactionInfo, ByRef response As MspGetRelatedTransactions) As Integer
        Dim result As Integer = 1

        If transactionInfo Is Nothing Or response Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Return result
        End If

        Try
            If response.totalrows <= 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "No transactions returned", 0, New ErrorInfo)
            Else
                Dim index As Integer = 0
                Dim found As Boolean = False

                ' The loop is bounded by totalrows, not by the array length; if totalrows exceeds
                ' the rows deserialized, indexing throws and the Catch returns 1. Not found stops
                ' the scan after the first match, so later qualifying rows are ignored. For the
                ' amount test, a row amount of "12.50" becomes 12.5, times 100 is 1250, and it
                ' qualifies when TransactionAmount converts to 1250 or less.
                While index < response.totalrows And Not found
                    'find first transaction with correct transaction type and result and amount >= original transaction amount
                    If (response.Transactions.mspTransaction(index).transactiontype.ToUpper = "AUTHORISE" Or response.Transactions.mspTransaction(index).transactiontype.ToUpper = "PAYMENT") And _
                       response.Transactions.mspTransaction(index).result.ToUpper = "SUCCESS" And _
                       TextUtils.ConvertToInt(CStr(TextUtils.ConvertToDouble(response.Transactions.mspTransaction(index).amount) * 100)) >= TextUtils.ConvertToInt(transactionInfo.TransactionAmount) Then
                        'Get vpstxid of this transaction and copy into the transaction token
                        transactionInfo.Token = response.Transactions.mspTransaction(index).vpstxid
                        found = True

                        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, _
                                                TextUtils.Concatenate("Found candidate transaction.", _
                                                            "TransactionType=", response.Transactions.mspTransaction(index).transactiontype, _
                                                            ". Result=", response.Transactions.mspTransaction(index).result, _
                                                            ". Amount=", response.Transactions.mspTransaction(index).amount, _
                                                            ". TransactionId=", response.Transactions.mspTransaction(index).vpstxid), 0)
                    End If
                    index = index + 1
                End While

                If Not found Then
                    'No candidate transaction found
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, "No candidate transaction found", 0)
                Else
                    result = 0
                End If
            End If

        Catch ex As Exception
            Call ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Public entry point. On 0, transactionInfo.Token holds the vpstxid of the selected related
    ''' transaction. On 1, Token keeps its old value, because only FindAppropriateTransactionId
    ''' writes it and only on a match. Start and end entries are logged whenever the argument check
    ''' passes.
    ''' </summary>
    Public Function GetTransactionId(ByRef transactionInfo As TransactionInfo, endPoint As String, vendorName As String, userName As String, userPassword As String) As Integer
        Dim result As Integer = 1

        If transactionInfo Is Nothing Or endPoint Is Nothing Or vendorName Is Nothing Or userName Is Nothing Or userPassword Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Return result
        End If

        Dim requestXml As String = ""
        ' Created so the Nothing check in ProcessGetRelatedTransactionDetail passes; it is then
        ' replaced by the deserialized reply.
        Dim response As New MspGetRelatedTransactions

        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, "Starting MSP Get Related Transaction processing... " & PiUtils.BuildStartProcessingLogEntry(transactionInfo), 0)

        'apply Sagepay access data and signature  generating the signature with details of the original transaction
        Dim res As Integer = BuildRequestPacket(transactionInfo, vendorName, userName, userPassword, requestXml)
        If res <> 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed building xml request packet", 0, New ErrorInfo)
        Else
            'get related transaction detail and extract transaction relating to the totalamount in transaction
            res = ProcessGetRelatedTransactionDetail(endPoint, requestXml, response)
            If res <> 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed getting related transaction detail", 0, New ErrorInfo)
            Else
                'find the transaction whose transactionid we want
                res = FindAppropriateTransactionId(transactionInfo, response)

                If res <> 0 Then
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed finding appropriate transaction", 0, New ErrorInfo)
                Else
                    'transaction id has been replaced with the sage pay VPSTXID of the requested transaction
                    result = 0
                End If
            End If
        End If

        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, "Ending MSP Get Related Transaction processing... " & PiUtils.BuildEndProcessingLogEntry(result, transactionInfo), 0)

        Return result
    End Function

    Public ReadOnly Property TransactionId() As String
        Get
            Return _transactionId
        End Get
    End Property

End Class
