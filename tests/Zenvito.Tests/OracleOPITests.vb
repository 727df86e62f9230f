Imports System.IO
Imports System.Net
Imports System.Xml.Serialization
Imports Xunit
Imports Zenvito.Library.OracleOPI

' The Oracle OPI listener (016) on a loopback http prefix, as the service starts it, running its
' payments on the Guardian engine (027) against the retail cloud stand-in (stubs/RetailCloudEndpoint)
' and its bulk tokens against the stand-in switch (stubs/PayRouterSwitch).
Public Class OracleOPITests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds the class afresh for each test, so every test gets its own till, cloud endpoint
    ''' and listener prefix.
    ''' </summary>
    Private ReadOnly _till As New GuardianTill()
    Private ReadOnly _cloud As New RetailCloudEndpoint.RetailCloudEndpoint()
    Private ReadOnly _prefix As String = "http://127.0.0.1:" & GuardianTill.FreePort() & "/"
    Private ReadOnly _opi As OracleOPITransactionProcessor
    Private ReadOnly _switch As PayRouterSwitch.SwitchServer

    Public Sub New()
        ' The switch is started before the config is changed and the OPI processor is built.
        _switch = _till.StartSwitch()
        _cloud.Start()
        Dim json As String = Path.Combine(_till.Drive, "norsato", "guardian", "config", "CloudPayRouterConfiguration.json")
        ' The copied JSON must contain this exact URL; Replace points it at the endpoint's real
        ' address, and would change nothing otherwise.
        File.WriteAllText(json, File.ReadAllText(json).Replace("http://127.0.0.1:8701/", _cloud.Url))
        ' Arguments come as path and value pairs, and they must be set before LoadConfig, which
        ' reads them when building the OPI processor.
        _till.SetConfig("AdminConfig/SimulationMode", "false", "AdminConfig/UseRetailCloud", "true", "ServerConfig/Prefix", _prefix,
            "ServerConfig/ConfigurationMode", "Semi Integrated (TCPIP) (Rendered Receipts)")
        _opi = New OracleOPITransactionProcessor(_till.LoadConfig())
        _opi.StartServer()
    End Sub

    ''' <summary>
    ''' Everything is torn down in the reverse order of startup.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _opi.StopServer()
        _switch.Stop()
        _cloud.Dispose()
        _till.Dispose()
    End Sub

    Private Function Post(Of T)(body As String) As T
        Using client As New WebClient()
            ' UploadString posts the body. The answer is deserialised as T, so its root element
            ' must match T or Deserialize throws.
            Dim answer As String = client.UploadString(_prefix, body)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(New StringReader(answer)), T)
        End Using
    End Function

    Private Function Transaction(sequenceNo As String, transType As String, amount As String) As TransactionResponse
        ' The currency is 978 and the time is now as yyyyMMddHHmmss. Only sequence, type and
        ' amount vary.
        Return Post(Of TransactionResponse)("<TransactionRequest><SequenceNo>" & sequenceNo & "</SequenceNo><TransType>" & transType &
            "</TransType><TransAmount>" & amount & "</TransAmount><TransCurrency>978</TransCurrency><TransDateTime>" & Now.ToString("yyyyMMddHHmmss") &
            "</TransDateTime><SiteId>1</SiteId><WSNo>1</WSNo></TransactionRequest>")
    End Function

    <Fact>
    Public Sub SaleAndRefundAreAnsweredInOpi()
        ' Type 01 is a sale, here of 1250.
        Dim sale As TransactionResponse = Transaction("000001", "01", "1250")
        Assert.Equal("00", sale.RespCode)
        Assert.Equal("000001", sale.SequenceNo)
        Assert.Equal(6, sale.AuthCode.Length)
        ' The sequence number is also kept in sequencenumber.txt in the config folder.
        Assert.Contains("000001", File.ReadAllText(Path.Combine(_till.Drive, "norsato", "guardian", "config", "sequencenumber.txt")))

        ' Type 03 is a refund, and the response echoes it.
        Dim refund As TransactionResponse = Transaction("000002", "03", "500")
        Assert.Equal("00", refund.RespCode)
        Assert.Equal("03", refund.TransType)
    End Sub

    <Fact>
    Public Sub TokenRequestIsBatchedToTheSwitch()
        Dim card As String = "<CardInfo><PAN>4111111111111111</PAN><ExpiryDate>3012</ExpiryDate></CardInfo>"
        ' The request holds three cards: the first and third are the same PAN, and the second
        ' differs.
        Dim tokens As TokenResponse = Post(Of TokenResponse)("<TokenRequest><SequenceNo>000003</SequenceNo><TransType>22</TransType>" &
            card & "<CardInfo><PAN>5555555555554444</PAN><ExpiryDate>3012</ExpiryDate></CardInfo>" & card & "</TokenRequest>")
        Assert.Equal("000003", tokens.SequenceNo)
        Assert.Equal(OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.Approved), tokens.RespCode)
        Dim issued As String() = tokens.CardInfoList.Select(Function(c) c.TransToken).ToArray()
        ' Two distinct tokens for three cards: a repeated card gets the same token, so the first
        ' and third must match.
        Assert.Equal(2, issued.Distinct().Count())
        Assert.Equal(issued(0), issued(2))
        Assert.StartsWith("TK", issued(0))
    End Sub

    <Fact>
    Public Sub AMalformedRequestIsAnsweredBadRequest()
        Using client As New WebClient()
            ' Sent async and waited up to 10 seconds, so a listener that hangs on truncated XML
            ' fails the test instead of blocking it.
            Dim answer As Threading.Tasks.Task(Of String) = client.UploadStringTaskAsync(_prefix, "<TransactionRequest><SequenceNo>")
            Assert.True(answer.Wait(10000))
            Assert.Equal("<HTML><BODY>Bad Request</BODY></HTML>", answer.Result)
        End Using
    End Sub

End Class
