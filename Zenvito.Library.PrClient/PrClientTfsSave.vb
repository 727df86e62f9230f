' Sends one tax-free sale record to the server and stores the server's reply in the same object. A
' caller sets Session and the transaction properties, calls SaveTransaction, and then reads
' lResponseCode, the form numbers, strRenderedCheck and the error properties. SaveTransaction
' checks the session state and has BuildPacket lay the properties out as CSV fields whose count
' depends on the negotiated protocol version. It prefixes a header, exchanges the packet through
' the session, and picks error handling or BreakOutPayload from the reply header's packet type.
' Every step reports failure through the shared m_strErrorMessage and m_lErrorCode pair.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

Public Class PRClientTfsSave

''' <summary>
''' BuildPacket sends "C" for cash; any other value, including the default 0, is sent as the credit
''' card code "A".
''' </summary>
Public Enum PRTFSSAVE_REFUNDTYPE
   PRTFSSAVE_RT_CREDITCARD
   PRTFSSAVE_RT_CASH
End Enum

''' <summary>
''' Numbering starts at 1, and BuildPacket sends the member's number as text, so the default
''' provider goes out as "1".
''' </summary>
Public Enum PRTFSSAVE_SERVERPROVIDER
   PRTFSSAVE_SP_GBTAXFREE = 1
   PRTFSSAVE_SP_EUROREFUND
   PRTFSSAVE_SP_GBISO
End Enum

''' <summary>
''' BreakOutPayload sets only NONE, AUTHORISED or DECLINED. Any reply code other than "U" or "D"
''' becomes NONE, so DUPL is never produced here.
''' </summary>
Public Enum PRTFSSAVE_RESPONSECODE
   PRTFSSAVE_RC_NONE
   PRTFSSAVE_RC_AUTHORISED
   PRTFSSAVE_RC_DECLINED
   ' Aliases of 028
   PRTFSSAVE_RESPONSECODE_UNDEFINED = PRTFSSAVE_RC_NONE
   PRTFSSAVE_RESPONSECODE_OK = PRTFSSAVE_RC_AUTHORISED
   ' a form the server already holds
   PRTFSSAVE_RESPONSECODE_DUPL = 3
End Enum

''' <summary>
''' BuildPacket maps each member to the one-letter codes declared as TOKENTYPE_* below, and falls
''' back to "X" for anything unmatched.
''' </summary>
Public Enum PRTFSSAVE_TOKENTYPE
   PRTFSSAVE_TOKENTYPE_GLOBALBLUECARD ' Payment instrument that can be looked up.
   PRTFSSAVE_TOKENTYPE_OTHERCARD      ' Encrypted payment instrument and cant change it as not supported by route to market
   PRTFSSAVE_TOKENTYPE_PHONENUMBER
   PRTFSSAVE_TOKENTYPE_PASSPORT
   PRTFSSAVE_TOKENTYPE_NOTOKENLOOKUP
End Enum

'-----------------------------------------------------------------------------
' Private member variables

Private m_strTransactionDate As String = ""
Private m_strTransactionTime As String = ""
''' <summary>
''' Left at its default of 0 (credit card) unless set through lRefundType.
''' </summary>
Private m_lRefundType As PRTFSSAVE_REFUNDTYPE
Private m_strCurrencyCode As String = ""
Private m_strPurchaseAmount As String = ""
Private m_strVatAmount As String = ""
Private m_strAdminFee As String = ""
Private m_strRefundAmount As String = ""
Private m_strProductDescription As String = ""
Private m_lQuantity As Integer
Private m_strTouristName As String = ""
Private m_strShopNumber As String = ""
Private m_strFormNumber As String = ""
Private m_lTransactionReference As Integer
Private m_strUserRefText1 As String = ""
Private m_strUserRefText2 As String = ""
''' <summary>
''' Written only by BreakOutPayload, so it stays NONE until a reply has been read.
''' </summary>
Private m_lResponseCode As PRTFSSAVE_RESPONSECODE

Private m_strFormNumber2 As String = ""
Private m_strVatRate As String = ""
Private m_lServiceProvider As PRTFSSAVE_SERVERPROVIDER = PRTFSSAVE_SERVERPROVIDER.PRTFSSAVE_SP_GBTAXFREE
Private m_strDeskID As String = ""

Private m_strTfMerchantName As String = ""
Private m_strTfClientName As String = ""

''' <summary>
''' With the default, the operation field is sent as "X" from protocol v4.2 onward.
''' </summary>
Private m_lTokenLookup As PRTFSSAVE_TOKENTYPE = PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_NOTOKENLOOKUP
Private m_strToken As String = ""
Private m_strOperatorID As String = ""

Private m_strCardData As String = ""

''' <summary>
''' Shared error slot: every failing step of SaveTransaction, BuildPacket and BreakOutPayload
''' overwrites both of these before returning 1.
''' </summary>
Private m_strErrorMessage As String = ""
Private m_lErrorCode As Integer

''' <summary>
''' Must be assigned through Session before SaveTransaction runs. BuildPacket and BreakOutPayload
''' also read the protocol version from it.
''' </summary>
Private _session As PRClientSession

' Private member variables to store response data
Private m_strRenderedCheck As String = ""
''' <summary>
''' Sent as a request field from protocol v5.1 onward.
''' </summary>
Private m_strIsoCountryCode As String = ""
''' <summary>
''' Sent as a request field from protocol v5.2 onward.
''' </summary>
Private m_strTaxfreeAmountData As String = ""
'-----------------------------------------------------------------------------
' Private constants

Const FLDCNT_REQ As Short = 22

''' <summary>
''' Minimum number of fields a reply must contain; BreakOutPayload rejects shorter replies through
''' ResponseFieldCount.FieldCount_v41.
''' </summary>
Const FLDCNT_RSP As Short = 3


''' <summary>
''' Zero-based positions in the request record; the trailing numbers give the same positions counted
''' from 1. Each newer protocol version appends fields after the previous ones.
''' </summary>
Const FLD_REQ_DATE As Short = 0 '  1
Const FLD_REQ_TIME As Short = 1 '  2
Const FLD_REQ_TRANSTYPE As Short = 2 '  3
Const FLD_REQ_REFUNDTYPE As Short = 3 '  4
Const FLD_REQ_CURRCODE As Short = 4 '  5
Const FLD_REQ_PURCHAMOUNT As Short = 5 '  6
Const FLD_REQ_VATAMOUNT As Short = 6 '  7
Const FLD_REQ_ADMINFEE As Short = 7 '  8
Const FLD_REQ_REFUNDAMOUNT As Short = 8 '  9
Const FLD_REQ_PRODDESC As Short = 9 ' 10
Const FLD_REQ_QUANTITY As Short = 10 ' 11
Const FLD_REQ_TOURISTNAME As Short = 11 ' 12
Const FLD_REQ_USERREFTEXT1 As Short = 12 ' 13
Const FLD_REQ_USERREFTEXT2 As Short = 13 ' 14
Const FLD_REQ_SHOPNUMBER As Short = 14 ' 15
Const FLD_REQ_FORMNUMBER As Short = 15 ' 16
Const FLD_REQ_RESPCODE As Short = 16 ' 17
Const FLD_REQ_TRANSREF As Short = 17 ' 18
Const FLD_REQ_FORMNUMBER2 As Short = 18 ' 19
Const FLD_REQ_VATRATE As Short = 19 ' 20
Const FLD_REQ_SERVERPROVIDER As Short = 20 ' 21
Const FLD_REQ_DESKID As Short = 21 ' 22
''' <summary>
''' Positions 22 to 24 are filled only from protocol v4.2 onward.
''' </summary>
Const FLD_REQ_OPERATION As Short = 22 ' 23
Const FLD_REQ_TOKENVALUE As Short = 23 ' 24
Const FLD_REQ_OPERATORID As Short = 24 ' 25
Const FLD_REQ_CARDDATA As Short = 25 ' 26
Const FLD_REQ_TFMERCHANTNAME As Short = 26 ' 27
Const FLD_REQ_TFCLIENTNAME As Short = 27 ' 28
Const FLD_REQ_TFTRANSACTIONDATA As Short = 28 ' 29
Const FLD_REQ_HOSTNAME As Short = 29 ' 30
Const FLD_REQ_NUMERICISOCOUNTRYCODE As Short = 30 ' 31
Const FLD_REQ_TFAMOUNTDATA As Short = 31 ' 32
''' <summary>
''' Positions 32 to 34 are filled only from protocol v5.5 onward, with values taken from the
''' session.
''' </summary>
Const FLDID_REQ_CARDHOLDERTLVDATA As Short = 32
Const FLDID_REQ_SERIALNUMBER As Short = 33
Const FLDID_REQ_PTID As Short = 34


''' <summary>
''' Zero-based positions in the reply record. Positions 3 and above are read only when the protocol
''' version allows them.
''' </summary>
Const FLD_RSP_RESPCODE As Short = 0
Const FLD_RSP_FORMNUMBER As Short = 1
Const FLD_RSP_FORMNUMBER2 As Short = 2
Const FLD_RSP_RENDEREDCHECK As Short = 3
Const FLD_RSP_VATAMOUNT As Short = 4

Const FLD_RSP_REFUNDAMOUNT As Short = 5


Const DEF_TRANSTYPE As String = "T"

''' <summary>
''' The request always carries "U" in its response-code slot. In a reply, "U" and "D" decide
''' lResponseCode.
''' </summary>
Const RC_AUTHORISED As String = "U"
Const RC_DECLINED As String = "D"

Const REFUND_CREDITCARD As String = "A"
Const REFUND_CASH As String = "C"

''' <summary>
''' One-letter operation codes written to FLD_REQ_OPERATION for each PRTFSSAVE_TOKENTYPE member.
''' </summary>
Friend Const TOKENTYPE_GLOBALBLUECARD As String = "G"
Friend Const TOKENTYPE_OTHERCARD As String = "O"
Friend Const TOKENTYPE_PHONENUMBER As String = "M"
Friend Const TOKENTYPE_PASSPORT As String = "I"
Friend Const TOKENTYPE_NOTOKENLOOKUP As String = "X"
'------------------------------------------------------------------------------------
' Public Methods


Public Function SaveTransaction() As Integer

  Dim header As TPRHeaderPkt
  Dim lReturnCode As Integer
  Dim strRecvHeader As String = ""
  Dim strRecvPkt As String = ""
  Dim strPayload As String = ""
  Dim strHeader As String = ""

  '$-------------------------------------------------------
  '   Purpose: Save a taxfree transaction
  '-------------------------------------------------------
  Try

    ' Starts as failure, so every GoTo lblExit returns 1. Only the TFSSAVE reply branch replaces
    ' it, with the result of BreakOutPayload.
    lReturnCode = 1

    ' Build packets

    header = New TPRHeaderPkt(_session)

    ' Without a session nothing can be sent, so the error is recorded and the method exits with 1.
    If _session Is Nothing Then
      m_strErrorMessage = "Communications object not created. Must start client"
      m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
      GoTo lblExit
    End If

    If (Not _session.IsClientLoggedIn()) Then
      m_strErrorMessage = "Client not currently logged into PayRouter"
      m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
      GoTo lblExit
    End If

    ' A nonzero result means the link failed its check. The session's own message and code are
    ' passed on unchanged.
    If _session.IsConnectionIntact("") <> 0 Then
      m_strErrorMessage = _session.strErrorMessage
      m_lErrorCode = _session.lErrorCode
      GoTo lblExit
    End If

    ' Saving needs a live round trip to the server, so offline mode is refused before any packet
    ' is built.
    If _session.InOfflineMode() Then
      m_strErrorMessage = "Offline mode not supported for this request type"
      m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
      GoTo lblExit
    End If

    ' Build the payload
    If Me.BuildPacket(strPayload) <> 0 Then
      ' m_s/lErrorCode set in function
      GoTo lblExit
    End If

    ' Build header
    header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSSAVE
    ' The header carries the payload length so the receiver can find where the CSV record ends
    ' after the fixed header.
    header.lPayLoadLength = VB6Wrapper.Len(strPayload)
    header.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST

    header.lAttempt = 1
    header.lPktErrorCode = 0
    ' Client and merchant IDs come from the logged-in session, so a save is always sent under the
    ' current login.
    header.strClientId = _session.GetCurrentClientID()
    header.strMerchantId = _session.GetCurrentMerchantID()

    ' The header text and the payload text are concatenated and sent as one message with the
    ' tax-free timeout. A failed exchange reports the session's error.
    If header.BuildPacket(strHeader, False) <> 0 Then
      m_strErrorMessage = header.strErrorMessage
      m_lErrorCode = header.lErrorCode
      GoTo lblExit
    End If

    ' Try to send message
    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSSAVE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, strHeader & strPayload, strRecvHeader,
                               strRecvPkt, False, Nothing) <> 0 Then
      m_strErrorMessage = _session.strErrorMessage
      m_lErrorCode = _session.lErrorCode
      GoTo lblExit
    End If


    ' Break out header
    If header.BreakOutPacket(strRecvHeader) <> 0 Then
      m_strErrorMessage = header.strErrorMessage
      m_lErrorCode = header.lErrorCode
      GoTo lblExit
    End If

    ' BreakOutPacket overwrote the same header object with the reply's values, so lPacketType now
    ' names the reply's type, not the request's.
    Select Case header.lPacketType

      ' The server answered with an error packet. The call still fails, because lReturnCode stays
      ' 1.
      Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

        '   String m_strErrorMessage is set to the error message and Integer m_lErrorCode
        '               is set to the error code from the error message packet

        If _session.BreakoutErrorMessage(strRecvPkt, m_strErrorMessage) <> 0 Then
          m_strErrorMessage = _session.strErrorMessage
          m_lErrorCode = _session.lErrorCode
        Else
          ' The message text came from the error packet's payload; the numeric code comes from the
          ' reply header.
          m_lErrorCode = header.lPktErrorCode
        End If
        ' The same variables serve as input and output, so the filtered code and message replace
        ' the raw ones.
        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)


      Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE

        m_strErrorMessage = "Connection to PayRouter closed"
        m_lErrorCode = ERRNO_GENERAL_TERMINATE

      ' Only this branch can return 0. A declined reply still returns 0, so callers must check
      ' lResponseCode for the outcome.
      Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSSAVE

        lReturnCode = BreakOutPayload(strRecvPkt)

      ' Any other packet type is treated as a failure.
      Case Else

        m_strErrorMessage = "Got unexpected packet from PayRouter"
        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

    End Select

lblExit:

    ' Every failure path reaches this point with 1, so each one is logged exactly once with the
    ' error last stored.
    If lReturnCode = 1 Then
      TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
    End If


  Catch ex As Exception
    ' An exception anywhere in the exchange is turned into the trapped-error code, and the method
    ' returns 1 without logging.
    m_strErrorMessage = "PRClientTfsSave.SaveTransaction() Failed - " & ex.Message
    m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

    lReturnCode = 1

  End Try

  Return lReturnCode

End Function

'------------------------------------------------------------------------------------
' Private methods

Private Function BuildPacket(ByRef strPacket As String) As Integer

  ' $---------NOREQUEST--------------------------------------------
  ' Name     : BuildPacket
  ' Moves the transaction data into the fields array,
  ' builds it into a record and returns the record
  '
  ' Parameters: strPacket as string Return ByRef
  '
  ' Returns: 0 on success 1 on failure
  '
  ' -------------------------------------------------------------------------------

  Dim lReturnCode As Integer
  ' Starts as an empty array; it is sized only once the protocol version is known.
  Dim strFields(-1) As String
  Dim lNewFieldCount As Integer = 0

  Try
    lReturnCode = 1

    ' Set the number of fields
    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
      ' The highest matching version wins. For example, a session at v5.2 gets FieldCount_v52 =
      ' 32, covering positions 0 to 31. Versions below v4.2 get the original 22.
      lNewFieldCount = RequestFieldCount.FieldCount_v55

    ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_2 Then
      lNewFieldCount = RequestFieldCount.FieldCount_v52

    ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_1 Then
      lNewFieldCount = RequestFieldCount.FieldCount_v51

    ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9 Then
      lNewFieldCount = RequestFieldCount.FieldCount_v49

    ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_2 Then
      lNewFieldCount = RequestFieldCount.FieldCount_v42
    Else

      lNewFieldCount = RequestFieldCount.FieldCount_v41
    End If

    ' ReDim takes an upper bound, so the array gets lNewFieldCount + 1 slots. Only positions below
    ' lNewFieldCount are filled.
    ReDim strFields(lNewFieldCount)

    ' Set fields to be converted to a packet
    Dim dtNow As Date = DateTime.Now
    ' Date and time both come from the single dtNow snapshot. Near midnight, the generated date
    ' and time therefore cannot fall on different days. An empty property means "use now".
    If m_strTransactionDate = "" Then
      strFields(FLD_REQ_DATE) = VB6Wrapper.Format(dtNow, "yyyyMMdd")
    Else
      strFields(FLD_REQ_DATE) = m_strTransactionDate
    End If

    If m_strTransactionTime = "" Then
      strFields(FLD_REQ_TIME) = VB6Wrapper.Format(dtNow, "HHmmss")
    Else
      strFields(FLD_REQ_TIME) = m_strTransactionTime
    End If

    strFields(FLD_REQ_TRANSTYPE) = DEF_TRANSTYPE

    ' Any value other than cash, including out-of-range numbers cast in through lRefundType, is
    ' sent as credit card.
    If m_lRefundType = PRTFSSAVE_REFUNDTYPE.PRTFSSAVE_RT_CASH Then
      strFields(FLD_REQ_REFUNDTYPE) = REFUND_CASH
    Else
      strFields(FLD_REQ_REFUNDTYPE) = REFUND_CREDITCARD   'Default is credit card
    End If

    strFields(FLD_REQ_CURRCODE) = m_strCurrencyCode
    strFields(FLD_REQ_PURCHAMOUNT) = m_strPurchaseAmount

    strFields(FLD_REQ_VATAMOUNT) = m_strVatAmount
    strFields(FLD_REQ_ADMINFEE) = m_strAdminFee
    strFields(FLD_REQ_REFUNDAMOUNT) = m_strRefundAmount

    strFields(FLD_REQ_PRODDESC) = m_strProductDescription
    ' Quantity and transaction reference are sent as plain decimal text; unset values go out as
    ' "0".
    strFields(FLD_REQ_QUANTITY) = CStr(m_lQuantity)
    strFields(FLD_REQ_TOURISTNAME) = m_strTouristName
    strFields(FLD_REQ_USERREFTEXT1) = m_strUserRefText1
    strFields(FLD_REQ_USERREFTEXT2) = m_strUserRefText2
    strFields(FLD_REQ_SHOPNUMBER) = m_strShopNumber
    strFields(FLD_REQ_FORMNUMBER) = m_strFormNumber

    strFields(FLD_REQ_RESPCODE) = RC_AUTHORISED
    strFields(FLD_REQ_TRANSREF) = CStr(m_lTransactionReference)

    strFields(FLD_REQ_FORMNUMBER2) = m_strFormNumber2
    strFields(FLD_REQ_VATRATE) = m_strVatRate
    ' CStr on the enum yields its number, not its name. For example, EUROREFUND is sent as "2".
    strFields(FLD_REQ_SERVERPROVIDER) = CStr(m_lServiceProvider)
    strFields(FLD_REQ_DESKID) = m_strDeskID

    ' Positions 22 to 24 exist only from v4.2 onward. Writing them to an older, shorter array
    ' would go past its bounds.
    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_2 Then
      Select Case m_lTokenLookup

        Case PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_GLOBALBLUECARD
          strFields(FLD_REQ_OPERATION) = TOKENTYPE_GLOBALBLUECARD

        Case PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_OTHERCARD
          strFields(FLD_REQ_OPERATION) = TOKENTYPE_OTHERCARD

        Case PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_PASSPORT
          strFields(FLD_REQ_OPERATION) = TOKENTYPE_PASSPORT

        Case PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_PHONENUMBER
          strFields(FLD_REQ_OPERATION) = TOKENTYPE_PHONENUMBER

        Case Else
          strFields(FLD_REQ_OPERATION) = TOKENTYPE_NOTOKENLOOKUP
      End Select
      strFields(FLD_REQ_TOKENVALUE) = m_strToken
      strFields(FLD_REQ_OPERATORID) = m_strOperatorID
    End If

    ' From v4.9 onward, the transaction-data and host-name slots are sent empty.
    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9 Then
      strFields(FLD_REQ_CARDDATA) = m_strCardData
      strFields(FLD_REQ_TFMERCHANTNAME) = m_strTfMerchantName
      strFields(FLD_REQ_TFCLIENTNAME) = m_strTfClientName
      strFields(FLD_REQ_TFTRANSACTIONDATA) = ""
      strFields(FLD_REQ_HOSTNAME) = ""
    End If

    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_1 Then
      strFields(FLD_REQ_NUMERICISOCOUNTRYCODE) = m_strIsoCountryCode
    End If

    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_2 Then

      strFields(FLD_REQ_TFAMOUNTDATA) = m_strTaxfreeAmountData

    End If

    ' From v5.5 onward, these three fields come from the session, not from properties on this
    ' object.
    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
      strFields(FLDID_REQ_CARDHOLDERTLVDATA) = _session.GetCardHolderTlvData()
      strFields(FLDID_REQ_SERIALNUMBER) = _session.GetpedSerialNumber()
      strFields(FLDID_REQ_PTID) = _session.GetpedPtid()
    End If

    Dim csvRec As New CSVRecord

    strPacket = ""
    ' Only the first lNewFieldCount positions are passed to the CSV builder, which writes the
    ' record into strPacket.
    csvRec.BuildPacket(strFields, lNewFieldCount, strPacket)

    lReturnCode = 0

  Catch ex As Exception
    m_strErrorMessage = "PRClientTfsSave.BuildPacket() Failed - " & ex.Message
    m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
    lReturnCode = 1

  End Try

  Return lReturnCode

End Function


Private Function BreakOutPayload(strPacket As String) As Integer
  '$---------NOREQUEST--------------------------------------------
  ' Name     : BreakOutPayLoad
  ' Breaks out the tfs save response, checks it is in the correct
  ' format and stores the returned data
  '
  ' Parameters: strPacket as string
  '
  ' Returns: 0 on success 1 on failure
  ' -------------------------------------------------------------------------------
  Dim lReturnCode As Integer
  Dim strFields(0) As String
  Dim lNumFields As Short
  Dim lRetVal As Integer

  Try
    lReturnCode = 1

    ' Break out csv record
    Dim csvRec As New CSVRecord
    ' A nonzero result from the CSV parser means the reply could not be split into fields.
    lRetVal = csvRec.BreakOutFields(strFields, lNumFields, strPacket)

    If lRetVal <> 0 Then
      m_strErrorMessage = "Failed breaking out tfs save response packet"
      m_lErrorCode = ERRNO_TFSSAVE_BREAKOUTPACKET
      GoTo lbl_Exit
    End If

    ' Validate minimum fields
    If lNumFields < ResponseFieldCount.FieldCount_v41 Then
      m_strErrorMessage = "Too few fields in tfs save response packet"
      m_lErrorCode = ERRNO_TFSSAVE_TOOFEWFIELDS
      GoTo lbl_Exit
    End If
    ' "U" maps to authorised and "D" to declined; any other text, including empty, maps to NONE.
    If strFields(FLD_RSP_RESPCODE) = RC_AUTHORISED Then
      m_lResponseCode = PRTFSSAVE_RESPONSECODE.PRTFSSAVE_RC_AUTHORISED
    Else
      If strFields(FLD_RSP_RESPCODE) = RC_DECLINED Then
        m_lResponseCode = PRTFSSAVE_RESPONSECODE.PRTFSSAVE_RC_DECLINED
      Else
        m_lResponseCode = PRTFSSAVE_RESPONSECODE.PRTFSSAVE_RC_NONE
      End If
    End If
    ' The form numbers sent in the request are replaced by the ones the server returns.
    m_strFormNumber = strFields(FLD_RSP_FORMNUMBER)
    m_strFormNumber2 = strFields(FLD_RSP_FORMNUMBER2)

    ' From v4.2 onward, the reply carries the rendered form text. It is kept for strRenderedCheck
    ' and also handed to StoreTaxfreeForm with the configured file location.
    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_2 Then
      m_strRenderedCheck = strFields(FLD_RSP_RENDEREDCHECK)

      ' Call the rendered taxfree class
      Dim slip As New StoreTaxfreeForm
      slip.Store(_session.Parameters.strConfigFileLocation, m_strRenderedCheck)
    End If

    ' Only from v7.3 onward do the VAT and refund amounts the caller sent get replaced by the
    ' server's figures. Below that version they keep the values sent.
    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_3 Then
      m_strVatAmount = strFields(FLD_RSP_VATAMOUNT)
      m_strRefundAmount = strFields(FLD_RSP_REFUNDAMOUNT)

    Else
      'vat and refund amounts are not returned from server before prprotocol version 73
    End If

    lReturnCode = 0 'Successfully read payload

  Catch ex As Exception
    m_strErrorMessage = "PRClientTfsSave.BreakOutPacket() Failed - " & ex.Message
    m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
    lReturnCode = 1

  End Try

' Reached by GoTo after a validation failure, skipping the Catch block so the specific error code
' is kept.
lbl_Exit:
  Return lReturnCode

End Function

''' <summary>
''' Each member is one past the last field index of that version, so it equals the number of request
''' fields. For example, v4.9 = FLD_REQ_HOSTNAME + 1 = 30.
''' </summary>
Private Enum RequestFieldCount
  FieldCount_v41 = FLDCNT_REQ
  FieldCount_v42 = FLD_REQ_OPERATORID + 1

  FieldCount_v49 = FLD_REQ_HOSTNAME + 1

  ''' <summary>
  ''' Added field ISO Country Code
  ''' </summary>
  FieldCount_v51 = FLD_REQ_NUMERICISOCOUNTRYCODE + 1

  ''' <summary>
  ''' Added Taxfree Transaction Amount Data
  ''' </summary>
  FieldCount_v52 = FLD_REQ_TFAMOUNTDATA + 1

  ''' <summary>
  ''' Added Card Holder Tlv Data, Serial Number and PTID
  ''' </summary>
  FieldCount_v55 = FLDID_REQ_PTID + 1
End Enum

''' <summary>
''' SaveTransaction checks only FieldCount_v41 as the minimum reply size; later fields are read by
''' protocol version instead.
''' </summary>
Private Enum ResponseFieldCount
  FieldCount_v41 = FLDCNT_RSP
  FieldCount_v42 = FLDCNT_RSP + 1
  FieldCount_v73 = 6
End Enum

''' <summary>
''' Leave empty to have BuildPacket stamp the current local date in yyyyMMdd form; the same applies
''' to the time in HHmmss form.
''' </summary>
Public Property strTransactionDate() As String
  Get
    strTransactionDate = m_strTransactionDate
  End Get
  Set(value As String)
    m_strTransactionDate = value
  End Set
End Property

Public Property strTransactionTime() As String
  Get
    strTransactionTime = m_strTransactionTime
  End Get
  Set(value As String)
    m_strTransactionTime = value

  End Set

End Property

''' <summary>
''' Converts between this enum and the receipt-info enum by numeric value. The mapping therefore
''' holds only while both enums keep matching numbers.
''' </summary>
Public Property lRefundType() As PRClientTfsReceiptInfo.PRTFSRECEIPT_REFUNDTYPE
  Get
    lRefundType = CType(m_lRefundType, PRClientTfsReceiptInfo.PRTFSRECEIPT_REFUNDTYPE)
  End Get
  Set(value As PRClientTfsReceiptInfo.PRTFSRECEIPT_REFUNDTYPE)
    m_lRefundType = CType(value, PRClientTfsSave.PRTFSSAVE_REFUNDTYPE)

  End Set
End Property

Public Property strCurrencyCode() As String
  Get
    strCurrencyCode = m_strCurrencyCode
  End Get
  Set(value As String)
    m_strCurrencyCode = value

  End Set
End Property

Public Property strPurchaseAmount() As String
  Get
    strPurchaseAmount = m_strPurchaseAmount
  End Get
  Set(value As String)
    m_strPurchaseAmount = value

  End Set
End Property


''' <summary>
''' After a save at v7.3 or later, this returns the server's VAT amount and no longer the one
''' supplied.
''' </summary>
Public Property strVatAmount() As String
  Get
    strVatAmount = m_strVatAmount
  End Get
  Set(value As String)
    m_strVatAmount = value

  End Set
End Property

Public Property strAdminFee() As String
  Get
    strAdminFee = m_strAdminFee
  End Get
  Set(value As String)
    m_strAdminFee = value

  End Set
End Property

''' <summary>
''' After a save at v7.3 or later, this returns the server's refund amount.
''' </summary>
Public Property strRefundAmount() As String
  Get
    strRefundAmount = m_strRefundAmount
  End Get
  Set(value As String)
    m_strRefundAmount = value

  End Set
End Property

Public Property strProductDescription() As String
  Get
    strProductDescription = m_strProductDescription
  End Get
  Set(value As String)
    m_strProductDescription = value

  End Set
End Property


Public Property lQuantity() As Integer
  Get
    lQuantity = m_lQuantity
  End Get
  Set(value As Integer)
    m_lQuantity = value
  End Set
End Property

Public Property strTouristName() As String
  Get
    strTouristName = m_strTouristName
  End Get
  Set(value As String)
    m_strTouristName = value

  End Set
End Property

Public Property strShopNumber() As String
  Get
    strShopNumber = m_strShopNumber
  End Get
  Set(value As String)
    m_strShopNumber = value

  End Set
End Property

''' <summary>
''' Sent in the request and, after a successful reply, replaced by the server's form number;
''' strFormNumber2 behaves the same way.
''' </summary>
Public Property strFormNumber() As String
  Get
    strFormNumber = m_strFormNumber
  End Get
  Set(value As String)
    m_strFormNumber = value

  End Set
End Property

Public Property lTransactionReference() As Integer
  Get
    lTransactionReference = m_lTransactionReference
  End Get
  Set(value As Integer)
    m_lTransactionReference = value

  End Set
End Property

Public Property strUserRefText1() As String
  Get
    strUserRefText1 = m_strUserRefText1
  End Get
  Set(value As String)
    m_strUserRefText1 = value

  End Set
End Property

Public Property strUserRefText2() As String
  Get
    strUserRefText2 = m_strUserRefText2
  End Get
  Set(value As String)
    m_strUserRefText2 = value

  End Set
End Property

''' <summary>
''' Meaningful only after SaveTransaction returned 0; it remains NONE after a failure before the
''' reply was read.
''' </summary>
Public ReadOnly Property lResponseCode() As PRTFSSAVE_RESPONSECODE
  Get
    lResponseCode = m_lResponseCode
  End Get

End Property

Public ReadOnly Property strErrorMessage() As String
  Get
    strErrorMessage = m_strErrorMessage
  End Get

End Property


''' <summary>
''' Holds the code from the last failure; a successful call does not clear it.
''' </summary>
Public ReadOnly Property lErrorCode() As Integer
  Get
    lErrorCode = m_lErrorCode
  End Get
End Property

''' <summary>
''' Required before SaveTransaction. Its login, connection and protocol version decide whether and
''' how the request is built.
''' </summary>
Public Property Session() As PRClientSession
  Get
    Return _session
  End Get
  Set(value As PRClientSession)
    _session = value

  End Set
End Property


Public Property strFormNumber2() As String

  Get
    strFormNumber2 = m_strFormNumber2
  End Get
  Set(value As String)
    m_strFormNumber2 = value
  End Set

End Property

Public Property strVatRate() As String

  Get
    strVatRate = m_strVatRate
  End Get

  Set(value As String)
    m_strVatRate = value
  End Set

End Property

''' <summary>
''' Sent as its number; defaults to the first member, numbered 1.
''' </summary>
Public Property lServiceProvider() As PRTFSSAVE_SERVERPROVIDER

  Get
    lServiceProvider = m_lServiceProvider
  End Get

  Set(value As PRTFSSAVE_SERVERPROVIDER)
    m_lServiceProvider = value

  End Set

End Property

Public Property strDeskId() As String

  Get
    strDeskId = m_strDeskID
  End Get

  Set(value As String)
    m_strDeskID = value
  End Set

End Property

Public Property strTfmerchantName() As String

  Get
    strTfmerchantName = m_strTfMerchantName
  End Get
  Set(value As String)
    m_strTfMerchantName = value
  End Set
End Property

Public Property strTfClientName() As String

  Get
    strTfClientName = m_strTfClientName
  End Get
  Set(value As String)
    m_strTfClientName = value
  End Set
End Property

Public Property strToken() As String
  Get
    strToken = m_strToken
  End Get
  Set(value As String)
    m_strToken = value
  End Set
End Property

Public Property strOperatorId() As String
  Get
    strOperatorId = m_strOperatorID
  End Get
  Set(value As String)
    m_strOperatorID = value
  End Set
End Property

Public Property strCardData() As String
  Get
    strCardData = m_strCardData
  End Get
  Set(value As String)
    m_strCardData = value
  End Set
End Property

Public Property strIsoCountryCode() As String
  Get
    strIsoCountryCode = m_strIsoCountryCode
  End Get
  Set(value As String)
    m_strIsoCountryCode = value
  End Set
End Property

Public Property strTaxfreeAmountData() As String
  Get
    strTaxfreeAmountData = m_strTaxfreeAmountData
  End Get
  Set(value As String)
    m_strTaxfreeAmountData = value
  End Set
End Property

''' <summary>
''' Used only from protocol v4.2 onward, and strToken is sent alongside it.
''' </summary>
Public Property lTokenLookup() As PRTFSSAVE_TOKENTYPE
  Get
    lTokenLookup = m_lTokenLookup
  End Get
  Set(value As PRTFSSAVE_TOKENTYPE)
    m_lTokenLookup = value
  End Set
End Property

''' <summary>
''' Filled only by a reply at v4.2 or later; otherwise it stays empty.
''' </summary>
Public ReadOnly Property strRenderedCheck() As String
  Get
    strRenderedCheck = m_strRenderedCheck
  End Get

End Property

End Class
