Imports System.IO
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.IfsfPacket

''' <summary>
''' Round trips each IFSF root through IFSFUtils and checks it against its schema, and checks that
''' bad packets are refused.
''' </summary>
Public Class IfsfPacketTests

    ' The schemas ship beside the library (Zenvito.Library.IfsfPacket/Schemas, copied to the output folder).
    Private Shared ReadOnly SchemaFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas") & Path.DirectorySeparatorChar

    ' Validates as XmlProtocol does and returns what the validation logged.
    Private Shared Function ValidationLog(xml As String, schemaName As String, Optional result As Integer = 0) As String
        ' A fresh log file per call, so one validation's output never mixes with another's. If
        ' nothing is logged the file may not exist, and an empty string is returned.
        Dim logFile As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N") & ".log")
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, logFile, False)
        ' The expected result is 0 for a valid document; the refusal test passes 1.
        Assert.Equal(result, CommunicationUtils.ValidateXML(xml, SchemaFolder, schemaName))
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    ' Each root, built with the callers' names; the text is what must stand on the wire instead.
    Public Shared Iterator Function Messages() As IEnumerable(Of Object())
        ' Each row holds the root name, the object, and the text the test expects in the XML. Here
        ' the enum member Purchase must be written as "CardPayment". CurrencySpecified is set so
        ' the serializer writes Currency.
        Yield {"CardRequest", New CardServiceRequest With {.RequestType = CardRequestType.Purchase, .RequestID = "7",
            .TotalAmount = New CardServiceRequestTotalAmount With {.Value = 12.5D, .Currency = CurrencyCode.GBP, .CurrencySpecified = True}},
            "RequestType=""CardPayment"""}
        ' VoidOfLastSale must be written as "PaymentVoid", and Approved as "Success".
        Yield {"CardResponse", New CardServiceResponse With {.RequestType = CardRequestType.VoidOfLastSale, .OverallResult = RequestResultType.Approved, .RequestID = "7"},
            "RequestType=""PaymentVoid"" RequestID=""7"" OverallResult=""Success"""}
        Yield {"DeviceRequest", New DeviceRequest With {.RequestType = DeviceRequestType.GetData,
            .Output = {New DeviceRequestOutput With {.OutDeviceTarget = DeviceType.ApplicationScreen, .TextLine = {New DeviceRequestOutputTextLine With {.Value = "Amount?"}}}},
            .Input = New DeviceRequestInput With {.InDeviceTarget = DeviceType.PosDevice, .Command = New DeviceRequestInputCommand With {.Value = CommandType.GetCurrencyInput, .Length = "2"}}},
            "<Command Length=""2"">GetDecimals</Command>"}
        Yield {"DeviceResponse", New DeviceResponse With {.RequestType = DeviceRequestType.AuthorisationRequest, .OverallResult = RequestResultType1.Complete,
            .Output = {New DeviceResponseOutput With {.OutDeviceTarget = DeviceType.Keypad, .OutResult = RequestResultType1.SystemMalfunction}},
            .Input = New DeviceResponseInput With {.InDeviceTarget = DeviceType.None, .InputValue = New InputValueType With {.InNumber = 12.5D, .InNumberSpecified = True}}},
            "OutDeviceTarget=""CashierKeyboard"" OutResult=""Failure"""}
        ' LogOn must be written as "Login".
        Yield {"ServiceRequest", New ServiceRequest With {.RequestType = ServiceRequestType.LogOn, .POSdata = New ServiceRequestPOSdata With {.ClerkID = "1", .POSTimeStamp = New DateTime(2024, 5, 1, 12, 0, 0)}},
            "RequestType=""Login"""}
        ' ZReport must be written as "ReconciliationWithClosure".
        Yield {"ServiceResponse", New ServiceResponse With {.RequestType = ServiceRequestType.ZReport, .OverallResult = RequestResultType.Success,
            .Terminal = New ServiceResponseTerminal With {.TerminalID = "T1"}, .Authorisation = New ServiceResponseAuthorisation With {.TimeStamp = New DateTime(2024, 5, 1, 12, 0, 0)},
            .Reconciliation = New ServiceResponseReconciliation With {.TotalAmount = {New ServiceResponseReconciliationTotalAmount With {.PaymentType = TransactionType.Purchase, .Value = 10D}}}},
            "RequestType=""ReconciliationWithClosure"""}
    End Function

    <Theory>
    <MemberData(NameOf(Messages))>
    Public Sub EachMessageRoundTripsUnderItsStandardNamesAndFitsItsSchema(name As String, message As Object, wireText As String)
        Dim utils As New IFSFUtils
        utils.CreateXMLFromObject(message, name)
        Dim xml As String = utils.ResponseXML
        Assert.Contains(wireText, xml)

        ' Parsing the XML back must succeed (0), name the request type that GetRequestType gives
        ' for the root, and yield an object of the original type.
        Assert.Equal(0, utils.BreakoutPacket(xml))
        Assert.Equal(utils.GetRequestType(name), utils.TypeofRequest)
        Assert.IsType(message.GetType(), utils.DeserializedObject)
        Dim again As New IFSFUtils
        again.CreateXMLFromObject(utils.DeserializedObject, name)
        ' Serialising the parsed object again must give identical XML, so no field is lost or
        ' renamed on the way back.
        Assert.Equal(xml, again.ResponseXML)

        ' A valid document logs no schema validation message.
        Assert.DoesNotContain("Schema Validation", ValidationLog(xml, name))
    End Sub

    <Fact>
    Public Sub AMalformedOrUnknownPacketIsRefused()
        Dim utils As New IFSFUtils
        ' Truncated XML and an unknown root are each refused with 1, and neither leaves a parsed
        ' object behind.
        Assert.Equal(1, utils.BreakoutPacket("<DeviceRequest RequestType=""Input""><Output>"))
        Assert.Equal(1, utils.BreakoutPacket("<Heartbeat/>"))
        Assert.Null(utils.DeserializedObject)

        ' Well-formed and in the right namespace, but with a RequestType the schema does not
        ' allow.
        Dim bogus As String = "<ServiceRequest xmlns=""http://www.nrf-arts.org/IXRetail/namespace"" RequestType=""Bogus"" />"
        Assert.Equal(1, utils.BreakoutPacket(bogus))
        ' The validator returns 1 and logs the schema error for this document.
        Assert.Contains("Schema Validation Error", ValidationLog(bogus, "ServiceRequest", 1))
    End Sub

End Class
