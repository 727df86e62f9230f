''' <summary>
''' Turns the application-level confirm values and the shared PRClientTransInfo into a
''' confirm-transaction request packet, parses such a request back into the same fields, and parses
''' the confirm response into the transaction info. BuildRequestPacket sizes its field array from
''' the confirm-file flag, bConfirmOnPed and the session's protocol version, and each later version
''' appends fields. BreakOutRequestPacket instead infers the layout from how many fields arrive. All
''' three methods read or write m_oTxInfo, which must be assigned first, and pass their field arrays
''' to Common.CSVRecord to join or split. Each returns SUCCESS (0) or FAILURE (1) and on failure
''' leaves a message and a code in strErrorMessage and lErrorCode.
''' </summary>
Friend Class TPrConfirmPacket
    Private Const SUCCESS As Integer = 0
    Private Const FAILURE As Integer = 1
    ''' <summary>
    ''' Confirm types that BuildRequestPacket turns into the response-code letters A, D, C and H.
    ''' Any value outside 0 to 3 is sent as "C", like CANCEL. When parsing, any letter other than A,
    ''' D or H comes back as CANCEL.
    ''' </summary>
    Public Const PRPACKET_CONFIRMTYPE_AUTHORISE As Integer = 0
    Public Const PRPACKET_CONFIRMTYPE_DECLINE As Integer = 1
    Public Const PRPACKET_CONFIRMTYPE_CANCEL As Integer = 2
    Public Const PRPACKET_CONFIRMTYPE_ONHOLD As Integer = 3
    ''' <summary>
    ''' Request field counts that BuildRequestPacket picks by protocol version, each a superset of
    ''' the one before. For example, FieldCountv44 adds index 18 and FieldCountv83 adds indexes 22
    ''' and 23. FieldCountv33 equals FLDCNT_REQ (18) and is used only for bConfirmOnPed, whatever
    ''' the version.
    ''' </summary>
    Private Enum ConfirmPacketFieldCount As Integer
        FieldCountv33 = 18
        FieldCountv44 = 19
        FieldCountv47 = 20
        FieldCountv56 = 21
        FieldCountv59 = 22
        FieldCountv83 = 24
    End Enum

    'Request packet fields
    Private Const FLDCNT_REQ As Short = 18
    ''' <summary>
    ''' The confirm-file layout has 28 fields, indexes 0 to FLDID_REQ_EMVAIP (27), and from protocol
    ''' 8.3 two more (FLDID_REQ_FILE_UNIQUECLIENTREFERENCE and FLDID_REQ_FILE_TRANSACTIONFEATURES).
    ''' </summary>
    Private Const FLDCNT_REQ_CONFIRMFILE As Short = 28
    ''' <summary>
    ''' Index of each field in the live request layout. Indexes 0 to 17 are always present. 18 to 23
    ''' exist only as the protocol version allows.
    ''' </summary>
    Private Const FLDID_REQ_CLIENT As Short = 0
    Private Const FLDID_REQ_TRANSREFNO As Short = 1
    Private Const FLDID_REQ_RESPONSECODE As Short = 2
    Private Const FLDID_REQ_AUTHCODE As Short = 3
    Private Const FLDID_REQ_EMVTRANSCRYPTO As Short = 4
    Private Const FLDID_REQ_EMVTVR As Short = 5
    Private Const FLDID_REQ_EMVTSI As Short = 6
    Private Const FLDID_REQ_EMVIAD As Short = 7
    Private Const FLDID_REQ_EMVCID As Short = 8
    Private Const FLDID_REQ_EMVAPPLABEL As Short = 9
    Private Const FLDID_REQ_EMVPREFAPPLABEL As Short = 10
    Private Const FLDID_REQ_EMVAUC As Short = 11
    Private Const FLDID_REQ_EMVTERMCAPS As Short = 12
    Private Const FLDID_REQ_EMVIACDENIAL As Short = 13
    Private Const FLDID_REQ_EMVIACONLINE As Short = 14
    Private Const FLDID_REQ_EMVIACDEFAULT As Short = 15
    Private Const FLDID_REQ_EMVDFNAME As Short = 16
    Private Const FLDID_REQ_CARDCLASS As Short = 17
    Private Const FLDID_REQ_CLOUDREFERENCE As Short = 18
    Private Const FLDID_REQ_EMVISSUERSCRIPTRESULT As Short = 19
    Private Const FLDID_REQ_MERCHANTREFERENCENUMBER As Short = 20
    Private Const FLDID_REQ_CUSTVERIFICATION As Short = 21
    Private Const FLDID_REQ_UNIQUECLIENTREFERENCE As Short = 22
    Private Const FLDID_REQ_TRANSACTIONFEATURES As Short = 23

    ''' <summary>
    ''' These share indexes 22 and 23 with FLDID_REQ_UNIQUECLIENTREFERENCE and
    ''' FLDID_REQ_TRANSACTIONFEATURES. BuildRequestPacket writes them only in its confirm-file
    ''' branch. BreakOutRequestPacket reads them only when at least 28 fields arrive, so the field
    ''' count decides which meaning applies.
    ''' </summary>
    Private Const FLDID_REQ_EMVCRYPTOAMT As Short = 22
    Private Const FLDID_REQ_EMVTERMTRANSDATE As Short = 23
    Private Const FLDID_REQ_EMVUNPREDICTNO As Short = 24
    Private Const FLDID_REQ_EMVAPPVERSION As Short = 25
    Private Const FLDID_REQ_EMVATC As Short = 26
    Private Const FLDID_REQ_EMVAIP As Short = 27

    ''' <summary>
    ''' In the confirm-file layout 22 and 23 hold EMV data, so from protocol 8.3 the client sequence
    ''' number and transaction features follow its EMV data at 28 and 29.
    ''' </summary>
    Private Const FLDID_REQ_FILE_UNIQUECLIENTREFERENCE As Short = 28
    Private Const FLDID_REQ_FILE_TRANSACTIONFEATURES As Short = 29

    ''' <summary>
    ''' Response layout, a different order from the request: only indexes 0 to 2 are required, and
    ''' the EMV values from 3 on arrive for offline authorisation.
    ''' </summary>
    Private Const FLDID_RSP_ONLINEIND As Short = 0
    Private Const FLDID_RSP_REFPHONENO As Short = 1
    Private Const FLDID_RSP_MESSAGE As Short = 2
    Private Const FLDID_RSP_EMVCRYPTOAMT As Short = 3
    Private Const FLDID_RSP_EMVTERMTRANSDATE As Short = 4
    Private Const FLDID_RSP_EMVAUC As Short = 5
    Private Const FLDID_RSP_EMVTERMCAPS As Short = 6
    Private Const FLDID_RSP_EMVIACDENIAL As Short = 7
    Private Const FLDID_RSP_EMVIACONLINE As Short = 8
    Private Const FLDID_RSP_EMVIACDEFAULT As Short = 9
    Private Const FLDID_RSP_EMVDFNAME As Short = 10
    Private Const FLDID_RSP_EMVUNPREDITNO As Short = 11
    Private Const FLDID_RSP_EMVCID As Short = 12
    Private Const FLDID_RSP_EMVIAD As Short = 13
    Private Const FLDID_RSP_EMVAPPVERSION As Short = 14
    Private Const FLDID_RSP_EMVATC As Short = 15
    Private Const FLDID_RSP_EMVAIP As Short = 16


    ''' <summary>
    ''' Set on each failure path and never cleared on success, so after a later successful call they
    ''' still hold the last failure.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    'Application level fields
    Private m_lConfirmType As Integer
    ''' <summary>
    ''' Copied into request fields 0, 1 and 3 by BuildRequestPacket, and overwritten from them by
    ''' BreakOutRequestPacket.
    ''' </summary>
    Private m_strClientID As String = ""
    Private m_lTransRefNo As Integer
    Private m_strAuthCode As String = ""
    Private m_bUsingZenvitoReader As Boolean
    Private m_bFuelTransaction As Boolean

    ''' <summary>
    ''' Must be set before any Build or BreakOut call. Every one of them reads or writes it without
    ''' a null check, so a missing object ends as ERRNO_GENERAL_TRAPPEDERROR.
    ''' </summary>
    Private m_oTxInfo As PRClientTransInfo

    'Constants for returned response code
    Private Const RESPONSECODE_AUTHORISE As String = "A"
    Private Const RESPONSECODE_DECLINE As String = "D"
    Private Const RESPONSECODE_CANCEL As String = "C"
    Private Const RESPONSECODE_ONHOLD As String = "H"

    ''' <summary>
    ''' Online-indicator value in response field 0. Any other text, including empty, is taken as a
    ''' device-generated authorisation.
    ''' </summary>
    Private Const ONLINEIND_ONLINE As String = "O"

    'Properties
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

    Public Property lConfirmType() As Integer
        Get
            lConfirmType = m_lConfirmType
        End Get
        Set(ByVal Value As Integer)
            m_lConfirmType = Value
        End Set
    End Property

    Public Property strClientID() As String
        Get
            strClientID = m_strClientID
        End Get
        Set(ByVal Value As String)
            m_strClientID = Value
        End Set
    End Property

    Public Property lTransRefNo() As Integer
        Get
            lTransRefNo = m_lTransRefNo
        End Get
        Set(ByVal Value As Integer)
            m_lTransRefNo = Value
        End Set
    End Property

    Public Property strAuthCode() As String
        Get
            strAuthCode = m_strAuthCode
        End Get
        Set(ByVal Value As String)
            m_strAuthCode = Value
        End Set
    End Property

    Public Property bUsingZenvitoReader() As Boolean
        Get
            bUsingZenvitoReader = m_bUsingZenvitoReader
        End Get
        Set(ByVal Value As Boolean)
            m_bUsingZenvitoReader = Value
        End Set
    End Property

    Public Property oTxInfo() As PRClientTransInfo
        Get
            ' Replacing this object changes where every Build and BreakOut call reads EMV data and
            ' where the breakouts write parsed values.
            oTxInfo = m_oTxInfo
        End Get
        Set(ByVal Value As PRClientTransInfo)
            m_oTxInfo = Value
        End Set
    End Property

    Public Property bFuelTransaction() As Boolean
        Get
            bFuelTransaction = m_bFuelTransaction
        End Get
        Set(ByVal Value As Boolean)
            m_bFuelTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' A commercial card is sent with card class "C" (a fuel transaction's "P" comes first).
    ''' </summary>
    Public Property bCommercialCard As Boolean

    ''' <summary>
    ''' Used only for its protocol version. BuildRequestPacket reads it on every path except
    ''' bConfirmOnPed without bConfirmFileRequest, and the breakouts never read it.
    ''' </summary>
    Public Property [Session] As PRClientSession

    Public Sub New(ByRef session As PRClientSession)
        ' Stores the session in the auto-property's backing field, so [Session] is available from
        ' construction.
        _Session = session
    End Sub

    '-----------------------------------------------------------------------------------
    Public Function BuildRequestPacket(ByRef strPacket As String, Optional ByVal bConfirmFileRequest As Boolean = False, _
                                       Optional ByVal bConfirmOnPed As Boolean = False) As Integer
        ' One-element placeholder; each branch below redimensions it before any field is written.
        Dim strReqFields(0) As String
        Dim oCsvRecord As Common.CSVRecord
        Dim lNumOfFields As Integer = 0

        Try
            ' Returning FAILURE up front makes every early Exit Function below report failure
            ' without setting it again.
            BuildRequestPacket = FAILURE
            oCsvRecord = New Common.CSVRecord

            If bConfirmFileRequest Then
                ' Confirm-file layout: 28 elements (indexes 0 to 27) whatever the version. For
                ' protocol 8.3 and later it is grown to 30 further down.
                ReDim strReqFields(FLDID_REQ_EMVAIP)
                lNumOfFields = FLDCNT_REQ_CONFIRMFILE
            Else
                If bConfirmOnPed Then
                    ' bConfirmOnPed wins over the protocol version: always 18 fields, indexes 0 to
                    ' 17, and the version-dependent fields below are skipped.
                    lNumOfFields = ConfirmPacketFieldCount.FieldCountv33
                ElseIf [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_3 Then
                    'if bConfirmOnPed is not true and the protocol is Version 8.3 or higher
                    lNumOfFields = ConfirmPacketFieldCount.FieldCountv83
                ElseIf [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_9 Then
                    'if bConfirmOnPed is not true and the protocol is Version 5.9 or higher
                    lNumOfFields = ConfirmPacketFieldCount.FieldCountv59
                ElseIf [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                    'if bConfirmOnPed is not true and the protocol is Version 5.6 or higher
                    lNumOfFields = ConfirmPacketFieldCount.FieldCountv56
                ElseIf [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_7 Then
                    'if bConfirmOnPed is not true and the protocol is Version 4.7 or higher
                    lNumOfFields = ConfirmPacketFieldCount.FieldCountv47
                ElseIf [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4 Then
                    'if bConfirmOnPed is not true and the protocol is Version 4.4 or higher
                    lNumOfFields = ConfirmPacketFieldCount.FieldCountv44
                Else
                    'if bConfirmOnPed is not true and the protocol is older than Version 4.4
                    lNumOfFields = FLDCNT_REQ
                End If

                ' The upper bound is the count minus one, e.g. 24 fields for version 8.3 gives
                ' indexes 0 to 23.
                ReDim strReqFields(lNumOfFields - 1)
            End If

            ' Fields 0 to 3 sit at the same indexes in every layout.
            strReqFields(FLDID_REQ_CLIENT) = m_strClientID
            ' The integer is stored as its decimal text through implicit conversion, so 1234
            ' becomes "1234".
            strReqFields(FLDID_REQ_TRANSREFNO) = m_lTransRefNo

            'Map response code
            Select Case m_lConfirmType
                ' For example, m_lConfirmType = 3 puts "H" in field 2. An unassigned type keeps
                ' the default 0 and sends "A".
                Case PRPACKET_CONFIRMTYPE_AUTHORISE
                    strReqFields(FLDID_REQ_RESPONSECODE) = RESPONSECODE_AUTHORISE
                Case PRPACKET_CONFIRMTYPE_DECLINE
                    strReqFields(FLDID_REQ_RESPONSECODE) = RESPONSECODE_DECLINE
                Case PRPACKET_CONFIRMTYPE_ONHOLD
                    strReqFields(FLDID_REQ_RESPONSECODE) = RESPONSECODE_ONHOLD
                Case Else
                    ' CANCEL (2) and any unrecognised type both land here.
                    strReqFields(FLDID_REQ_RESPONSECODE) = RESPONSECODE_CANCEL
            End Select

            strReqFields(FLDID_REQ_AUTHCODE) = m_strAuthCode
            If Not bConfirmFileRequest Then
                ' With bUsingZenvitoReader, only the application label is taken from oTxInfo and
                ' the rest of this EMV block is sent empty.
                If bUsingZenvitoReader Then
                    ' Only the application label is real data in this branch, and the card class
                    ' is set just below. Fields 4 to 8 and 10 to 16 go out as empty strings.
                    strReqFields(FLDID_REQ_EMVTRANSCRYPTO) = ""
                    strReqFields(FLDID_REQ_EMVTVR) = ""
                    strReqFields(FLDID_REQ_EMVTSI) = ""
                    strReqFields(FLDID_REQ_EMVIAD) = ""
                    strReqFields(FLDID_REQ_EMVCID) = ""
                    strReqFields(FLDID_REQ_EMVAPPLABEL) = m_oTxInfo.strEmvApplicationLabel
                    strReqFields(FLDID_REQ_EMVPREFAPPLABEL) = ""
                    strReqFields(FLDID_REQ_EMVAUC) = ""
                    strReqFields(FLDID_REQ_EMVTERMCAPS) = ""
                    strReqFields(FLDID_REQ_EMVIACDENIAL) = ""
                    strReqFields(FLDID_REQ_EMVIACONLINE) = ""
                    strReqFields(FLDID_REQ_EMVIACDEFAULT) = ""
                    strReqFields(FLDID_REQ_EMVDFNAME) = ""
                Else
                    ' Full EMV block from the transaction info, indexes 4 to 16.
                    strReqFields(FLDID_REQ_EMVTRANSCRYPTO) = m_oTxInfo.strEmvTransCryptogram
                    strReqFields(FLDID_REQ_EMVTVR) = m_oTxInfo.strEmvTvr
                    strReqFields(FLDID_REQ_EMVTSI) = m_oTxInfo.strEmvTsi
                    strReqFields(FLDID_REQ_EMVIAD) = m_oTxInfo.strEmvIad
                    strReqFields(FLDID_REQ_EMVCID) = m_oTxInfo.strEmvCid
                    strReqFields(FLDID_REQ_EMVAPPLABEL) = m_oTxInfo.strEmvApplicationLabel
                    strReqFields(FLDID_REQ_EMVPREFAPPLABEL) = m_oTxInfo.strEmvPreferredApplicationLabel
                    strReqFields(FLDID_REQ_EMVAUC) = m_oTxInfo.strEmvAuc
                    strReqFields(FLDID_REQ_EMVTERMCAPS) = m_oTxInfo.strEmvTerminalCapabilities
                    strReqFields(FLDID_REQ_EMVIACDENIAL) = m_oTxInfo.strEmvIacDenial
                    strReqFields(FLDID_REQ_EMVIACONLINE) = m_oTxInfo.strEmvIacOnline
                    strReqFields(FLDID_REQ_EMVIACDEFAULT) = m_oTxInfo.strEmvIacDefault
                    strReqFields(FLDID_REQ_EMVDFNAME) = m_oTxInfo.strEmvDfName
                    strReqFields(FLDID_REQ_CARDCLASS) = IIf(bFuelTransaction, "P", IIf(bCommercialCard, "C", ""))
                End If

                ' The card class is "P" for a fuel transaction, "C" for a commercial card and empty otherwise, whichever
                ' reader branch ran.
                strReqFields(FLDID_REQ_CARDCLASS) = IIf(bFuelTransaction, "P", IIf(bCommercialCard, "C", ""))

                ' The version checks are cumulative because each uses >=, so a newer protocol
                ' fills every older field too. For example, version 5.6 gives 21 fields: 18 empty,
                ' 19 the issuer script result, 20 the merchant reference.
                If Not bConfirmOnPed Then
                    If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4 Then
                        ' Between 4.4 and 4.7 field 18 is "0". From 4.7 the next block overwrites
                        ' it with an empty string.
                        strReqFields(FLDID_REQ_CLOUDREFERENCE) = "0"
                    End If

                    'This is Protocol V1.4 data
                    If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_7 Then
                        ' Index 19 exists only from 4.7, matching FieldCountv47 (20 fields).
                        strReqFields(FLDID_REQ_CLOUDREFERENCE) = ""
                        strReqFields(FLDID_REQ_EMVISSUERSCRIPTRESULT) = m_oTxInfo.strEmvissuerScriptResult
                    End If

                    'This is Protocol V2.3 data
                    If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                        ' A merchant reference of exactly "0" goes out empty. Any other value,
                        ' including empty, is passed through.
                        If m_oTxInfo.MerchantReferenceNumber = "0" Then
                            strReqFields(FLDID_REQ_MERCHANTREFERENCENUMBER) = ""
                        Else
                            strReqFields(FLDID_REQ_MERCHANTREFERENCENUMBER) = m_oTxInfo.MerchantReferenceNumber
                        End If
                    End If

                    'This is Protocol V2.6 data
                    If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_9 Then
                        ' Field 21 carries the verification method as text from
                        ' TPRPayLoadPacket.GetCvmTypeStr. BreakOutRequestPacket turns it back with
                        ' GetCvmTypeId.
                        strReqFields(FLDID_REQ_CUSTVERIFICATION) = TPRPayLoadPacket.GetCvmTypeStr(oTxInfo.lCustomerVerification)
                    End If

                    'This is Protocol V5.0 data
                    If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_3 Then
                        ' Indexes 22 and 23 exist only in the 24-field 8.3 layout. The
                        ' confirm-file layout moves these two values to 28 and 29.
                        strReqFields(FLDID_REQ_UNIQUECLIENTREFERENCE) = m_oTxInfo.strClientSequenceNumber
                        strReqFields(FLDID_REQ_TRANSACTIONFEATURES) = m_oTxInfo.TransactionFeatures
                    End If
                End If
            Else
                'construct confirm payload packet if acknowledgment is given by a file
                strReqFields(FLDID_REQ_EMVTRANSCRYPTO) = m_oTxInfo.strEmvTransCryptogram
                strReqFields(FLDID_REQ_EMVTVR) = m_oTxInfo.strEmvTvr
                strReqFields(FLDID_REQ_EMVTSI) = m_oTxInfo.strEmvTsi
                strReqFields(FLDID_REQ_EMVIAD) = m_oTxInfo.strEmvIad
                strReqFields(FLDID_REQ_EMVCID) = m_oTxInfo.strEmvCid
                strReqFields(FLDID_REQ_EMVAPPLABEL) = m_oTxInfo.strEmvApplicationLabel
                strReqFields(FLDID_REQ_EMVPREFAPPLABEL) = m_oTxInfo.strEmvPreferredApplicationLabel
                strReqFields(FLDID_REQ_EMVAUC) = m_oTxInfo.strEmvAuc
                strReqFields(FLDID_REQ_EMVTERMCAPS) = m_oTxInfo.strEmvTerminalCapabilities
                strReqFields(FLDID_REQ_EMVIACDENIAL) = m_oTxInfo.strEmvIacDenial
                strReqFields(FLDID_REQ_EMVIACONLINE) = m_oTxInfo.strEmvIacOnline
                strReqFields(FLDID_REQ_EMVIACDEFAULT) = m_oTxInfo.strEmvIacDefault
                strReqFields(FLDID_REQ_EMVDFNAME) = m_oTxInfo.strEmvDfName
                strReqFields(FLDID_REQ_CARDCLASS) = IIf(bFuelTransaction, "P", IIf(bCommercialCard, "C", ""))

                ' Confirm-file-only EMV values at 22 to 27. They take the indexes the live layout
                ' uses for the client sequence number and transaction features.
                strReqFields(FLDID_REQ_EMVCRYPTOAMT) = m_oTxInfo.strEmvCryptogramAmount
                strReqFields(FLDID_REQ_EMVTERMTRANSDATE) = m_oTxInfo.strEmvTerminalTransDate
                strReqFields(FLDID_REQ_EMVUNPREDICTNO) = m_oTxInfo.strEmvUnpredictableNumber
                strReqFields(FLDID_REQ_EMVAPPVERSION) = m_oTxInfo.strEmvAppVersion
                strReqFields(FLDID_REQ_EMVATC) = m_oTxInfo.strEmvAtc
                strReqFields(FLDID_REQ_EMVAIP) = m_oTxInfo.strEmvAip

                'This is Protocol V1.1 data
                If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4 Then
                    ' In the file layout indexes 18 to 21 are written only when the version
                    ' reaches each threshold. Below 4.4 none of them gets a value here.
                    strReqFields(FLDID_REQ_CLOUDREFERENCE) = "0"
                End If

                'This is Protocol V1.4 data
                If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_7 Then
                    strReqFields(FLDID_REQ_CLOUDREFERENCE) = ""
                    strReqFields(FLDID_REQ_EMVISSUERSCRIPTRESULT) = m_oTxInfo.strEmvissuerScriptResult
                End If

                'This is Protocol V2.3 data
                If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                    If m_oTxInfo.MerchantReferenceNumber = "0" Then
                        strReqFields(FLDID_REQ_MERCHANTREFERENCENUMBER) = ""
                    Else
                        strReqFields(FLDID_REQ_MERCHANTREFERENCENUMBER) = m_oTxInfo.MerchantReferenceNumber
                    End If
                End If

                'This is Protocol V2.6 data
                If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_9 Then
                    strReqFields(FLDID_REQ_CUSTVERIFICATION) = TPRPayLoadPacket.GetCvmTypeStr(oTxInfo.lCustomerVerification)
                End If

                'This is Protocol V5.0 data
                If [Session].Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_3 Then
                    ' ReDim Preserve keeps indexes 0 to 27 and adds 28 and 29. The count becomes
                    ' 30 so BuildPacket includes both new fields.
                    ReDim Preserve strReqFields(FLDID_REQ_FILE_TRANSACTIONFEATURES)
                    lNumOfFields = FLDID_REQ_FILE_TRANSACTIONFEATURES + 1
                    strReqFields(FLDID_REQ_FILE_UNIQUECLIENTREFERENCE) = m_oTxInfo.strClientSequenceNumber
                    strReqFields(FLDID_REQ_FILE_TRANSACTIONFEATURES) = m_oTxInfo.TransactionFeatures
                End If
            End If

            ' Cleared first so a failed build does not hand back stale text in the ByRef argument.
            strPacket = ""
            ' A True result from BuildPacket marks failure here, so the success path is the one
            ' that falls through.
            If oCsvRecord.BuildPacket(strReqFields, lNumOfFields, strPacket) Then
                m_strErrorMessage = "Error building Confirm Transaction request packet"
                m_lErrorCode = ERRNO_PRCONFIRMTX_BUILDPACKET

                Exit Function
            End If

            BuildRequestPacket = SUCCESS
            Exit Function

        Catch ex As Exception
            ' Any exception, including one from reading a missing m_oTxInfo or [Session], ends
            ' here with the trapped-error code.
            m_strErrorMessage = "TPRConfirmPacket.BuildRequestPacket() failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildRequestPacket = FAILURE
        End Try
    End Function

    '-----------------------------------------------------------------------------------
    Public Function BreakOutRequestPacket(ByVal strPacket As String) As Integer
        ' Placeholder passed to BreakOutFields, which sets the array and the field count.
        Dim strReqFields(0) As String
        Dim lNumOfFields As Int16

        Try
            ' Returning FAILURE first means both validation exits below report failure.
            BreakOutRequestPacket = FAILURE
            Dim oCSVRecord As New Common.CSVRecord

            ' As in BuildRequestPacket, a True result from the CSV helper means the split failed.
            If oCSVRecord.BreakOutFields(strReqFields, lNumOfFields, strPacket) Then
                m_lErrorCode = ERRNO_PRCONFIRMTX_BREAKCONFIRMREQUEST
                m_strErrorMessage = "Error breaking out Confirm transaction request packet"

                Exit Function
            End If

            ' At least 17 fields (indexes 0 to 16) are required. A 17-field packet passes, but the
            ' card class at index 17 is then not read and m_bFuelTransaction keeps its old value.
            If lNumOfFields < FLDID_REQ_CARDCLASS Then
                m_lErrorCode = ERRNO_PRCONFIRMTX_TOOFEWFIELDSREQUESTPACKET
                m_strErrorMessage = "Too few fields in Confirm Transaction request packet"

                Exit Function
            End If

            ' Once the check above has passed there are at least 17 fields, so this guard and
            ' those for indexes up to 16 always hold.
            If lNumOfFields > FLDID_REQ_RESPONSECODE Then
                Select Case strReqFields(FLDID_REQ_RESPONSECODE)
                    Case RESPONSECODE_AUTHORISE
                        m_lConfirmType = PRPACKET_CONFIRMTYPE_AUTHORISE
                    Case RESPONSECODE_DECLINE
                        m_lConfirmType = PRPACKET_CONFIRMTYPE_DECLINE
                    Case RESPONSECODE_ONHOLD
                        m_lConfirmType = PRPACKET_CONFIRMTYPE_ONHOLD
                    Case Else
                        ' Any letter other than A, D or H, including an empty field, is read as
                        ' CANCEL.
                        m_lConfirmType = PRPACKET_CONFIRMTYPE_CANCEL
                End Select
            End If

            If lNumOfFields > FLDID_REQ_CLIENT Then m_strClientID = strReqFields(FLDID_REQ_CLIENT)
            ' The reference arrives as text and is converted with Common.TextUtils.ConvertToInt.
            If lNumOfFields > FLDID_REQ_TRANSREFNO Then m_lTransRefNo = Common.TextUtils.ConvertToInt(strReqFields(FLDID_REQ_TRANSREFNO))
            If lNumOfFields > FLDID_REQ_AUTHCODE Then m_strAuthCode = strReqFields(FLDID_REQ_AUTHCODE)

            ' Only "P" sets the fuel flag. "C" leaves bCommercialCard untouched and gives
            ' m_bFuelTransaction = False, like an empty field.
            If lNumOfFields > FLDID_REQ_CARDCLASS Then m_bFuelTransaction = IIf(strReqFields(FLDID_REQ_CARDCLASS) = "P", True, False)

            'Read EMV fields if present
            If lNumOfFields > FLDID_REQ_EMVTRANSCRYPTO Then m_oTxInfo.strEmvTransCryptogram = strReqFields(FLDID_REQ_EMVTRANSCRYPTO)
            If lNumOfFields > FLDID_REQ_EMVTVR Then m_oTxInfo.strEmvTvr = strReqFields(FLDID_REQ_EMVTVR)
            If lNumOfFields > FLDID_REQ_EMVTSI Then m_oTxInfo.strEmvTsi = strReqFields(FLDID_REQ_EMVTSI)
            If lNumOfFields > FLDID_REQ_EMVIAD Then m_oTxInfo.strEmvIad = strReqFields(FLDID_REQ_EMVIAD)
            If lNumOfFields > FLDID_REQ_EMVCID Then m_oTxInfo.strEmvCid = strReqFields(FLDID_REQ_EMVCID)
            If lNumOfFields > FLDID_REQ_EMVAPPLABEL Then m_oTxInfo.strEmvApplicationLabel = strReqFields(FLDID_REQ_EMVAPPLABEL)
            If lNumOfFields > FLDID_REQ_EMVPREFAPPLABEL Then m_oTxInfo.strEmvPreferredApplicationLabel = strReqFields(FLDID_REQ_EMVPREFAPPLABEL)
            If lNumOfFields > FLDID_REQ_EMVAUC Then m_oTxInfo.strEmvAuc = strReqFields(FLDID_REQ_EMVAUC)
            If lNumOfFields > FLDID_REQ_EMVTERMCAPS Then m_oTxInfo.strEmvTerminalCapabilities = strReqFields(FLDID_REQ_EMVTERMCAPS)
            If lNumOfFields > FLDID_REQ_EMVIACDENIAL Then m_oTxInfo.strEmvIacDenial = strReqFields(FLDID_REQ_EMVIACDENIAL)
            If lNumOfFields > FLDID_REQ_EMVIACONLINE Then m_oTxInfo.strEmvIacOnline = strReqFields(FLDID_REQ_EMVIACONLINE)
            If lNumOfFields > FLDID_REQ_EMVIACDEFAULT Then m_oTxInfo.strEmvIacDefault = strReqFields(FLDID_REQ_EMVIACDEFAULT)
            If lNumOfFields > FLDID_REQ_EMVDFNAME Then m_oTxInfo.strEmvDfName = strReqFields(FLDID_REQ_EMVDFNAME)

            ' Indexes 22 to 27 are read as confirm-file EMV data only from the confirm-file
            ' layout, the one of at least 28 fields. A shorter packet has the protocol V5.0 data at
            ' 22 and 23.
            If lNumOfFields >= FLDCNT_REQ_CONFIRMFILE Then
                m_oTxInfo.strEmvCryptogramAmount = strReqFields(FLDID_REQ_EMVCRYPTOAMT)
                m_oTxInfo.strEmvTerminalTransDate = strReqFields(FLDID_REQ_EMVTERMTRANSDATE)
                m_oTxInfo.strEmvUnpredictableNumber = strReqFields(FLDID_REQ_EMVUNPREDICTNO)
                m_oTxInfo.strEmvAppVersion = strReqFields(FLDID_REQ_EMVAPPVERSION)
                m_oTxInfo.strEmvAtc = strReqFields(FLDID_REQ_EMVATC)
                m_oTxInfo.strEmvAip = strReqFields(FLDID_REQ_EMVAIP)
            End If

            'This is Protocol V1.4 data
            If lNumOfFields > FLDID_REQ_EMVISSUERSCRIPTRESULT Then m_oTxInfo.strEmvissuerScriptResult = strReqFields(FLDID_REQ_EMVISSUERSCRIPTRESULT)

            'This is Protocol V2.3 data
            If lNumOfFields > FLDID_REQ_MERCHANTREFERENCENUMBER Then m_oTxInfo.MerchantReferenceNumber = strReqFields(FLDID_REQ_MERCHANTREFERENCENUMBER)

            'This is Protocol V2.6 data
            If lNumOfFields > FLDID_REQ_CUSTVERIFICATION Then m_oTxInfo.lCustomerVerification = TPRPayLoadPacket.GetCvmTypeId(strReqFields(FLDID_REQ_CUSTVERIFICATION))
            'This is Protocol V5.0 data
            If lNumOfFields < FLDCNT_REQ_CONFIRMFILE Then
                ' Live layout, 27 fields or fewer. For example, a 24-field 8.3 packet supplies
                ' both values from 22 and 23, while a 23-field packet supplies only the sequence
                ' number.
                If lNumOfFields > FLDID_REQ_UNIQUECLIENTREFERENCE Then m_oTxInfo.strClientSequenceNumber = strReqFields(FLDID_REQ_UNIQUECLIENTREFERENCE)
                If lNumOfFields > FLDID_REQ_TRANSACTIONFEATURES Then m_oTxInfo.TransactionFeatures = strReqFields(FLDID_REQ_TRANSACTIONFEATURES)
            Else
                ' Confirm-file layout of 28 fields or more. The values are read from 28 and 29
                ' only when the packet was grown to 29 or 30 fields, as BuildRequestPacket does
                ' from protocol 8.3.
                If lNumOfFields > FLDID_REQ_FILE_UNIQUECLIENTREFERENCE Then m_oTxInfo.strClientSequenceNumber = strReqFields(FLDID_REQ_FILE_UNIQUECLIENTREFERENCE)
                If lNumOfFields > FLDID_REQ_FILE_TRANSACTIONFEATURES Then m_oTxInfo.TransactionFeatures = strReqFields(FLDID_REQ_FILE_TRANSACTIONFEATURES)
            End If

            ' Parsed values now sit in this object's fields and in m_oTxInfo, which the caller
            ' reads back.
            BreakOutRequestPacket = SUCCESS
            Exit Function

        Catch ex As Exception
            ' Exceptions, such as a missing m_oTxInfo, are reported with the trapped-error code.
            m_strErrorMessage = "TPRConfirmPacket.BreakoutRequestPacket() failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutRequestPacket = FAILURE
        End Try
    End Function

    '----------------------------------------------------------------------
    Public Function BreakOutResponsePacket(strPacket As String) As Integer
        ' Placeholder filled by BreakOutFields with the response fields.
        Dim strRspFields(0) As String
        Dim lNumOfFields As Int16
        Dim oCSVRecord As Common.CSVRecord

        Try
            BreakOutResponsePacket = FAILURE
            oCSVRecord = New Common.CSVRecord

            ' A True result from BreakOutFields means the response could not be split.
            If oCSVRecord.BreakOutFields(strRspFields, lNumOfFields, strPacket) Then
                m_strErrorMessage = "Error breaking out Confirm Transaction response packet"
                m_lErrorCode = ERRNO_PRCONFIRMTX_BREAKOUTPACKET

                Exit Function
            End If

            ' Fields 0 to 2 are required, so a two-field response fails here. Three fields are
            ' enough for an online result.
            If lNumOfFields < FLDID_RSP_MESSAGE + 1 Then
                m_strErrorMessage = "Too few fields in Confirm Transaction response packet"
                m_lErrorCode = ERRNO_PRCONFIRMTX_TOOFEWFIELDS

                Exit Function
            End If

            'Populate a transaction info object
            'Update outgoing fields

            m_oTxInfo.lAuthSource = If(strRspFields(FLDID_RSP_ONLINEIND) = ONLINEIND_ONLINE, _
                                       PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_ONLINEAUTH, _
                                       PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH)

            m_oTxInfo.strRefTelNo = strRspFields(FLDID_RSP_REFPHONENO)
            m_oTxInfo.strMessage = strRspFields(FLDID_RSP_MESSAGE)

            'Support offline auth
            If lNumOfFields > FLDID_RSP_EMVCRYPTOAMT Then
                ' The EMV block from index 3 through 15 is read once a fourth field is present.
                ' The AIP at 16 is read only when a 17th field exists.
                m_oTxInfo.strEmvCryptogramAmount = strRspFields(FLDID_RSP_EMVCRYPTOAMT)
                m_oTxInfo.strEmvTerminalTransDate = strRspFields(FLDID_RSP_EMVTERMTRANSDATE)
                m_oTxInfo.strEmvAuc = strRspFields(FLDID_RSP_EMVAUC)
                m_oTxInfo.strEmvTerminalCapabilities = strRspFields(FLDID_RSP_EMVTERMCAPS)
                m_oTxInfo.strEmvIacDenial = strRspFields(FLDID_RSP_EMVIACDENIAL)
                m_oTxInfo.strEmvIacOnline = strRspFields(FLDID_RSP_EMVIACONLINE)
                m_oTxInfo.strEmvIacDefault = strRspFields(FLDID_RSP_EMVIACDEFAULT)
                m_oTxInfo.strEmvDfName = strRspFields(FLDID_RSP_EMVDFNAME)
                m_oTxInfo.strEmvUnpredictableNumber = strRspFields(FLDID_RSP_EMVUNPREDITNO)
                m_oTxInfo.strEmvCid = strRspFields(FLDID_RSP_EMVCID)
                m_oTxInfo.strEmvIad = strRspFields(FLDID_RSP_EMVIAD)
                m_oTxInfo.strEmvAppVersion = strRspFields(FLDID_RSP_EMVAPPVERSION)
                m_oTxInfo.strEmvAtc = strRspFields(FLDID_RSP_EMVATC)
                If lNumOfFields > FLDID_RSP_EMVAIP Then m_oTxInfo.strEmvAip = strRspFields(FLDID_RSP_EMVAIP)
            End If

            ' On success m_oTxInfo holds the authorisation source, referral number, message and
            ' any EMV values copied above.
            BreakOutResponsePacket = SUCCESS
            Exit Function

        Catch ex As Exception
            ' Any exception raised while reading the fields or writing to m_oTxInfo is reported
            ' with the trapped-error code.
            m_strErrorMessage = "PRConfirmPacket.BreakOutResponsePacket() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutResponsePacket = FAILURE
        End Try
    End Function

End Class
