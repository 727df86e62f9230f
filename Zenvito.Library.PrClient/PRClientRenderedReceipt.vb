' Requests the rendered merchant and customer receipt text for a transaction from PayRouter.
' GetReceipts packs the header-suppression and duplicate options into a bitmap and rejects the
' call unless the session exists, is logged in, has an intact connection and is online.
' BuildPacket then builds a CSV payload whose field count depends on the PayRouter protocol
' version. The payload is sent behind a header packet, and the reply is dispatched on its packet
' type. A rendered-receipt reply is split by BreakoutPayload into two options and two texts, which
' are read through the read-only properties. Errors are kept in _errorInfo and exposed through
' ErrorInformation.
Imports Zenvito.Library.Common

Public Class PRClientRenderedReceipt

   Public Enum ReceiptOption
      DontPrintreceipt
      PrintReceipt
      PrintingIsOptional
   End Enum

   Private _session As PRClientSession
   Private _errorInfo As ErrorInfo

   Private _merchantReceipt As String = ""
   Private _customerReceipt As String = ""
   ''' <summary>
   ''' Both options read as PrintReceipt until a rendered-receipt reply has been parsed.
   ''' </summary>
   Private _merchantReceiptOption As ReceiptOption = ReceiptOption.PrintReceipt
   Private _customerReceiptOption As ReceiptOption = ReceiptOption.PrintReceipt

#Region "Packet fields overview"
   'DESCRIPTION:      Request for rendered receipts.
   '                  The settings on PayRouter is used if option 
   '                  to print both header is not specified  
   '                  Payload content
   'Payload contents:
   'fldid   (0) : Transaction ref no of the transaction (string)
   'fldid   (1) : Unique client reference of the transaction (string)
   'fldid   (2) : RenderedDataBitmap (packed enum, see below) (long)

   'RenderedDataBitmap
   ' defines bitmap with three possible bit-flags

   'RenderedDataBDR_NoMerchantReceiptHeader		00000001b	' omit header for merchant receipt
   'RenderedDataBDR_NoCustomerReceiptHeader		00000010b	' omit header for customer receipt
   'RenderedDataBDR_DuplicateReceipt         00000100b 'duplicate receipt required  
   'Response payload contents:
   'fldid   (0) : Merchant receipt option (Enum 0 = No receipt 1 = Print 2 = optional)
   'fldid   (1) : Merchant receipt text (string)
   'fldid   (2) : Customer receipt option (Enum 0 = No receipt 1 = Print 2 = optional)
   'fldid   (3) : Customer receipt text (string)
#End Region

   ''' <summary>
   ''' These values are used directly as the field count passed to CSVRecord.BuildPacket: 1 for the
   ''' transaction reference only, 2 with the client reference added, and 3 with the bitmap added.
   ''' </summary>
   Private Enum RequestFieldCount As Integer
      FieldCount_v36 = 1
      FieldCount_v54 = 2
      FieldCount_v56 = 3
   End Enum

   Private Const FLDID_REQ_TRANSREFNO As Int16 = 0
   Private Const FLDID_REQ_UNIQUECLIENTREFERENCE As Int16 = 1
   Private Const FLDID_REQ_BITMAP As Int16 = 2

   ''' <summary>
   ''' Returns 0 on success and 1 on an exception, and GetReceipts compares the result with zero.
   ''' The version check picks the field count. For example, at v5_4 fCount is 2, so ReDim(2)
   ''' creates slots 0 to 2, only slots 0 and 1 are filled, and the bitmap is not sent even when it
   ''' is non-zero.
   ''' </summary>
   Private Function BuildPacket(ByVal clientName As String,
                                ByVal transRefNo As Int32, ByVal uniqueClientReference As String,
                                ByVal rdBitmap As Long,
                                ByRef strOutPayload As String) As Object
      Dim strary(-1) As String
      Dim fCount As Int32 = 0

      Try
         Dim datapkt As CSVRecord
         BuildPacket = 1

         datapkt = New CSVRecord
         If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
            fCount = RequestFieldCount.FieldCount_v56
         ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_4 Then
            fCount = RequestFieldCount.FieldCount_v54
         Else
            fCount = RequestFieldCount.FieldCount_v36
         End If

         ReDim strary(fCount)
         strary(FLDID_REQ_TRANSREFNO) = CStr(transRefNo)
         If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_4 Then
            strary(FLDID_REQ_UNIQUECLIENTREFERENCE) = uniqueClientReference
         End If
         If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
            strary(FLDID_REQ_BITMAP) = CStr(rdBitmap)
         End If

         ' The output payload is cleared before CSVRecord fills it.
         strOutPayload = ""

         datapkt.BuildPacket(strary, fCount, strOutPayload)

         BuildPacket = 0
      Catch ex As Exception
         ' A new ErrorInfo is created here, so GetReceipts can leave the details untouched when
         ' this call fails.
         _errorInfo = New ErrorInfo
         _errorInfo.ErrorMessage = "PRClientRenderedReceipt.BuildPacket() Failed - " & ex.Message
         _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
         BuildPacket = 1
      End Try
   End Function

   ''' <summary>
   ''' Returns 1 when the payload is Nothing or holds fewer than four fields. Otherwise it fills the
   ''' receipt fields in reply order: merchant option, merchant text, customer option, customer
   ''' text.
   ''' </summary>
   Private Function BreakoutPayload(ByVal payload As String) As Int32
      Dim lResult As Int32 : lResult = 1
      Dim strField(-1) As String
      Dim records As CSVRecord
      Dim lNumFields As Int32

      If payload Is Nothing Then
         ' Only a log entry is written here, and _errorInfo is left as it was.
         TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
      Else
         records = New CSVRecord
         records.BreakOutFields(strField, lNumFields, payload)
         ' Extra fields beyond the fourth are ignored.
         If lNumFields < 4 Then
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in rendered receipt response packet"
            _errorInfo.ErrorNumber = ERRNO_RENDEREDRECEIPT_INVALIDFIELDCOUNT
         Else
            _merchantReceipt = strField(1)
            _customerReceipt = strField(3)

            ' CInt throws on non-numeric text, and that exception reaches the Catch in
            ' GetReceipts. CType to the enum does not check the range, so a field of 5 is stored
            ' as 5.
            _merchantReceiptOption = CType(CInt(strField(0)), ReceiptOption)
            _customerReceiptOption = CType(CInt(strField(2)), ReceiptOption)

            lResult = 0
         End If
      End If

      Return lResult
   End Function

   ''' <summary>
   ''' The bitmap sets bit 1 when the merchant header is not wanted, bit 2 when the customer header
   ''' is not wanted, and bit 4 for a duplicate. For example, keeping the merchant header but
   ''' dropping the customer header on a duplicate gives 2 Or 4 = 6. The bitmap only reaches
   ''' PayRouter at protocol v5_6 or later.
   ''' </summary>
   Public Function GetReceipts(ByVal lTransRefNo As Int32, ByVal uniqueClientReference As String, ByVal printMerchantHeader As Boolean, ByVal printCustomerHeader As Boolean, ByVal duplicateReceipt As Boolean) As Int32
      Dim lResult As Int32 : lResult = 1
      Dim hdr As TPRHeaderPkt
      Dim pkthdr As String = ""
      Dim payload As String = ""
      Dim hdrResponse As String = ""
      Dim strResponse As String = ""
      Dim bitmap As Long = 0
      Dim errMsg As String = ""

      Dim payloadCls As New TPRPayLoadPacket(_session)

      Try
         hdr = New TPRHeaderPkt(_session)

         If Not printMerchantHeader Then
            bitmap = bitmap Or 1L
         End If
         If Not printCustomerHeader Then
            bitmap = bitmap Or 2L
         End If
         If duplicateReceipt Then
            bitmap = bitmap Or 4L
         End If
         If _session Is Nothing Then
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Communications object not created. Must start client"
            _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
         ElseIf Not _session.IsClientLoggedIn Then
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
            _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
         ElseIf _session.IsConnectionIntact("") <> 0 Then
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = _session.strErrorMessage
            _errorInfo.ErrorNumber = _session.lErrorCode
         ElseIf _session.InOfflineMode Then
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
            _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED

         ElseIf BuildPacket(_session.GetCurrentClientID, lTransRefNo, uniqueClientReference, bitmap, payload) <> 0 Then
            ' BuildPacket has already recorded its error details in _errorInfo.

         Else
            ' The header is filled after the payload is built so that it carries the payload
            ' length. The client ID is read from the session again rather than taken from
            ' BuildPacket.
            hdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHSRPKT_PT_RENDEREDRECEIPT
            hdr.lPayLoadLength = Len(payload)
            hdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            hdr.lAttempt = 1
            hdr.lPktErrorCode = 0
            hdr.strClientId = _session.GetCurrentClientID
            hdr.strMerchantId = _session.GetCurrentMerchantID

            ' If the header builds, header plus payload are sent with the receipt-info timeout.
            ' The sixth argument to SendAndReceive is always False here, unlike in the remove-card
            ' request.
            If hdr.BuildPacket(pkthdr, False) <> 0 Then
               _errorInfo = New ErrorInfo
               _errorInfo.ErrorMessage = hdr.strErrorMessage
               _errorInfo.ErrorNumber = hdr.lErrorCode
            Else
               ' Packet built successfully, send to PayRouter
               If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHSRPKT_PT_RENDEREDRECEIPT,
                                          TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_RECEIPTINFO,
                                          pkthdr & payload,
                                          hdrResponse, strResponse, False, Nothing) <> 0 Then
                  _errorInfo = New ErrorInfo
                  _errorInfo.ErrorMessage = _session.strErrorMessage
                  _errorInfo.ErrorNumber = _session.lErrorCode

               ElseIf hdr.BreakOutPacket(hdrResponse) <> 0 Then
                  _errorInfo = New ErrorInfo
                  _errorInfo.ErrorMessage = hdr.strErrorMessage
                  _errorInfo.ErrorNumber = hdr.lErrorCode

               Else
                  ' By this point hdr holds the parsed reply header, so the dispatch uses the
                  ' reply's packet type.
                  Select Case hdr.lPacketType
                     Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                        _errorInfo = New ErrorInfo
                        ' error packet should hold an error message to relay to the client
                        If _session.BreakoutErrorMessage(strResponse, errMsg) <> 0 Then
                           _errorInfo.ErrorMessage = _session.strErrorMessage
                           _errorInfo.ErrorNumber = _session.lErrorCode
                        Else
                           ' The code comes from the reply header and the message from the error
                           ' payload.
                           _errorInfo.ErrorNumber = hdr.lPktErrorCode
                           _errorInfo.ErrorMessage = errMsg
                        End If
                        ' The stored code and message are passed both in and out, so the filter
                        ' can rewrite them in place.
                        _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                        Exit Select

                     Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                        _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                        Exit Select

                     Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHSRPKT_PT_RENDEREDRECEIPT
                        ' Success rests only on parsing the reply payload; any other packet type
                        ' leaves lResult at 1.
                        lResult = BreakoutPayload(strResponse)
                        Exit Select

                     Case Else
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                        _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                  End Select
               End If
            End If
         End If

         ' Only failures that return normally are logged; exceptions caught below are recorded but
         ' not logged.
         If lResult = 1 Then
            TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
         End If

         Return lResult
      Catch ex As Exception
         _errorInfo = New ErrorInfo
         _errorInfo.ErrorMessage = "PRClientRenderedReceipt.GetReceipts() Failed - " & ex.Message
         _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
         Return 1
      End Try
   End Function

   ''' <summary>
   ''' Returns a new ErrorInfo when no error has been recorded; otherwise it returns the result of
   ''' GetCopy on the stored error.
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
   ''' <summary>
   ''' This must be set before GetReceipts is called, because BuildPacket and the request header
   ''' read the session directly.
   ''' </summary>
   Public Property Session() As PRClientSession
      Get
         Return _session
      End Get
      Set(value As PRClientSession)
         _session = value
      End Set
   End Property

   ''' <summary>
   ''' This stays empty until a successful reply. A failed call leaves the text from any earlier
   ''' successful call in place.
   ''' </summary>
   Public ReadOnly Property MerchantReceipt() As String
      Get
         Return _merchantReceipt
      End Get
   End Property

   Public ReadOnly Property CustomerReceipt() As String
      Get
         Return _customerReceipt
      End Get
   End Property

   Public ReadOnly Property MerchantReceiptOption() As ReceiptOption
      Get
         Return _merchantReceiptOption
      End Get
   End Property

   Public ReadOnly Property CustomerReceiptOption() As ReceiptOption
      Get
         Return _customerReceiptOption
      End Get
   End Property

End Class
