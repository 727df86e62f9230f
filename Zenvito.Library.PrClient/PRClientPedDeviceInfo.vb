Imports Zenvito.Library.Common

' CLASS:    PRClientPedDeviceIno
' PURPOSE: A class to handle Pin Entry Device info request
Public Class PRClientPedDeviceInfo

#Region "MEMBER VARIABLES"
    '----------------------------------------------------------
    '- Private member variables
    '----------------------------------------------------------
    '
    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession
    ''' <summary>
    ''' These stay empty until a reply is parsed successfully.
    ''' </summary>
    Private _serialNumber As String = ""
    Private _ptid As String = ""
    ''' <summary>
    ''' Filled only when the protocol version is 8.0 or later. Otherwise it keeps its previous
    ''' value.
    ''' </summary>
    Private _smartManagerVersion As String = ""
    '- Private constants
    '
    Private Const RESPONSE_FIELDCOUNT_V1 As Integer = 2
    Private Const RESPONSE_FIELDCOUNT_V2 As Integer = 3
    Private Const FLDID_REQ_PEDBEEP As Integer = 0
    Private Const FLDID_RSP_SERIALNUMBER As Integer = 0
    Private Const FLDID_RSP_PTID As Integer = 1
    Private Const FLDID_RSP_SMARTMANAGERVERSION As Integer = 2
#End Region

#Region "ENUMERATIONS"
    'ENUMERATION:   RequestFieldCount
    ' PURPOSE:       Enumeration of the field count for a request.
    Private Enum RequestFieldCount As Integer
        ''' <summary>
        ''' A device-info request carries one field, the beep flag.
        ''' </summary>
        FieldCount_v80 = 1
    End Enum
#End Region

    '----------------------------------------------------------
    '- Constructor(s)
    '----------------------------------------------------------
    '
    Public Sub New(ByRef session As PRClientSession)

        ' A Nothing session is accepted here and rejected with 30003 in ProcessDeviceInfo.
        Me._session = session

    End Sub

    '----------------------------------------------------------
    '- Functions
    '----------------------------------------------------------
    '
    ' FUNCTION:     BuildPayload()
    ' PURPOSE:      Builds a PED Device info payload field for a PED Device info request
    Private Function BuildPayload(ByRef payload As String) As Integer
        Dim functionReturnValue As Integer = 1               'Assume failure
        Dim arrayFields() As String = {}
        Dim oRec As New CSVRecord
        Dim fieldCount As Integer = RequestFieldCount.FieldCount_v80
        ' Below protocol 9.0 no fields are built. payload keeps whatever the caller passed, and
        ' the result stays 1.
        If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_0 Then
            ' ReDim(1) allocates indices 0 and 1. Only index 0 is set, and BuildPacket is told
            ' there is one field.
            ReDim arrayFields(fieldCount)
            payload = ""
            ' The beep setting is sent as "1" or "0".
            If _session.Parameters.bPedBeep Then
                arrayFields(FLDID_REQ_PEDBEEP) = "1"
            Else
                arrayFields(FLDID_REQ_PEDBEEP) = "0"
            End If
            ' Build CSV record
            oRec.BuildPacket(arrayFields, fieldCount, payload)
            functionReturnValue = 0
        End If
        Return functionReturnValue
    End Function

    ' FUNCTION:     BreakOutPayLoad()
    ' PURPOSE:      Breaks out a PED Device info response payload field and checks the response code
    Private Function BreakOutPayload(ByVal payload As String) As Integer
        Dim functionReturnValue As Integer = 1             'Assume failure
        Dim oRec As New CSVRecord
        Dim fields() As String = {}
        Dim numberOfFields As Integer = 0
        Dim expectedFieldCount As Integer = 0
        ' The field count required depends on the session's protocol version at the time of
        ' parsing.
        If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
            ' Smartmanager Version >= 8.0 returns a serial number, ptid and version
            expectedFieldCount = RESPONSE_FIELDCOUNT_V2
        Else
            ' Smartmanager Version < 8.0 just returns serial number and ptid
            expectedFieldCount = RESPONSE_FIELDCOUNT_V1
        End If
        oRec.BreakOutFields(fields, numberOfFields, payload)
        ' Too few fields is a failure. Extra fields are ignored.
        If numberOfFields < expectedFieldCount Then
            ' The caller logs this failure again, so it can appear more than once in the log.
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_PEDDEVICEINFO_INVALIDFIELDCOUNT, "Invalid number of fields in ped devioe info response packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in ped devioe info response packet"
            _errorInfo.ErrorNumber = ERRNO_PEDDEVICEINFO_INVALIDFIELDCOUNT
        Else
            ' Get the serial number and ptid of the ped
            _serialNumber = fields(FLDID_RSP_SERIALNUMBER)
            _ptid = fields(FLDID_RSP_PTID)
            ' The third field is read only under the same version test that required three fields,
            ' so the index is in range.
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                ' Smartmanager Version >= 8.0 returns version of SM too
                _smartManagerVersion = fields(FLDID_RSP_SMARTMANAGERVERSION)
            End If
            functionReturnValue = 0
        End If
        Return functionReturnValue
    End Function

    ' FUNCTION:     ProcessDeviceInfo
    ' PURPOSE:      Takes the required fields and composes and sends a Ped device info request
    '               to the PayRouter server.
    Public Function ProcessDeviceInfo() As Integer
        Dim functionReturnValue As Integer = 1
        Try
            ' Unlike the referral and admin requests, there is no login check, only session and
            ' connection.
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                _errorInfo = New ErrorInfo
                'Copy error info returned from client (low level Comms object)
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            Else
                ' The configured version is saved so it can be restored after the temporary
                ' switch.
                Dim version As ProtocolVersion = _session.Parameters.lSmProtocolVersion
                ' The session's Parameters are changed during the call, so other users of the same
                ' session see v7_2 while the first attempt runs.
                If _session.Parameters.lSmProtocolVersion.Version < ProtocolVersion.SupportedVersions.v8_0 Then
                    ' first try to get pedinfo as protocol v7_2
                    _session.Parameters.lSmProtocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.v7_2)
                    functionReturnValue = ProcessPedReqInfo()
                    ' ProcessPedReqInfo catches its own exceptions and returns 1, so this restore
                    ' runs after every first attempt.
                    _session.Parameters.lSmProtocolVersion = New ProtocolVersion(version.Version)
                    ' The retry runs only on failure. Its error info replaces that of the first
                    ' attempt, and each attempt logs separately.
                    If functionReturnValue = 1 Then
                        ' If this doesn't work retry with the configured protocol version
                        functionReturnValue = ProcessPedReqInfo()
                    End If
                Else
                    functionReturnValue = ProcessPedReqInfo()
                End If
            End If
            ' Failures logged by ProcessPedReqInfo are logged again here.
            If functionReturnValue = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
            Return functionReturnValue
        Catch ex As Exception
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientPedDeviceInfo.ProcessDeviceInfo() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function


    Private Function ProcessPedReqInfo() As Integer
        Dim functionReturnValue As Integer = 1
        Dim pktHdrObj As TPRHeaderPkt
        Dim pktPayload As String = ""
        Dim pktReply As String = ""
        Dim pktReplyPayload As String = ""
        'will be used to store BreakOutPacket's second outputparameter.
        Dim strErrMessageDecoded As String = ""

        Try
            pktHdrObj = New TPRHeaderPkt(_session)
            ' The return value is ignored. Below protocol 9.0 the request goes out with the
            ' still-empty pktPayload.
            BuildPayload(pktPayload)
            'Set the packet type and store the payload
            pktHdrObj.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO
            pktHdrObj.lPayLoadLength = VB6Wrapper.Len(pktPayload)
            pktHdrObj.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            pktHdrObj.lAttempt = 1
            pktHdrObj.lPktErrorCode = 0
            ' Client and merchant ids are left blank for this request, unlike the referral and
            ' admin requests.
            pktHdrObj.strClientId = ""
            pktHdrObj.strMerchantId = ""
            Dim transInfo As PRClientTransInfo

            ' Build the full request packet including the header
            If pktHdrObj.BuildPacket(pktReply, False) <> 0 Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = pktHdrObj.strErrorMessage
                _errorInfo.ErrorNumber = pktHdrObj.lErrorCode
            Else
                ' Perform send and receive
                transInfo = Nothing
                ' The request header is built into pktReply and then overwritten by the reply
                ' header.
                If _session.SendAndReceive( _
                      TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO, _
                      TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                      pktReply + pktPayload, _
                      pktReply, pktReplyPayload, True, transInfo) <> 0 Then
                    ' On send failure the error is taken from the session, not the header object.
                    _errorInfo = New ErrorInfo
                    'Copy error info returned from client (low level Comms object)
                    _errorInfo.ErrorMessage = _session.strErrorMessage
                    _errorInfo.ErrorNumber = _session.lErrorCode
                Else
                    ' Break open the header for the reply - mainly to determine the packet type
                    If pktHdrObj.BreakOutPacket(pktReply) <> 0 Then
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = pktHdrObj.strErrorMessage
                        _errorInfo.ErrorNumber = pktHdrObj.lErrorCode
                    Else
                        Select Case pktHdrObj.lPacketType
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                _errorInfo = New ErrorInfo
                                ' an error packet was sent back to the client by PayRouter - cancel the transaction locally
                                ' Break open the ErrorMessage to get the error number and error string
                                If _session.BreakoutErrorMessage(pktReplyPayload, strErrMessageDecoded) <> 0 Then
                                    _errorInfo.ErrorMessage = _session.strErrorMessage
                                    _errorInfo.ErrorNumber = _session.lErrorCode
                                Else
                                    ' return the actual error that occured.
                                    _errorInfo.ErrorNumber = pktHdrObj.lPktErrorCode
                                    _errorInfo.ErrorMessage = strErrMessageDecoded
                                End If
                                _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                ' Server has requested the client disconnect
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDEVICEINFO
                                ' Expected type of packet
                                functionReturnValue = BreakOutPayload(pktReplyPayload)
                            Case Else
                                ' Send back and error and ignore the packet
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                        End Select
                    End If
                End If
            End If

            ' Log any errors
            If functionReturnValue = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
            Return functionReturnValue
        Catch ex As Exception
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientPedDeviceInfo.ProcessPedReqInfo() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    '----------------------------------------------------------
    '- Properties
    '----------------------------------------------------------
    '
    ' FUNCTION:     ErrorInformation
    ' PURPOSE:      Returns the error information
    ' RETURNS:      A copy of the errot information class
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then Return New ErrorInfo
            Return _errorInfo.GetCopy()
        End Get
    End Property

    Public ReadOnly Property PtId() As String
        Get
            Return _ptid
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return _serialNumber
        End Get
    End Property

    ''' <summary>
    ''' A caller's value is kept until a successful parse at protocol 8.0 or later overwrites it.
    ''' </summary>
    Public Property SmartManagerVersion() As String
        Get
            Return _smartManagerVersion
        End Get
        Set(ByVal value As String)
            _smartManagerVersion = value
        End Set
    End Property

End Class
