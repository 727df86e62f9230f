' Deserialization target for a vspaccess XML reply read with XmlSerializer: each public field
' binds to the child element named in its attribute, matched case-sensitively. Every value,
' whether amount, date, flag or code, arrives as raw text, so parsing and validation fall to the
' caller. Each field starts as an empty string, so an element absent from the reply reads as ""
' rather than Nothing and callers can test for "" without null checks.
Imports System.Xml.Serialization

''' <summary>
''' Shares the vspaccess root name with the request class, so the serializer type the caller picks
''' decides which fields are bound; elements not named here are skipped by XmlSerializer rather than
''' failing the read.
''' </summary>
<XmlRoot("vspaccess")> Public Class MspTransactionResponse

    ''' <summary>
    ''' Error code and message sit beside the data fields; when a reply carries only these, every
    ''' other field keeps its empty default.
    ''' </summary>
    <XmlElement("errorcode")> Public ErrorCode As String = ""
    <XmlElement("error")> Public ErrorMessage As String = ""
    ''' <summary>
    ''' These two identifiers use the same element names as the request's VpsTxId and VendorTxCode,
    ''' so a reply can be matched to the request that carried them.
    ''' </summary>
    <XmlElement("vpstxid")> Public VpsTxId As String = ""
    <XmlElement("vendortxcode")> Public VendorTxcode As String = ""
    <XmlElement("transactiontype")> Public TransactionType As String = ""
    <XmlElement("txstateid")> Public TxStateId As String = ""
    <XmlElement("status")> Public Status As String = ""
    <XmlElement("relatedtransactionid")> Public RelatedTransactionId As String = ""
    <XmlElement("relatedamount")> Public RelatedAmount As String = ""
    <XmlElement("description")> Public Description As String = ""
    ''' <summary>
    ''' Amount is text, not a number, so no culture-specific parsing happens here; a value such as
    ''' "12.50" is kept exactly as received.
    ''' </summary>
    <XmlElement("amount")> Public Amount As String = ""
    <XmlElement("currency")> Public Currency As String = ""
    ''' <summary>
    ''' Timestamps are held as received text with no date parsing, so an unexpected format cannot
    ''' make deserialization fail.
    ''' </summary>
    <XmlElement("started")> Public Started As String = ""
    <XmlElement("completed")> Public Completed As String = ""
    <XmlElement("securitykey")> Public SecurityKey As String = ""
    <XmlElement("clientip")> Public ClientIp As String = ""
    <XmlElement("giftaid")> Public GiftAid As String = ""
    <XmlElement("paymentsystem")> Public PaymentSystem As String = ""
    <XmlElement("paymentsystemdetails")> Public PaymentSystemDetails As String = ""
    <XmlElement("startdate")> Public StartDate As String = ""
    <XmlElement("expirydate")> Public ExpiryDate As String = ""
    ''' <summary>
    ''' Held as text so leading zeros survive: "0042" stays "0042", where an integer field would
    ''' give 42.
    ''' </summary>
    <XmlElement("last4digits")> Public Last4Digits As String = ""
    <XmlElement("authprocessor")> Public AuthProcessor As String = ""
    <XmlElement("merchantnumber")> Public MerchantNumber As String = ""
    <XmlElement("accounttype")> Public AccountType As String = ""
    <XmlElement("vpsauthcode")> Public VpsAuthcode As String = ""
    <XmlElement("bankauthcode")> Public BankAuthcode As String = ""
    <XmlElement("batchid")> Public BatchId As String = ""
    ''' <summary>
    ''' The billing, delivery and card blocks below each map one element per address line, all
    ''' defaulting to empty text.
    ''' </summary>
    <XmlElement("billingfirstnames")> Public BillingFirstnames As String = ""
    <XmlElement("billingsurname")> Public BillingSurname As String = ""
    <XmlElement("billingaddress")> Public BillingAddress As String = ""
    <XmlElement("billingaddress2")> Public BillingAddress2 As String = ""
    <XmlElement("billingcity")> Public BillingCity As String = ""
    <XmlElement("billingstate")> Public BillingState As String = ""
    <XmlElement("billingpostcode")> Public BillingPostcode As String = ""
    <XmlElement("billingcountry")> Public BillingCountry As String = ""
    <XmlElement("billingphone")> Public BillingPhone As String = ""
    <XmlElement("deliveryfirstnames")> Public DeliveryFirstnames As String = ""
    <XmlElement("deliverysurname")> Public DeliverySurname As String = ""
    <XmlElement("deliveryaddress")> Public DeliveryAddress As String = ""
    <XmlElement("deliveryaddress2")> Public DeliveryAddress2 As String = ""
    <XmlElement("deliverycity")> Public DeliveryCity As String = ""
    <XmlElement("deliverystate")> Public DeliveryState As String = ""
    <XmlElement("deliverypostcode")> Public DeliveryPostcode As String = ""
    <XmlElement("deliverycountry")> Public DeliveryCountry As String = ""
    <XmlElement("deliveryphone")> Public DeliveryPhone As String = ""
    <XmlElement("cardholder")> Public CardHolder As String = ""
    <XmlElement("cardfirstnames")> Public CardFirstNames As String = ""
    <XmlElement("cardsurname")> Public CardSurname As String = ""
    <XmlElement("cardaddress")> Public CardAddress As String = ""
    <XmlElement("cardaddress2")> Public CardAddress2 As String = ""
    <XmlElement("cardcity")> Public CardCity As String = ""
    <XmlElement("cardstate")> Public CardState As String = ""
    <XmlElement("cardpostcode")> Public CardPostcode As String = ""
    <XmlElement("cardcountry")> Public CardCountry As String = ""
    <XmlElement("customername")> Public CustomerName As String = ""
    <XmlElement("customeremail")> Public CustomerEmail As String = ""
    <XmlElement("contactnumber")> Public ContactNumber As String = ""
    <XmlElement("contactfax")> Public ContactFax As String = ""
    <XmlElement("vendoremail")> Public VendorEmail As String = ""
    <XmlElement("systemused")> Public SystemUsed As String = ""
    <XmlElement("vpsprotocol")> Public VpsProtocol As String = ""
    <XmlElement("callbackurl")> Public CallbackUrl As String = ""
    ''' <summary>
    ''' Aborted, released, refunded and repeated come back as text, so whatever value the reply uses
    ''' is kept unconverted.
    ''' </summary>
    <XmlElement("aborted")> Public Aborted As String = ""
    <XmlElement("released")> Public Released As String = ""
    <XmlElement("refunded")> Public Refunded As String = ""
    <XmlElement("repeated")> Public Repeated As String = ""
    <XmlElement("username")> Public UserName As String = ""
    <XmlElement("basket")> Public Basket As String = ""
    ''' <summary>
    ''' BasketXml and CustomerXml hold their content as one string; any structure inside must be
    ''' parsed separately by the caller.
    ''' </summary>
    <XmlElement("basketxml")> Public BasketXml As String = ""
    <XmlElement("customerxml")> Public CustomerXml As String = ""
    <XmlElement("applyavscv2")> Public ApplyAvsCv2 As String = ""
    <XmlElement("apply3dsecure")> Public Apply3dSecure As String = ""
    <XmlElement("authattempt")> Public AuthAttempt As String = ""
    <XmlElement("cv2result")> Public Cv2Result As String = ""
    <XmlElement("addressresult")> Public AddressResult As String = ""
    <XmlElement("postcoderesult")> Public PostcodeResult As String = ""
    <XmlElement("threedattempt")> Public ThreedAttempt As String = ""
    <XmlElement("threedresult")> Public ThreedResult As String = ""
    <XmlElement("eci")> Public Eci As String = ""
    <XmlElement("cavv")> Public Cavv As String = ""
    <XmlElement("t3mscore")> Public T3MScore As String = ""
    <XmlElement("t3maction")> Public T3MAction As String = ""
    <XmlElement("t3mid")> Public T3Mid As String = ""
    <XmlElement("fraudscreenrecommendation")> Public FraudScreenRecommendation As String = ""
    <XmlElement("fraudcode")> Public FraudCode As String = ""
    <XmlElement("fraudcodedetail")> Public FraudCodeDetail As String = ""
    <XmlElement("emailmessage")> Public EmailMessage As String = ""
    <XmlElement("invalidstatus")> Public InvalidStatus As String = ""
    <XmlElement("invalidstatusdetail")> Public InvalidStatusDetail As String = ""
    <XmlElement("invalidrequestsource")> Public InvalidRequestSource As String = ""
    <XmlElement("locale")> Public Locale As String = ""
    <XmlElement("xid")> Public Xid As String = ""
    <XmlElement("pprotxid")> Public pprotxid As String = ""
    <XmlElement("declinecode")> Public DeclineCode As String = ""
    <XmlElement("vendordata")> Public VendorData As String = ""
    <XmlElement("website")> Public WebSite As String = ""
    ''' <summary>
    ''' Surcharge is the last bound element; a new reply element needs its own field here with its
    ''' exact lower-case name, or its value is dropped.
    ''' </summary>
    <XmlElement("surcharge")> Public Surcharge As String = ""

End Class
