Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices.Marshal
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption

''' <summary>
''' PRClientSession holds the live state of one PayRouter client session and is exposed to COM under
''' the three identifiers below. A caller creates it, calls StartClient or a one-shot entry point
''' such as GenerateEncryptionKeyFile, and later calls StopClient. In between, the helper objects
''' built by CreateObjects get Me and use the Friend members to read and write the session's keys,
''' login identity, status and parameters.
''' </summary>
<ComClass(PRClientSession.ClassId, PRClientSession.InterfaceId, PRClientSession.EventsId)>
Public Class PRClientSession

#Region "COM GUIDs"
    ''' <summary>
    ''' ComClass takes its class, interface and events identifiers from these three constants.
    ''' Changing any of them gives the type a new COM identity, so clients registered against the
    ''' current values would no longer find it.
    ''' </summary>
    Public Const ClassId As String = "600A329C-C0A0-459E-A69F-A25A17FC1415"
    Public Const InterfaceId As String = "6DED8045-374C-4677-B139-3F7983815F8C"
    Public Const EventsId As String = "7F765F8D-CCBA-4E47-B17A-1774A8935C4C"
#End Region

#Region "Compatability With VB6 Code"
    ''' <summary>
    ''' COM activation needs a public constructor with no parameters. Nothing is initialised here:
    ''' _parameters, m_oComm and the helper objects stay Nothing until CreateObjects runs. Members
    ''' that touch them only work after StartClient or another entry point that calls CreateObjects.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Private Constants"
    ''' <summary>
    ''' WriteToStatusFile and DeleteStatusFile append this name directly to
    ''' Parameters.strStatusFileLocation, so that location has to end with a path separator; for
    ''' example "C:\Status\" gives "C:\Status\PrStatus.txt".
    ''' </summary>
    Private Const STATUSFILE_NAME As String = "PrStatus.txt"
#End Region

#Region "Private enums, Structures etc"

    ''' <summary>
    ''' Login state of the session. SetClientAsLoggedIn sets CS_LOGGEDIN, and
    ''' ProcessLocalConfirmations sets it for the length of one confirm. While the state is
    ''' CS_NOTLOGGEDIN, GetCurrentMerchantID and GetCurrentClientID return empty strings even if the
    ''' ID fields still hold text.
    ''' </summary>
    Private Enum CLIENT_STATE
        CS_NOTLOGGEDIN = 0
        CS_LOGGEDIN = 1
    End Enum

    ''' <summary>
    ''' Selects whether requests go to a PayRouter or are handled offline. Connect, InternalConnect,
    ''' ProcessLocalConfirmations and the Friend GenerateEncryptionKeyFile set it. StillConnected,
    ''' IsConnectionIntact and InOfflineMode read it, and CM_OFFLINE makes the first two report a
    ''' usable connection without asking the comms object.
    ''' </summary>
    Private Enum COMMUNICATIONS_MODE
        CM_ONLINE = 0
        CM_OFFLINE = 1
    End Enum

    ''' <summary>
    ''' Field counts that an error response payload can carry. BreakoutErrorMessage compares the
    ''' parsed count with FieldCount_v80 (2) to decide whether a second, localised message is
    ''' present.
    ''' </summary>
    Private Enum ErrorResponseCount
        FieldCount_v36 = 1
        FieldCount_v80 = 2
    End Enum

#End Region

#Region "Public enums, Structures etc"

    ''' <summary>
    ''' The RemoveCardStatus property returns this value as an Integer, so COM callers see 0 for
    ''' STATUS_NONE and 1 for STATUS_ERROR.
    ''' </summary>
    Public Enum REMOVECARD_STATUS
        STATUS_NONE = 0
        STATUS_ERROR = 1
    End Enum

    ''' <summary>
    ''' Results of StartClient, StopClient and the connection steps. INOFFLINEMODE (2) still counts
    ''' as started: the client approves offline.
    ''' </summary>
    Public Enum CommsResult
        PRRES_SUCCESS = 0
        PRRES_FAILURE = 1
        PRRES_INOFFLINEMODE = 2
        ''' <summary>
        ''' StartClient returns this when the encryption key file cannot be read, either in its own
        ''' check or when Connect returns its key-file code 2. Like PRRES_FAILURE, it makes
        ''' StartClient destroy the session objects before returning.
        ''' </summary>
        PRRES_FATALERROR = 3
    End Enum
#End Region

#Region "Private Members"
    ''' <summary>
    ''' Last error text, with its code in the next field. Most methods here store both on failure
    ''' instead of throwing, and callers read them through strErrorMessage and lErrorCode. A later
    ''' failure overwrites an earlier one, so read them straight after the call that failed.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Transport object created in CreateObjects with Me and released in DestroyObjects. Every
    ''' connect, disconnect, send and connection check in this class goes through it, so it is
    ''' Nothing outside a CreateObjects/DestroyObjects pair.
    ''' </summary>
    Private m_oComm As TPayRouterComms
    Private m_lClientState As CLIENT_STATE
    Private m_lCommsMode As COMMUNICATIONS_MODE
    ''' <summary>
    ''' AES session key and IV (next field) used toward the PayRouter. GenerateSessionKeyAndIv
    ''' replaces them with new generated values, and GetNewPublicKeyDetails derives them from an
    ''' activation code. The key exchange in Connect and InternalConnect sends them through
    ''' TPRClientSessionKey, and GetAesSessionKey and GetAesInitVector return them.
    ''' </summary>
    Private m_strAesSessionKey As String = ""
    Private m_strAesInitVector As String = ""
    Private m_strMerchantID As String = ""
    Private m_strClientID As String = ""
    ''' <summary>
    ''' Separate AES key and IV (next field) for the SmartManager link. They are filled only when
    ''' GenerateSessionKeyAndIv runs with bSmartManagerKey True, and GetSmAesSessionKey and
    ''' GetSmAesInitVector read them.
    ''' </summary>
    Private m_strSmAesSessionKey As String = ""
    Private m_strSmAesInitVector As String = ""
    ''' <summary>
    ''' Private PRClientParms built field by field in CreateObjects, so later changes to the
    ''' caller's object do not reach the open session. The Parameters property returns this
    ''' instance, and DestroyObjects sets it to Nothing.
    ''' </summary>
    Private _parameters As PRClientParms
    Private m_lStatusCode As Integer
    Private m_strStatusMessage As String
    Private m_bLastTransWasSwipeFallback As Boolean
    Private m_oExtraInfo As TPRExtraPacketData
    ''' <summary>
    ''' Password and client type (next field) stored by SetLoginInfo. GetLoginInfo hands them back,
    ''' which lets StandInReConnect log in again with the same credentials after switching
    ''' PayRouter.
    ''' </summary>
    Private m_strLoginPassword As String
    Private m_lLoginCientType As PRClientLogin.PRLOGIN_CLIENTTYPE
    ''' <summary>
    ''' Error filter tables and the status message converter (next field). Both are created and
    ''' configured in CreateObjects; FilterPayRouterError and SetStatusCodeAndMessage use them.
    ''' </summary>
    Private m_oFilterError As TFilterErrors
    Private m_oStatusMsgConvertor As TStatusMsgConvertor
    Private m_oIPController As TPrClientIPController
    Private m_lPosFeatures As Integer = 0
    Private m_strClearTextCardNumber As String = ""
    Private m_strClearTextTrack2Data As String = ""
    Private m_lKeySlotIndex As Integer = 0
    Private m_strPedAuthenticationData As String = ""
    Private m_strPedSerialNumber As String = ""
    Private m_strPedPtid As String = ""
    Private m_strCardHolderTlvData As String = ""
    ''' <summary>
    ''' Held by reference, not copied: StoreAllstarValidationObject saves the caller's object and
    ''' GetAllstarValidationObject returns that same instance.
    ''' </summary>
    Private m_oAllstarValidation As AllstarValidation
    Private m_strServerFuelProducts As String

    ''' <summary>
    ''' Stays at -1 until SetOnlinePinIndex stores a value, so -1 means no index has been supplied.
    ''' </summary>
    Private _onlinePinIndex As Integer = -1
    Private _randomData As String = ""

    Private m_strSupportedCardSchemes As String = ""
    Private m_RemoveCardStatus As REMOVECARD_STATUS = REMOVECARD_STATUS.STATUS_NONE

    Private m_strCardSchemePinSlots As String = ""

    Private m_strOPINBlock As String = ""
    Private m_strPrLocaleId As String = ""

    ''' <summary>
    ''' Set True in StartClient when the merchant language code is Nothing or exactly "en_IE".
    ''' BreakoutErrorMessage then keeps the first field of an error response. No member of this
    ''' class sets it back to False.
    ''' </summary>
    Private _useDefaultLanguage As Boolean = False

    Private _donationAmount As String = ""
    Private _charityName As String = ""

    ''' <summary>
    ''' Filled by SetUnSupportedDataEntryTypes and read and written by the SupportedDataEntries
    ''' property.
    ''' </summary>
    Private m_strSupportedDataEntries As String = ""
#End Region

#Region "Private Properties"


#End Region

#Region "CPP PrClientSession"
    ''' <summary>
    ''' Result mapping, traced. If CreateObjects fails, the result stays PRRES_FAILURE. An
    ''' unreadable key file gives PRRES_FATALERROR. Otherwise Connect returning 0 becomes
    ''' PRRES_SUCCESS, or PRRES_INOFFLINEMODE if it left the session offline; 2 becomes
    ''' PRRES_FATALERROR; 1 stays PRRES_FAILURE. oParms is only read: CreateObjects copies it.
    ''' </summary>
    Public Function StartClient(ByRef oParms As PRClientParms, ByVal bForceOfflineMode As Boolean,
                                ByVal bMakeSecureConnection As Boolean,
                                Optional ByVal merchantLanguageCode As String = "en-IE") As Integer
        Try
            StartClient = CommsResult.PRRES_FAILURE
            Dim bError As Boolean = False
            If CreateObjects(oParms) <> 0 Then
                bError = True
            End If
            ' The key file is checked up front only when the copied parameters ask for level 2 or
            ' 3 encryption or set bMakeSecure. A secure connection requested only through
            ' bMakeSecureConnection is checked later, inside Connect.
            If _parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2 Or _parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3 Or _parameters.bMakeSecure Then
                Dim oKeyFile As New TPrEncryptionKeyFile
                ' ParsePath turns the configured location into a Windows path before the read. A
                ' nonzero result stops startup, and the key file's own error text and code become
                ' the session's error.
                If oKeyFile.ReadConfiguration(Zenvito.Library.Common.FileSystem.ParsePath(_parameters.strEncryptionKeyFileLocation, Zenvito.Library.Common.FileSystem.OS.Windows)) <> 0 Then
                    TPRClientLog.Logit(oKeyFile.strErrorMessage, True)
                    m_strErrorMessage = oKeyFile.strErrorMessage
                    m_lErrorCode = oKeyFile.lErrorCode
                    StartClient = CommsResult.PRRES_FATALERROR
                    bError = True
                End If
                oKeyFile = New TPrEncryptionKeyFile
            End If
            If Not bError Then
                ' Passing Nothing counts the same as "en_IE" here. Any other code leaves
                ' _useDefaultLanguage unchanged, so error responses may use their localised second
                ' field.
                If merchantLanguageCode Is Nothing Or merchantLanguageCode = "en_IE" Then _useDefaultLanguage = True
                Dim iReturnCode As Integer = Connect(bForceOfflineMode, bMakeSecureConnection)
                ' Connect returns 0 on success, 1 (PRRES_FAILURE) on failure and 2 when the key
                ' file could not be read. Only values other than 1 change the result preset above.
                If iReturnCode <> 1 Then
                    If iReturnCode = 2 Then
                        StartClient = CommsResult.PRRES_FATALERROR
                    Else
                        ' A successful Connect may have fallen back to offline operation, which
                        ' still counts as started. InOfflineMode reports that from m_lCommsMode.
                        If Me.InOfflineMode Then
                            StartClient = CommsResult.PRRES_INOFFLINEMODE
                        Else
                            StartClient = CommsResult.PRRES_SUCCESS
                        End If
                    End If
                End If
            End If
            If StartClient = CommsResult.PRRES_FAILURE Or StartClient = CommsResult.PRRES_FATALERROR Then
                ' Both failure results release the comms object and parameters, so a caller
                ' retries with a fresh StartClient instead of reusing a half-built session.
                DestroyObjects()
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientSession.StartClient() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            StartClient = CommsResult.PRRES_FAILURE
            ' Cleanup in the handler is best effort. A second exception from DestroyObjects is
            ' swallowed, so m_strErrorMessage keeps the message from the first failure.
            Try
                'if this fails then ignore
                DestroyObjects()
            Catch ex2 As Exception
                'oh well we did our best
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Sets the PosFeatures. This is set by the set_info ECR function
    ''' </summary>
    ''' <param name="lPosFeatures">POS Features.</param>
    ''' <remarks></remarks>
    Friend Sub SetPosFeatures(ByVal lPosFeatures As Integer)
        ' Held only in memory. UpdatePosFeatures is the separate call that writes a value to the
        ' offline configuration file.
        m_lPosFeatures = lPosFeatures
    End Sub

    ''' <summary>
    ''' Sets the Online PIN Index. This is set by the set_info ECR function
    ''' </summary>
    ''' <param name="onlinePinIndex"></param>
    ''' <remarks></remarks>
    Friend Sub SetOnlinePinIndex(ByVal onlinePinIndex As Integer)
        _onlinePinIndex = onlinePinIndex
    End Sub

    ''' <summary>
    ''' Returns the Online PIN Index.
    ''' </summary>
    ''' <returns>Online PIN Index</returns>
    ''' <remarks></remarks>
    Friend Function GetOnlinePinIndex() As Integer
        Return _onlinePinIndex
    End Function

    ''' <summary>
    ''' Sets the PED Authentication Data (Encrypted Pin). This is set by the /I information packet
    ''' </summary>
    ''' <param name="strPedAuthenticationData">PED Authentication Data (i.e. Encrypted Pin).</param>
    ''' <remarks></remarks>
    Friend Sub SetPedAuthenticationData(ByVal strPedAuthenticationData As String)
        m_strPedAuthenticationData = strPedAuthenticationData
    End Sub

    Friend Sub SetRandomData(ByVal strRandomData As String)
        _randomData = strRandomData
    End Sub

    ''' <summary>
    ''' The function has no declared return type, so under Option Strict Off it returns the stored
    ''' string typed as Object.
    ''' </summary>
    Friend Function GetRandomData()
        Return _randomData
    End Function

    ''' <summary>
    ''' Gets the PED Authentication Data (Encrypted Pin).
    ''' </summary>
    ''' <returns>PED Authentication Data (Encrypted Pin) (16 chars)</returns>
    ''' <remarks></remarks>
    Friend Function GetPedAuthenticationData() As String
        Return m_strPedAuthenticationData
    End Function

    ''' <summary>
    ''' Returns the encrypted Online PIN block.
    ''' </summary>
    ''' <returns>Online PIN Block (16 chars)</returns>
    ''' <remarks></remarks>
    Public Function GetOPINBlock() As String
        Return m_strOPINBlock
    End Function

    Public Sub SetOPINBlock(ByVal strOPINBlock As String)
        m_strOPINBlock = strOPINBlock
    End Sub

    ''' <summary>
    ''' Sets the PED Serial Number. This is set by the set_info ECR function
    ''' </summary>
    ''' <param name="strPedSerialNumber">PED Serial Number.</param>
    ''' <remarks></remarks>
    Public Sub SetPedSerialNumber(ByVal strPedSerialNumber As String)
        m_strPedSerialNumber = strPedSerialNumber
    End Sub

    ''' <summary>
    ''' Returns the Fuel Products of the PET_START products packet
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetServerFuelProdeucts() As String
        Return m_strServerFuelProducts
    End Function

    Friend Sub SetServerFuelProducts(ByVal strServerFuelProducts As String)
        m_strServerFuelProducts = strServerFuelProducts
    End Sub

    ''' <summary>
    ''' Returns the PED Serial Number.
    ''' </summary>
    ''' <returns>PED Serial Number</returns>
    ''' <remarks></remarks>
    Friend Function GetpedSerialNumber() As String
        Return m_strPedSerialNumber
    End Function

    ''' <summary>
    ''' Sets the PED ID (PTID). This is set by the set_info ECR function
    ''' </summary>
    ''' <param name="strPedPtid">PED PTID.</param>
    ''' <remarks></remarks>
    Friend Sub SetPedPtid(ByVal strPedPtid As String)
        m_strPedPtid = strPedPtid
    End Sub

    ''' <summary>
    ''' Returns the PED PTID.
    ''' </summary>
    ''' <returns>PED PTID</returns>
    ''' <remarks></remarks>
    Friend Function GetpedPtid() As String
        Return m_strPedPtid
    End Function

    ''' <summary>
    ''' Sets the KeySlot Index. This is set by the set_info ECR function
    ''' </summary>
    ''' <param name="lKeySlotIndex">Key Slot Index.</param>
    ''' <remarks></remarks>
    Friend Sub SetKeySlotIndex(ByVal lKeySlotIndex As Integer)
        m_lKeySlotIndex = lKeySlotIndex
    End Sub

    ''' <summary>
    ''' Returns the KeySlot Index.
    ''' </summary>
    ''' <returns>KeySlot Index</returns>
    ''' <remarks></remarks>
    Friend Function GetKeySlotIndex() As Integer
        Return m_lKeySlotIndex
    End Function


    ''' <summary>
    ''' Stores the AllstarValidation object.
    ''' </summary>
    ''' <param name="allstarValidation">AllstarValidation object</param>
    ''' <remarks></remarks>
    Friend Sub StoreAllstarValidationObject(ByRef allstarValidation As AllstarValidation)
        ' Called by other session helpers; GetAllstarValidationObject returns Nothing until this
        ' has run.
        m_oAllstarValidation = allstarValidation
    End Sub

    ''' <summary>
    ''' Gets the AllstarValidation object.
    ''' </summary>
    ''' <returns>AllstarValidation object</returns>
    ''' <remarks></remarks>
    Friend Function GetAllstarValidationObject() As AllstarValidation
        Return m_oAllstarValidation
    End Function

    ''' <summary>
    ''' Returns the PosFeatures.
    ''' </summary>
    ''' <returns>POS Features.</returns>
    ''' <remarks></remarks>
    Friend Function GetPosFeatures() As Integer
        Return m_lPosFeatures
    End Function

    'Returning Allowed Scheme
    Friend Sub SetSupportedCardScheme(ByVal strCardSchemes As String)
        ' Stored for this session only. UpdateSupportedCardScheme is the call that writes the
        ' value into the offline configuration file.
        m_strSupportedCardSchemes = strCardSchemes
    End Sub

    Friend Sub SetCardSchemePinSlots(ByVal strCardSchemePinSlots As String)
        ' Memory only, like the scheme list. UpdateCardSchemePinSlots persists the value, and
        ' CardSchemePinSlots reads or replaces it.
        m_strCardSchemePinSlots = strCardSchemePinSlots
    End Sub

    Friend Sub SetUnSupportedDataEntryTypes(ByVal strUnSupportedDataEntryTypes As String)
        ' The incoming unsupported entry types string goes into the field that the
        ' SupportedDataEntries property exposes.
        m_strSupportedDataEntries = strUnSupportedDataEntryTypes
    End Sub

    Friend Function GetCardHolderTlvData() As String
        Return m_strCardHolderTlvData
    End Function

    Friend Sub EmptyCardHolderTlvData()
        ' Clears the "~" separated list, so the next AddCardHolderTlvData starts a new one.
        m_strCardHolderTlvData = ""
    End Sub

    ''' <summary>
    ''' Adds a "~" seperated tlv element string to the Card Holder Tlv data
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddCardHolderTlvData(ByVal strTlvData As String, Optional ByVal forceClearingOfField As Boolean = False)
        ' The clear happens before the input check, so passing Nothing or "" with
        ' forceClearingOfField True empties the data and adds nothing.
        If forceClearingOfField Then m_strCardHolderTlvData = ""
        If Not strTlvData Is Nothing AndAlso strTlvData.Length > 0 Then
            If m_strCardHolderTlvData.Length > 0 Then
                'already contains a string
                m_strCardHolderTlvData = m_strCardHolderTlvData & "~" & strTlvData
            Else
                'first entry !
                m_strCardHolderTlvData = strTlvData
            End If
            ' Deduplication runs over the whole string after every add, so an element supplied in
            ' several calls is kept once, at the position of its first appearance.
            RemoveDuplicateEntriesFromTlvData()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the "~" list keeping the first copy of each element and dropping empty ones. The
    ''' test is a substring match against the text kept so far, so an element contained in an
    ''' earlier one is dropped as well: "AB~A~CD~AB" becomes "AB~CD", and "A~AB" stays "A~AB".
    ''' </summary>
    Private Sub RemoveDuplicateEntriesFromTlvData()
        If m_strCardHolderTlvData.Length > 0 Then
            Dim str As String = ""
            Dim strArray() As String
            Dim i As Integer = 0

            strArray = Zenvito.Library.Common.TextUtils.BreakoutListOfFieldValues(m_strCardHolderTlvData, "~")

            ' When BreakoutListOfFieldValues returns Nothing or no elements, the stored string is
            ' left exactly as it was.
            If Not strArray Is Nothing AndAlso strArray.Length > 0 Then
                For i = 0 To strArray.Length - 1
                    'this has content
                    If strArray(i).Length > 0 Then
                        'is this entry already in the array
                        If Not str.Contains(strArray(i)) Then
                            'no so add it to the array
                            If str.Length > 0 Then
                                str = Zenvito.Library.Common.TextUtils.Concatenate(str, "~")
                            End If
                            str = Zenvito.Library.Common.TextUtils.Concatenate(str, strArray(i))
                        End If
                    End If
                Next
                m_strCardHolderTlvData = str
            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates the PosFeatures in the Offline Card ID file
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdatePosFeatures(ByVal lPosFeatures As Integer, ByVal strMerchantId As String, ByVal strClientId As String)
        Dim oCardConfig As TPRCardConfiguration
        ' Writes only when offline mode is enabled; offline sessions read these values back
        ' through GetOfflineClientDetails. The file is keyed by the given merchant and client IDs.
        ' Any exception while updating it is swallowed, so the calling flow continues whether or
        ' not the file changed.
        If _parameters.bOfflineModeEnabled Then
            Try
                oCardConfig = New TPRCardConfiguration(Me)
                oCardConfig.UpdatePosFeatures(_parameters.strOfflineConfigFileLocation, strMerchantId, strClientId, lPosFeatures)
            Catch ex As Exception
                'ignore error
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Updates the Key Slot Index in the Offline Card ID file
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdatekeySlotIndex(ByVal lKeySlotIndex As Integer, ByVal strMerchantId As String, ByVal strClientId As String)
        Dim oCardConfig As TPRCardConfiguration
        ' Same pattern as UpdatePosFeatures: with offline mode enabled, the key slot index goes
        ' into the offline configuration file for this merchant and client, and errors are
        ' ignored.
        If _parameters.bOfflineModeEnabled Then
            Try
                oCardConfig = New TPRCardConfiguration(Me)
                oCardConfig.UpdateKeySlotIndex(_parameters.strOfflineConfigFileLocation, strMerchantId, strClientId, lKeySlotIndex)
            Catch ex As Exception
                'ignore error
            End Try
        End If
    End Sub

    Friend Sub UpdateSupportedCardScheme(ByVal strSupportedCardScheme As String, ByVal strMerchantId As String, ByVal strClientId As String)
        Dim oCardConfig As TPRCardConfiguration
        ' Persists the supported card schemes for this merchant and client only when offline mode
        ' is enabled, ignoring any error from the configuration file.
        If _parameters.bOfflineModeEnabled Then
            Try
                oCardConfig = New TPRCardConfiguration(Me)
                oCardConfig.UpdateSupportedCardScheme(_parameters.strOfflineConfigFileLocation, strMerchantId, strClientId, strSupportedCardScheme)
            Catch ex As Exception
                'ignore error
            End Try
        End If
    End Sub

    Friend Sub UpdateUnSupportedDataEntryTypes(ByVal strUnSupportedDataEntryTypes As String, ByVal strMerchantId As String, ByVal strClientId As String)
        Dim oCardConfig As TPRCardConfiguration
        ' Persists the unsupported data entry types for offline use under the same rule: offline
        ' mode enabled, errors ignored.
        If _parameters.bOfflineModeEnabled Then
            Try
                oCardConfig = New TPRCardConfiguration(Me)
                oCardConfig.UpdateUnsupportedDataEntryTypes(_parameters.strOfflineConfigFileLocation, strMerchantId, strClientId, strUnSupportedDataEntryTypes)
            Catch ex As Exception
                'ignore error
            End Try
        End If
    End Sub

    Friend Sub UpdateCardSchemePinSlots(ByVal strCardSchemePinSlots As String, ByVal strMerchantId As String, ByVal strClientId As String)
        Dim oCardConfig As TPRCardConfiguration
        ' Persists the card scheme PIN slots for offline use, again only with offline mode enabled
        ' and with errors ignored.
        If _parameters.bOfflineModeEnabled Then
            Try
                oCardConfig = New TPRCardConfiguration(Me)
                oCardConfig.UpdateCardSchemePinSlots(_parameters.strOfflineConfigFileLocation, strMerchantId, strClientId, strCardSchemePinSlots)
            Catch ex As Exception
                'ignore error
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One-shot upload run. It builds a session, then calls Connect as a startup connection to
    ''' server index 1 with forced offline off. That processes pending local confirmations and,
    ''' after a successful connect with offline mode enabled, submits stored offline transactions.
    ''' Connect's result is not checked, and teardown follows in every case.
    ''' </summary>
    Public Sub SubmitOfflineAndConfirmTransactions(ByRef oParms As PRClientParms, ByVal bMakeSecureConnection As Boolean,
                                                   ByVal bUploadOfflineReferrals As Boolean)
        Try
            Dim bError As Boolean = False
            If CreateObjects(oParms) <> 0 Then bError = True
            'don't do the PrMaitnence check here as for the test. if the software version
            'has changed then we probably will have to restart the client to get the
            'new version running so we need the uploaded transactions to be saved post restart
            If Not bError Then Connect(False, bMakeSecureConnection, 1, True, bUploadOfflineReferrals)
            ' Teardown also runs when CreateObjects failed. If it throws there, the handler tries
            ' DestroyObjects once more and the exception goes no further.
            Disconnect()
            DestroyObjects()
        Catch ex As Exception
            DestroyObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Activation entry point. Me.GenerateEncryptionKeyFile with three strings resolves to the
    ''' Friend overload below. The result is PRRES_SUCCESS only when that overload reports
    ''' PRRES_SUCCESS, and the session is torn down afterwards either way.
    ''' </summary>
    Public Function GenerateEncryptionKeyFile(ByRef oParms As PRClientParms, ByVal strMerchantId As String, ByVal strClientID As String, ByVal strActivationCode As String) As Integer
        Try
            GenerateEncryptionKeyFile = CommsResult.PRRES_FAILURE
            Dim bError As Boolean = False
            If CreateObjects(oParms) <> 0 Then
                bError = True
            End If
            If Not bError Then
                If Me.GenerateEncryptionKeyFile(strMerchantId, strClientID, strActivationCode) = CommsResult.PRRES_SUCCESS Then GenerateEncryptionKeyFile = CommsResult.PRRES_SUCCESS
            End If
            Disconnect()
            DestroyObjects()
        Catch ex As Exception
            DestroyObjects()
        End Try
    End Function

#End Region

#Region "CPP OutOfProcess"
    Public Function StopClient() As Integer
        Try
            StopClient = CommsResult.PRRES_FAILURE
            ' Objects are destroyed only after a clean disconnect. When Disconnect fails, the
            ' comms object and parameters stay in place even though the result is reported as
            ' success.
            If Disconnect() = 0 Then
                DestroyObjects()
                StopClient = CommsResult.PRRES_SUCCESS
            End If

            StopClient = CommsResult.PRRES_SUCCESS     'Always Return Success, as there's the chance to fail half way through the disconnection process leaving some objects halfway destroyed.
            If StopClient = CommsResult.PRRES_FAILURE Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

        Catch ex As Exception
            m_strErrorMessage = "PRClientSession.StopClient() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            StopClient = CommsResult.PRRES_FAILURE
            Try
                'if this fails then ignore
                DestroyObjects()
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Catch ex2 As Exception
                'oh well we did our best
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Checks the link and tears the session down when it is gone, so after a False result the
    ''' caller must start again with StartClient. In offline mode StillConnected reports True and
    ''' the session is kept.
    ''' </summary>
    Public Function Connected() As Boolean
        Try
            If StillConnected() Then
                Connected = True
            Else
                Disconnect()
                Connected = False
                DestroyObjects()
            End If
        Catch ex As Exception
            Connected = False
        End Try
    End Function

    Public Sub GetStatusCodeAndMessage(ByRef lCode As Integer, ByRef strMessage As String)
        ' Exceptions are ignored, so on failure the ByRef outputs keep whatever values the caller
        ' passed in.
        Try
            lCode = GetStatusCode()
            strMessage = GetStatusMessage()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "ClientSession Objects"
    Friend Function CreateObjects(ByRef oParms As PRClientParms) As Integer

        Try
            CreateObjects = CommsResult.PRRES_FAILURE
            ' Each call replaces the parameters and helper objects. m_oComm is replaced below
            ' without StopClient being called on the previous instance, so a live session should
            ' go through DestroyObjects before CreateObjects runs again.
            _parameters = New PRClientParms
            m_oIPController = New TPrClientIPController()

            '   Create the Filter Errors object (Populate from LookupFile)
            m_oFilterError = New TFilterErrors
            m_oStatusMsgConvertor = New TStatusMsgConvertor

            '   Populate the Parameters object
            _parameters.strConfigFileLocation = oParms.strConfigFileLocation
            ' The status message converter reads its configuration as soon as the config file
            ' location has been copied, before the remaining fields.
            m_oStatusMsgConvertor.ReadConfiguration(_parameters.strConfigFileLocation)
            _parameters.lOperatingMode = oParms.lOperatingMode
            _parameters.strMerchantId = oParms.strMerchantId
            _parameters.strClientId = oParms.strClientId
            _parameters.strIPAddress1 = oParms.strIPAddress1
            _parameters.strIPAddress2 = oParms.strIPAddress2
            _parameters.strIPAddress3 = oParms.strIPAddress3
            _parameters.strIPAddress4 = oParms.strIPAddress4
            _parameters.strIPAddress5 = oParms.strIPAddress5
            _parameters.strIPAddress6 = oParms.strIPAddress6
            _parameters.strIPAddress7 = oParms.strIPAddress7
            _parameters.strIPAddress8 = oParms.strIPAddress8
            _parameters.strIPAddress9 = oParms.strIPAddress9
            _parameters.strIPAddress10 = oParms.strIPAddress10
            _parameters.lPort1 = oParms.lPort1
            _parameters.lPort2 = oParms.lPort2
            _parameters.lPort3 = oParms.lPort3
            _parameters.lPort4 = oParms.lPort4
            _parameters.lPort5 = oParms.lPort5
            _parameters.lPort6 = oParms.lPort6
            _parameters.lPort7 = oParms.lPort7
            _parameters.lPort8 = oParms.lPort8
            _parameters.lPort9 = oParms.lPort9
            _parameters.lPort10 = oParms.lPort10
            _parameters.lConnectTimeout = oParms.lConnectTimeout
            _parameters.lConnectAttempts = oParms.lConnectAttempts
            _parameters.lPublicKeyTimeout = oParms.lPublicKeyTimeout
            _parameters.lSessionKeyTimeout = oParms.lSessionKeyTimeout
            _parameters.lLoginTimeout = oParms.lLoginTimeout
            _parameters.lLogoutTimeout = oParms.lLogoutTimeout
            _parameters.lChangePasswordTimeout = oParms.lChangePasswordTimeout
            _parameters.lArchiveTimeout = oParms.lArchiveTimeout
            _parameters.lBatchTimeout = oParms.lBatchTimeout
            _parameters.lBatchEnquiryTimeout = oParms.lBatchEnquiryTimeout
            _parameters.lCardEnquiryTimeout = oParms.lCardEnquiryTimeout
            _parameters.lDccEnquiryTimeout = oParms.lDccEnquiryTimeout
            _parameters.lFetchFileTimeout = oParms.lFetchFileTimeout
            _parameters.lGratuityTimeout = oParms.lGratuityTimeout
            _parameters.lGenerateReportTimeout = oParms.lGenerateReportTimeout
            _parameters.lReportRecordTimeout = oParms.lReportRecordTimeout
            _parameters.lAuthTransactionTimeout = oParms.lAuthTransactionTimeout
            _parameters.lSaveTransactionTimeout = oParms.lSaveTransactionTimeout
            _parameters.lCancelTransactionTimeout = oParms.lCancelTransactionTimeout
            _parameters.lPingTimeout = oParms.lPingTimeout
            _parameters.lEndSessionTimeout = oParms.lEndSessionTimeout
            _parameters.lStartPayRouterTimeout = oParms.lStartPayRouterTimeout
            _parameters.lPreAuthInfoTimeout = oParms.lPreAuthInfoTimeout
            _parameters.strLogFilePath = oParms.strLogFilePath
            _parameters.strLogFileName = oParms.strLogFileName
            _parameters.bLoggingEnabled = oParms.bLoggingEnabled
            _parameters.bLogControlPackets = oParms.bLogControlPackets
            _parameters.bLogProcessingPackets = oParms.bLogProcessingPackets
            _parameters.bFilterErrors = oParms.bFilterErrors
            _parameters.strFilterErrorFilePath = oParms.strFilterErrorFilePath
            _parameters.lEncryptionType = oParms.lEncryptionType
            _parameters.iComPort = oParms.iComPort
            _parameters.lBaudRate = oParms.lBaudRate
            _parameters.strParity = oParms.strParity
            _parameters.iDatabits = oParms.iDatabits
            _parameters.dStopbit = oParms.dStopbit
            _parameters.iFlowControl = oParms.iFlowControl
            _parameters.lSerialPacketAttempts = oParms.lSerialPacketAttempts
            _parameters.bAutoResponseLogin = oParms.bAutoResponseLogin
            _parameters.bAutoResponseLogout = oParms.bAutoResponseLogout
            _parameters.bAutoResponseChangePassword = oParms.bAutoResponseChangePassword
            _parameters.bAutoResponseEndSession = oParms.bAutoResponseEndSession
            _parameters.bLocalPrivMailOrder = oParms.bLocalPrivMailOrder
            _parameters.bLocalPrivCustomerPresent = oParms.bLocalPrivCustomerPresent
            _parameters.bLocalPrivECommerce = oParms.bLocalPrivECommerce
            _parameters.bLocalPrivContinuousOrder = oParms.bLocalPrivContinuousOrder
            _parameters.bLocalPrivKeyEntry = oParms.bLocalPrivKeyEntry
            _parameters.bLocalPrivSwipeEntry = oParms.bLocalPrivSwipeEntry
            _parameters.bLocalPrivDipEntry = oParms.bLocalPrivDipEntry
            _parameters.bLocalPrivConfiguration = oParms.bLocalPrivConfiguration
            _parameters.bLocalPrivArchive = oParms.bLocalPrivArchive
            _parameters.bLocalPrivBatch = oParms.bLocalPrivBatch
            _parameters.lLocalPrivGratuity = oParms.lLocalPrivGratuity
            _parameters.lLocalPrivReport = oParms.lLocalPrivReport
            _parameters.lLocalPrivBatchEnquiry = oParms.lLocalPrivBatchEnquiry
            _parameters.lLocalPrivSearchTransaction = oParms.lLocalPrivSearchTransaction
            _parameters.lLocalPrivCancelTransaction = oParms.lLocalPrivCancelTransaction
            _parameters.lLocalPrivEndSession = oParms.lLocalPrivEndSession
            _parameters.lLocalPrivReceiptInfoLookup = oParms.lLocalPrivReceiptInfoLookup
            _parameters.lSerialACKTimeout = oParms.lSerialACKTimeout
            _parameters.bSerialExpectDelayPackets = oParms.bSerialExpectDelayPackets
            _parameters.bConvertReportDates = oParms.bConvertReportDates
            _parameters.bConvertReportFieldsToVerbose = oParms.bConvertReportFieldsToVerbose
            _parameters.bInternalSmartManagerComms = oParms.bInternalSmartManagerComms
            _parameters.strSmartManagerIPAddress = oParms.strSmartManagerIPAddress
            _parameters.lSmartManagerPortNo = oParms.lSmartManagerPortNo
            _parameters.lSmartManagerGeneralTimeout = oParms.lSmartManagerGeneralTimeout
            _parameters.lSmartManagerConnectionAttempts = oParms.lSmartManagerConnectionAttempts
            _parameters.lSmartManagerConnectionTimeout = oParms.lSmartManagerConnectionTimeout
            _parameters.lSmartManagerConnectionMode = oParms.lSmartManagerConnectionMode
            _parameters.lSmartManagerOperatingMode = oParms.lSmartManagerOperatingMode
            _parameters.iSmartManagerComPort = oParms.iSmartManagerComPort
            _parameters.lSmartManagerBaudRate = oParms.lSmartManagerBaudRate
            _parameters.strSmartManagerParity = oParms.strSmartManagerParity
            _parameters.iSmartManagerDatabits = oParms.iSmartManagerDatabits
            _parameters.dSmartManagerStopbit = oParms.dSmartManagerStopbit
            _parameters.iSmartManagerFlowControl = oParms.iSmartManagerFlowControl
            _parameters.lReceiptInfoTimeout = oParms.lReceiptInfoTimeout
            _parameters.strStatusFileLocation = oParms.strStatusFileLocation
            _parameters.bWriteToStatusFile = oParms.bWriteToStatusFile
            _parameters.bOfflineModeEnabled = oParms.bOfflineModeEnabled
            _parameters.bOfflineEncryptTransFile = oParms.bOfflineEncryptTransFile
            _parameters.strOfflineBackupTransFileLocation = oParms.strOfflineBackupTransFileLocation
            _parameters.strOfflineConfigFileLocation = oParms.strOfflineConfigFileLocation
            _parameters.strOfflineTransFileLocation = oParms.strOfflineTransFileLocation
            _parameters.bOfflineAutoAskForChip = oParms.bOfflineAutoAskForChip
            _parameters.bOfflineConfigFilePerClient = oParms.bOfflineConfigFilePerClient
            _parameters.lPetrolProductEnquiryTimeout = oParms.lPetrolProductEnquiryTimeout
            _parameters.lPetrolPriceLookupTimeout = oParms.lPetrolPriceLookupTimeout
            _parameters.lLimitsEnquiryTimeout = oParms.lLimitsEnquiryTimeout
            _parameters.lCardReaderStatusTimeout = oParms.lCardReaderStatusTimeout
            _parameters.bOfflineCardEnquiry = oParms.bOfflineCardEnquiry
            _parameters.lSmartManagerReaderIndex = oParms.lSmartManagerReaderIndex
            _parameters.lConfirmTransTimeout = oParms.lConfirmTransTimeout
            _parameters.bOfflineConfirmTransaction = oParms.bOfflineConfirmTransaction
            _parameters.bLogCardReaderStatusPackets = oParms.bLogCardReaderStatusPackets
            _parameters.lTerminateServerTimeout = oParms.lTerminateServerTimeout
            _parameters.strConfigFileName = oParms.strConfigFileName
            _parameters.bBlockedSocket = oParms.bBlockedSocket
            _parameters.lGiftCardAdminTimeout = oParms.lGiftCardAdminTimeout
            _parameters.bLocalConfirmEnabled = oParms.bLocalConfirmEnabled
            _parameters.strConfirmFileLocation = oParms.strConfirmFileLocation
            _parameters.strBackupConfirmFileLocation = oParms.strBackupConfirmFileLocation
            _parameters.bSaveConfirmsForDeclines = oParms.bSaveConfirmsForDeclines
            _parameters.bMakeSecure = oParms.bMakeSecure
            _parameters.strEncryptionKeyFileLocation = oParms.strEncryptionKeyFileLocation
            _parameters.bArchiveLogFile = oParms.bArchiveLogFile
            _parameters.lTopupAuthTimeout = oParms.lTopupAuthTimeout
            _parameters.lTopupEnquiryTimeout = oParms.lTopupEnquiryTimeout
            _parameters.bExternalSwipe = oParms.bExternalSwipe
            _parameters.lDefaultRsaKeySize = oParms.lDefaultRsaKeySize
            _parameters.bFuelProcessingEnabled = oParms.bFuelProcessingEnabled
            _parameters.strFuelConfigFileLocation = oParms.strFuelConfigFileLocation
            _parameters.strReceiptInfoErrorCodes = oParms.strReceiptInfoErrorCodes
            _parameters.lTfsTimeout = oParms.lTfsTimeout
            _parameters.bIgnoreFuelChecks = oParms.bIgnoreFuelChecks
            _parameters.bSettlementNotByPayRouter = oParms.bSettlementNotByPayRouter
            _parameters.lCardTokenTimeout = oParms.lCardTokenTimeout
            _parameters.lMaxReadTimeout = oParms.lMaxReadTimeout
            _parameters.bStandInCheck = oParms.bStandInCheck
            _parameters.lE2EEMode = oParms.lE2EEMode
            _parameters.bStoreOfflineTxsOnPed = oParms.bStoreOfflineTxsOnPed
            _parameters.lLoggingBitmap = oParms.lLoggingBitmap
            _parameters.lPrProtocolVersion = oParms.lPrProtocolVersion
            _parameters.lSmProtocolVersion = oParms.lSmProtocolVersion
            _parameters.bSaveConfirmsForReferrals = oParms.bSaveConfirmsForReferrals
            _parameters.bAutomaticDcc = oParms.bAutomaticDcc
            _parameters.bNotifyConfirm = oParms.bNotifyConfirm
            _parameters.bContactlessRefunds = oParms.bContactlessRefunds
            _parameters.lPaymentTimeout = oParms.lPaymentTimeout
            _parameters.lPromptOnTillBitmap = oParms.lPromptOnTillBitmap
            _parameters.bUseAuthPacketForFuel = oParms.bUseAuthPacketForFuel
            _parameters.lChipSwipeMode = oParms.lChipSwipeMode
            _parameters.lBarcodeInterval = oParms.lBarcodeInterval
            _parameters.lUpdateWindow = oParms.lUpdateWindow
            _parameters.lLastupdateTime = oParms.lLastupdateTime
            _parameters.bServerSideFuelProcessingEnabled = oParms.bServerSideFuelProcessingEnabled
            _parameters.bPedBeep = oParms.bPedBeep
            _parameters.bIncludeTwoByteHeader = oParms.bIncludeTwoByteHeader
            _parameters.lTerminalInstrctionTimeOut = oParms.lTerminalInstrctionTimeOut
            _parameters.RemoveCardTransErrorMessage = oParms.RemoveCardTransErrorMessage
            _parameters.GratuityPromptTypeOption = oParms.GratuityPromptTypeOption
            _parameters.GratuityPromptTypePercentValues = oParms.GratuityPromptTypePercentValues
            _parameters.GratuityAmount = oParms.GratuityAmount
            _parameters.GratuityPromptTypeAdditionalText = oParms.GratuityPromptTypeAdditionalText
            _parameters.GratuityMaxAmount = oParms.GratuityMaxAmount
            _parameters.GratuityRequestSent = oParms.GratuityRequestSent
            _parameters.bContactlessPreAuthAllowed = oParms.bContactlessPreAuthAllowed
            _parameters.DonationPromptTimeout = oParms.DonationPromptTimeout
            _parameters.bUseConfiguredPRProtocolVersion = oParms.bUseConfiguredPRProtocolVersion

            '   Read Configuration for the FilterError Tables
            m_oFilterError.ReadConfiguration(_parameters.strFilterErrorFilePath)

            'Initialise logging
            TPRClientLog.InitialiseLogging(_parameters.strLogFilePath, _parameters.strLogFileName, _parameters.bLoggingEnabled, _parameters.bLogControlPackets, _parameters.bLogProcessingPackets, _parameters.bArchiveLogFile)

            '   Create Communications object
            m_oComm = New TPayRouterComms(Me)

            '   Set the initial state of the client
            m_lClientState = CLIENT_STATE.CS_NOTLOGGEDIN
            ' The filter tables and logging above are set up only after every field has been
            ' copied, because they read paths and flags from _parameters. Only the login state is
            ' reset: m_lCommsMode keeps its previous value until a connect path sets it.
            CreateObjects = CommsResult.PRRES_SUCCESS
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.CreateObjects() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            CreateObjects = CommsResult.PRRES_FAILURE
        End Try
    End Function

    ''' <summary>
    ''' Stops the comms object first and then drops the references. If m_oComm is already Nothing,
    ''' the first call throws and the handler skips the rest, leaving _parameters and
    ''' m_oIPController set. The filter and status converter objects are not released here.
    ''' </summary>
    Friend Sub DestroyObjects()
        Try
            m_oComm.StopClient()
            m_oComm = Nothing
            _parameters = Nothing
            m_oIPController = Nothing
        Catch ex As Exception
            'oh well we did our best
        End Try
    End Sub

    ''' <summary>
    ''' Opens a secure online connection to server index 0 and calls GetNewPublicKeyDetails. That
    ''' derives the AES key from the activation code and fetches an RSA public key into a new key
    ''' file object, which is saved to the configured location. The comms are stopped afterwards. If
    ''' the connection cannot be opened, the comms error is copied and the result is PRRES_FAILURE.
    ''' </summary>
    Friend Function GenerateEncryptionKeyFile(ByVal strMerchantId As String, ByVal strClientId As String, ByVal strActivationCode As String) As Integer
        Try
            GenerateEncryptionKeyFile = CommsResult.PRRES_FAILURE
            'get communications object into a state for activation
            Dim oKeyFile As TPrEncryptionKeyFile
            'always try to obtain key in secure mode
            m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE
            If m_oComm.StartClient(True, True, 0) <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
            Else
                oKeyFile = New TPrEncryptionKeyFile
                GenerateEncryptionKeyFile = Me.GetNewPublicKeyDetails(strMerchantId, strClientId, strActivationCode, oKeyFile)
                m_oComm.StopClient()
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.GenerateEncryptionKeyFile() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GenerateEncryptionKeyFile = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Opens the session's PayRouter connection and returns 0 on success, 1 on failure and 2 when
    ''' the key file cannot be read. Success includes falling back to offline mode when it is
    ''' enabled. In order it logs the version, decides the secure flag, handles forced offline,
    ''' processes local confirmations, connects, exchanges keys and uploads offline transactions.
    ''' </summary>
    Friend Function Connect(ByVal bForceOfflineMode As Boolean, ByVal bMakeSecureConnection As Boolean,
                Optional ByVal lServerIndex As Integer = 0, Optional ByVal bStartupConnection As Boolean = True,
                Optional ByVal bUploadOfflineReferrals As Boolean = False) As Integer

        Dim oSessionKey As TPRClientSessionKey
        Dim oKeyFile As TPrEncryptionKeyFile
        Dim iLoop As Integer
        Dim bSecureConnection As Boolean
        Dim clientSession As PRClientSession ' just for initialising values in objects which use just session outside of Connect()

        Try
            Connect = CommsResult.PRRES_FAILURE

            'Print the DLL version info first in the log before anything 
            If _parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_DLLVERSIONINFO) Then
                ' The version line is written only when the DLL version bit is set in the logging
                ' bitmap.
                TPRClientLog.Logit("PrClient Dll (.NET) v" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), False)
            End If


            ' Traced: bMakeSecureConnection True, bMakeSecure False, TCP/IP mode gives True; the
            ' same flags in SERIALCOMMS mode give False. Serial mode excludes a secure connection
            ' whatever the caller asks for.
            bSecureConnection = (bMakeSecureConnection Or _parameters.bMakeSecure) And Not _parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_SERIALCOMMS
            m_oComm.bSecureConnection = bSecureConnection

            ' Forced offline is honoured only for TCP/IP with offline mode enabled. In any other
            ' case the request falls through to a normal online attempt. The comms object is
            ' started with its first flag False and index 0, its result is not checked, and
            ' Connect reports success.
            If bForceOfflineMode And _parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS And _parameters.bOfflineModeEnabled Then
                'we are bypassing online commmunications and going straight to offline
                'you cannot force offline mode in serial mode !
                m_oComm.StartClient(False, True, 0)
                m_lCommsMode = COMMUNICATIONS_MODE.CM_OFFLINE
                TPRClientLog.Logit("Operating in forced offline mode", False)
                Connect = CommsResult.PRRES_SUCCESS
            Else

                'This initial connection should be where all possible confirms in our local confirm file should be processed if enabled.
                If bStartupConnection AndAlso _parameters.bLocalConfirmEnabled Then
                    ' Runs before the main connection opens. ProcessLocalConfirmations may open
                    ' and close its own connections and changes m_lCommsMode, which is why the
                    ' mode is set back to online right after it.
                    ProcessLocalConfirmations(bSecureConnection)
                End If

                m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE
                ' A nonzero result means the comms object could not connect at lServerIndex.
                ' Offline fallback at this point covers both TCP/IP and IP-to-serial modes when
                ' offline mode is enabled.
                If m_oComm.StartClient(True, True, lServerIndex) <> 0 Then
                    'failed
                    If (_parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS Or _parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS) And _parameters.bOfflineModeEnabled Then
                        'we are running in offline mode
                        m_lCommsMode = COMMUNICATIONS_MODE.CM_OFFLINE
                        TPRClientLog.Logit("Operating in offline mode", False)
                        Connect = CommsResult.PRRES_SUCCESS
                    Else
                        m_strErrorMessage = m_oComm.strErrorMessage
                        m_lErrorCode = m_oComm.lErrorCode
                    End If
                Else
                    ' Key exchange runs when the connection is secure or the configured encryption
                    ' is level 2 or 3. Otherwise the exchange is bypassed and the connection
                    ' counts as established.
                    If bSecureConnection Or (_parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2 Or _parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3) Then
                        'check key index on the server
                        oKeyFile = New TPrEncryptionKeyFile
                        'always try to obtain key in secure mode
                        If oKeyFile.ReadConfiguration(_parameters.strEncryptionKeyFileLocation) <> 0 Then
                            m_strErrorMessage = oKeyFile.strErrorMessage
                            m_lErrorCode = oKeyFile.lErrorCode
                            ' An unreadable key file returns 2. StartClient reports that as a
                            ' fatal error, and the retry loop is skipped because Connect is no
                            ' longer PRRES_FAILURE.
                            Connect = 2
                        Else
                            ' Up to three rounds (iLoop 1 to 3), ending as soon as Connect leaves
                            ' PRRES_FAILURE. Each round generates a new session key and IV before
                            ' sending it under the stored RSA public key and key index.
                            iLoop = 1
                            Do While Connect = CommsResult.PRRES_FAILURE And iLoop <= 3
                                clientSession = Me
                                oSessionKey = New TPRClientSessionKey(clientSession)
                                ' A secure connection uses level 3 key generation (32-byte AES
                                ' key). Otherwise the configured type is used, and level 2 gives a
                                ' 16-byte key.
                                If GenerateSessionKeyAndIv(Iif(bSecureConnection, PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3, _parameters.lEncryptionType)) = 0 Then
                                    'send session key using existing RSA public key
                                    If oSessionKey.SendSessionKey(oKeyFile.strKey, m_strAesSessionKey, m_strAesInitVector, oKeyFile.lKeyIndex) <> 0 Then
                                        'if we get here then something is wrong with applying the
                                        'supplied RSA key. to exchange session keys
                                        'try to obtain another public key from the server again
                                        If oSessionKey.lErrorCode = ERRNO_PRSESSION_REJECTEDKEY Then
                                            ' Only a rejected-key error leads to fetching a new
                                            ' public key with bSessionDeclined True. That key is
                                            ' saved to the key file before the same session key is
                                            ' sent again. Any other send error goes straight to
                                            ' the server switch below.
                                            If GetNewRsaPublicKey(oKeyFile, True) = 0 Then
                                                If oSessionKey.SendSessionKey(oKeyFile.strKey, m_strAesSessionKey, m_strAesInitVector, oKeyFile.lKeyIndex) <> 0 Then
                                                    m_strErrorMessage = oSessionKey.strErrorMessage
                                                    m_lErrorCode = oSessionKey.lErrorCode
                                                    Connect = CommsResult.PRRES_FAILURE
                                                Else
                                                    Connect = CommsResult.PRRES_SUCCESS
                                                End If
                                            Else
                                                Connect = CommsResult.PRRES_FAILURE
                                            End If
                                        Else
                                            m_strErrorMessage = oSessionKey.strErrorMessage
                                            m_lErrorCode = oSessionKey.lErrorCode
                                            Connect = CommsResult.PRRES_FAILURE
                                        End If
                                        ' Traced server switch: connection index 1 gives
                                        ' lServerIndex 2, index 2 gives 3, any other gives 1. The
                                        ' comms restart with the fourth flag True. If that works,
                                        ' the next round sends a new key to the new server. If
                                        ' not, only TCP/IP with offline enabled falls back
                                        ' offline; IP-to-serial does not at this point.
                                        If Connect = CommsResult.PRRES_FAILURE Then
                                            'running in serial mode, we need to get a new public key or
                                            'There has been something wrong in the exchange try to get
                                            'a new public key,reconnect to a seperate PayRouter
                                            'to resend the session key
                                            m_oComm.StopClient()
                                            Select Case m_oComm.lConnectionIndex
                                                Case TPayRouterComms.PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_1
                                                    lServerIndex = 2
                                                Case TPayRouterComms.PRCOMMS_CONNECTIONINDEX.PRCOMMS_CI_2
                                                    lServerIndex = 3
                                                Case Else
                                                    lServerIndex = 1
                                            End Select
                                            TPRClientLog.Logit("Session key exchange failed, lServerIndex=" & lServerIndex, False)
                                            If m_oComm.StartClient(True, True, lServerIndex, True) <> 0 Then
                                                'if we get here then this is not a serial connection so we can try offline mode
                                                If _parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS And _parameters.bOfflineModeEnabled Then
                                                    'we are running in offline mode
                                                    m_lCommsMode = COMMUNICATIONS_MODE.CM_OFFLINE
                                                    TPRClientLog.Logit("Operating in offline mode", False)
                                                    Connect = CommsResult.PRRES_SUCCESS
                                                Else
                                                    m_strErrorMessage = m_oComm.strErrorMessage
                                                    m_lErrorCode = m_oComm.lErrorCode
                                                End If
                                            End If
                                        End If
                                    Else
                                        'key exchange succeeded so return
                                        'check date to see if public key has expired
                                        If oKeyFile.dtKeyExpiryDate < Today() Then
                                            'we need to get a new public key
                                            If GetNewRsaPublicKey(oKeyFile, False) = 0 Then
                                                ' Reached when the stored key's expiry date is
                                                ' before today: the new public key is fetched with
                                                ' bSessionDeclined False and the session key is sent
                                                ' again under it. Expiry yesterday triggers the
                                                ' refresh; expiry today does not, since the date is
                                                ' not less than Today().
                                                If oSessionKey.SendSessionKey(oKeyFile.strKey, m_strAesSessionKey, m_strAesInitVector, oKeyFile.lKeyIndex) <> 0 Then
                                                    m_strErrorMessage = oSessionKey.strErrorMessage
                                                    m_lErrorCode = oSessionKey.lErrorCode
                                                    Connect = CommsResult.PRRES_FAILURE
                                                Else
                                                    Connect = CommsResult.PRRES_SUCCESS
                                                End If
                                            Else
                                                Connect = CommsResult.PRRES_FAILURE
                                            End If
                                        Else
                                            Connect = CommsResult.PRRES_SUCCESS
                                        End If
                                        If Connect = CommsResult.PRRES_SUCCESS And _parameters.bOfflineModeEnabled Then
                                            TPRClientLog.Logit("Operating in online mode", False)
                                        End If
                                    End If
                                End If
                                ' The counter advances on every path, including a failed key
                                ' generation, so repeated failures end the loop after three rounds
                                ' with PRRES_FAILURE still set.
                                iLoop = iLoop + 1
                            Loop
                        End If
                    Else
                        'bypass RSA key exchange
                        Connect = CommsResult.PRRES_SUCCESS
                        If _parameters.bOfflineModeEnabled Then
                            TPRClientLog.Logit("Operating in online mode", False)
                        End If
                    End If
                    ' Any success in this branch with offline mode enabled leads to an upload of
                    ' transactions stored while offline.
                    If _parameters.bOfflineModeEnabled And Connect = CommsResult.PRRES_SUCCESS Then
                        'we are allowed to run in offline mode
                        'so can we submit any waiting transactions ?
                        clientSession = Me
                        Dim oSubmitOffline As New TPRSubmitOfflineTransactions(clientSession)
                        ' The backup flag is True exactly when a backup location is configured.
                        ' bUploadOfflineReferrals comes from the caller and is False unless
                        ' SubmitOfflineAndConfirmTransactions passes it.
                        oSubmitOffline.SubmitTransactions(_parameters.strOfflineTransFileLocation,
                                                          _parameters.bOfflineEncryptTransFile,
                                                          Iif(_parameters.strOfflineBackupTransFileLocation <> "", True, False),
                                                          _parameters.strOfflineBackupTransFileLocation,
                                                          bUploadOfflineReferrals)
                    End If
                End If
            End If
            ' Only PRRES_FAILURE is logged here. Code 2 from the key file path returns without
            ' this log line.
            If Connect = CommsResult.PRRES_FAILURE Then
                'no connections to remote PR
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.Connect() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Connect = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    Friend Sub SetSmProtocolVersion(ByVal smartManagerVersion As String)
        If Not String.IsNullOrEmpty(smartManagerVersion) Then
            ' Goes through the Parameters property, so CreateObjects must have run. A Nothing or
            ' empty version string leaves the current SmartManager protocol version unchanged.
            Parameters.lSmProtocolVersion = New ProtocolVersion(smartManagerVersion)
        End If
    End Sub


    ''' <summary>
    ''' Derives an AES key and IV from the activation code, then asks the server for an RSA public
    ''' key at the default key size, which is saved to the key file location. Hash failures store
    ''' the hash object's message with error code 30037 and return PRRES_FAILURE.
    ''' </summary>
    Private Function GetNewPublicKeyDetails(ByVal strMerchantId As String, ByVal strClientId As String, ByVal strActivationCode As String, ByRef oKeyFile As TPrEncryptionKeyFile) As Integer
        Dim oHash As Hash
        Dim strKeyHash As String = ""
        Dim strVectorHash As String = ""

        Try
            GetNewPublicKeyDetails = CommsResult.PRRES_FAILURE

            'generate session key from activation code
            oHash = New Hash
            If oHash.GenerateHash(Hash.HashType.HT_SHA1, strActivationCode, strKeyHash) <> 0 Then
                m_strErrorMessage = oHash.ErrorInformation.ErrorMessage
                m_lErrorCode = 30037
            Else
                If oHash.GenerateHash(Hash.HashType.HT_MD5, strActivationCode, strVectorHash) <> 0 Then
                    m_strErrorMessage = oHash.ErrorInformation.ErrorMessage
                    m_lErrorCode = 30037
                Else
                    'generated the session key and vector from hash of activation code
                    m_strAesSessionKey = Mid(strKeyHash, 1, 32)
                    ' Mid is 1-based. The key is characters 1 to 32 of the SHA-1 string, and the
                    ' IV is characters 33 to 40 of it followed by characters 1 to 24 of the MD5
                    ' string. With 40- and 32-character hash strings, that gives a 32-character
                    ' key and a 32-character IV.
                    m_strAesInitVector = Mid(strKeyHash, 33, 8) & Mid(strVectorHash, 1, 24)
                    oKeyFile.lKeySize = _parameters.lDefaultRsaKeySize
                    ' Merchant and client IDs are passed on only on this activation path. The
                    ' key-exchange callers use the empty defaults.
                    GetNewPublicKeyDetails = GetNewRsaPublicKey(oKeyFile, False, strMerchantId, strClientId)
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.GetNewPublicKeyDetails() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetNewPublicKeyDetails = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Fetches a public key through TPRClientPublicKey into oKeyFile, then saves it to the
    ''' configured key file location. The result is PRRES_SUCCESS only when both steps report 0;
    ''' otherwise the failing object's error text and code become the session's.
    ''' </summary>
    Private Function GetNewRsaPublicKey(ByRef oKeyFile As TPrEncryptionKeyFile,
                                        ByVal bSessionDeclined As Boolean,
                                        Optional ByVal strMerchantId As String = "",
                                        Optional ByVal strClientId As String = "") As Integer

        Dim oPublicKey As TPRClientPublicKey
        Dim clientSession As PRClientSession

        Try
            GetNewRsaPublicKey = CommsResult.PRRES_FAILURE
            clientSession = Me
            oPublicKey = New TPRClientPublicKey(clientSession)
            If oPublicKey.GetPublicKey(oKeyFile, bSessionDeclined, strMerchantId, strClientId, False) <> 0 Then
                m_strErrorMessage = oPublicKey.strErrorMessage
                m_lErrorCode = oPublicKey.lErrorCode
            Else
                ' Saving right after the fetch means the next Connect or InternalConnect reads the
                ' new key and key index from the file.
                If oKeyFile.UpdateConfiguration(_parameters.strEncryptionKeyFileLocation) <> 0 Then
                    m_strErrorMessage = oKeyFile.strErrorMessage
                    m_lErrorCode = oKeyFile.lErrorCode
                Else
                    GetNewRsaPublicKey = CommsResult.PRRES_SUCCESS
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.GetNewRsaPublicKey() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetNewRsaPublicKey = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' A clean stop also logs the client out through SetClientAsLoggedOut, which clears the
    ''' merchant and client IDs. A failing StopClient leaves the login state untouched and returns
    ''' PRRES_FAILURE.
    ''' </summary>
    Friend Function Disconnect() As Integer
        Try
            If m_oComm.StopClient() <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                Disconnect = CommsResult.PRRES_FAILURE
            Else
                'we assume that if the comms are disconnected then the client state should also be disconnected
                SetClientAsLoggedOut()
                Disconnect = CommsResult.PRRES_SUCCESS
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.Disconnect() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Disconnect = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Produces a new AES key and IV with the Aes helper. Level 2 gives a 16-byte key; any other
    ''' type, level 3 included, gives 32 bytes. bSmartManagerKey picks which key and IV pair is
    ''' replaced, so the PayRouter and SmartManager keys are independent.
    ''' </summary>
    Friend Function GenerateSessionKeyAndIv(ByVal lEncryptionType As PRClientParms.PRPARMS_ENCRYPTION, Optional ByVal bSmartManagerKey As Boolean = False) As Integer
        Dim oAES As Aes
        Dim strKey As String = ""
        Dim strInitVector As String = ""
        Try
            oAES = New Aes()
            If oAES.GenerateKey(Iif((lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2), Aes.AesKeySize.AKS_16_Bytes, Aes.AesKeySize.AKS_32_Bytes), strKey) <> 0 Then
                m_strErrorMessage = oAES.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRSESSION_GENSESSIONKEY
            Else
                If oAES.GenerateInitialisationVector(strInitVector) <> 0 Then
                    m_strErrorMessage = oAES.ErrorInformation.ErrorMessage
                    m_lErrorCode = ERRNO_PRSESSION_GENSESSIONIV
                Else
                    If Not bSmartManagerKey Then
                        'PinPad Session Key
                        m_strAesSessionKey = strKey
                        m_strAesInitVector = strInitVector
                    Else
                        'Smart Manager Session Key
                        m_strSmAesSessionKey = strKey
                        m_strSmAesInitVector = strInitVector
                    End If
                    GenerateSessionKeyAndIv = CommsResult.PRRES_SUCCESS
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.GenerateSessionKeyAndIv() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GenerateSessionKeyAndIv = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Offline mode counts as connected. Online, the comms object's own Connected check decides,
    ''' and a missing comms object gives False.
    ''' </summary>
    Friend Function StillConnected() As Boolean
        Try
            StillConnected = False
            If m_lCommsMode = COMMUNICATIONS_MODE.CM_OFFLINE Then
                StillConnected = True
            Else
                If Not m_oComm Is Nothing Then
                    StillConnected = m_oComm.Connected()
                End If
            End If
        Catch ex As Exception
            'oh well we did our best
        End Try
    End Function

    ''' <summary>
    ''' Online, this reads the comms object's bConnectionClosed flag instead of probing the link,
    ''' and a closed link sets the terminate error. Offline, it returns success so callers go on
    ''' with offline processing.
    ''' </summary>
    Friend Function IsConnectionIntact(Optional ByVal strCallingFn As String = "") As Integer
        Try
            IsConnectionIntact = CommsResult.PRRES_FAILURE
            If m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE Then
                If m_oComm.bConnectionClosed Then
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                Else
                    IsConnectionIntact = CommsResult.PRRES_SUCCESS
                End If
            Else
                'allow offline mode to run so try to go offline here !
                IsConnectionIntact = CommsResult.PRRES_SUCCESS
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.IsConnectionIntact() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            IsConnectionIntact = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Loads the offline configuration for the given merchant and client, then fills the ByRef
    ''' outputs from it. If the file cannot be read, the outputs keep their incoming values and the
    ''' error is logged and stored.
    ''' </summary>
    Friend Function GetOfflineClientDetails(ByRef lPosFeatures As Integer, ByRef lOfflineClientPrivileges As Integer,
                                            ByRef lKeySlotIndex As Integer, ByVal strClientId As String, ByVal strMerchantId As String,
                                            ByRef strCardSchemeInfo As String, ByRef strCardSchemePinSlots As String,
                                            ByRef strUnsupportedDataEntryTypes As String) As Integer

        Try
            GetOfflineClientDetails = CommsResult.PRRES_FAILURE
            Dim oCardConfig As TPRCardConfiguration
            oCardConfig = New TPRCardConfiguration(Me)
            If oCardConfig.ReadConfiguration(_parameters.strOfflineConfigFileLocation, True, strMerchantId, strClientId) <> 0 Then
                m_strErrorMessage = oCardConfig.strErrorMessage
                m_lErrorCode = oCardConfig.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Else
                'we have loaded up the appropriate card conifiguration file
                oCardConfig.GetKeySlotIndex(lKeySlotIndex)
                lOfflineClientPrivileges = oCardConfig.GetOfflineClientPrivileges()
                oCardConfig.GetPosfeatures(lPosFeatures)
                strCardSchemeInfo = oCardConfig.SupportedCardSchemes
                strCardSchemePinSlots = oCardConfig.CardSchemePinSlots
                strUnsupportedDataEntryTypes = oCardConfig.UnSupportedDataEntryTypes

                GetOfflineClientDetails = CommsResult.PRRES_SUCCESS
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.GetOfflineClientDetails() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetOfflineClientDetails = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    Friend Sub SetClientAsLoggedIn(ByVal strMerchantId As String, ByVal strClientId As String)
        m_strClientID = strClientId
        m_strMerchantID = strMerchantId
        m_lClientState = CLIENT_STATE.CS_LOGGEDIN
        ' With the successful login/logout logging bit set, this writes a line such as "M1,C1
        ' logged in, Mode=Online".
        If _parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_SUCCESSFULLOGINLOGOUT) Then TPRClientLog.Logit(strMerchantId & "," & strClientId & " logged in, Mode=" & Iif(m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE, "Online", "Offline"), False)
    End Sub

    Friend Sub SetClientAsLoggedOut()
        ' Acts only when logged in, so a second call, for example from Disconnect after an earlier
        ' logout, neither logs nor changes anything.
        If m_lClientState = CLIENT_STATE.CS_LOGGEDIN Then
            If _parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_SUCCESSFULLOGINLOGOUT) Then TPRClientLog.Logit(m_strMerchantID & "," & m_strClientID & " logged out, Mode=" & Iif(m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE, "Online", "Offline"), False)
            m_strClientID = ""
            m_strMerchantID = ""
            m_lClientState = CLIENT_STATE.CS_NOTLOGGEDIN
        End If
    End Sub

    Friend Function IsClientLoggedIn() As Boolean
        IsClientLoggedIn = Iif(m_lClientState = CLIENT_STATE.CS_LOGGEDIN, True, False)
    End Function

    Public Function InOfflineMode() As Boolean
        InOfflineMode = Iif(m_lCommsMode = COMMUNICATIONS_MODE.CM_OFFLINE, True, False)
    End Function

    Friend Function GetCurrentMerchantID() As String
        Select Case m_lClientState
            Case CLIENT_STATE.CS_NOTLOGGEDIN
                GetCurrentMerchantID = ""
            Case Else
                GetCurrentMerchantID = m_strMerchantID
        End Select
    End Function

    Friend Function GetCurrentClientID() As String
        Select Case m_lClientState
            Case CLIENT_STATE.CS_NOTLOGGEDIN
                GetCurrentClientID = ""
            Case Else
                GetCurrentClientID = m_strClientID
        End Select
    End Function

    ''' <summary>
    ''' Routes a request either to the PayRouter link or to the SmartManager link. The SmartManager
    ''' path passes neither lPacketType nor oTxInfo. Returns 0 or 1, copying the comms error on
    ''' failure.
    ''' </summary>
    Friend Function SendAndReceive(ByVal lPacketType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE, ByVal lPacketTimeoutType As TPayRouterComms.PRCOMMS_TIMEOUT,
                                   ByVal strOutPacket As String, ByRef strInHeader As String,
                                   ByRef strInPayload As String, Optional ByVal bSmartManagerPacket As Boolean = False,
                                   Optional ByRef oTxInfo As PRClientTransInfo = Nothing) As Integer


        Try
            If Not bSmartManagerPacket Then
                If m_oComm.SendAndReceive(lPacketType, lPacketTimeoutType, strOutPacket, strInHeader, strInPayload, oTxInfo) <> 0 Then
                    m_strErrorMessage = m_oComm.strErrorMessage
                    m_lErrorCode = m_oComm.lErrorCode
                    SendAndReceive = CommsResult.PRRES_FAILURE
                Else
                    SendAndReceive = CommsResult.PRRES_SUCCESS
                End If
            Else
                If m_oComm.SmSendAndReceive(lPacketTimeoutType, strOutPacket, strInHeader, strInPayload) <> 0 Then
                    m_strErrorMessage = m_oComm.strErrorMessage
                    m_lErrorCode = m_oComm.lErrorCode
                    SendAndReceive = CommsResult.PRRES_FAILURE
                Else
                    SendAndReceive = CommsResult.PRRES_SUCCESS
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.SendAndReceive() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            SendAndReceive = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    Friend Sub BackgroundCheckConnection()
        Try
            ' Exceptions are swallowed, including the one raised when m_oComm is Nothing.
            m_oComm.CheckConnection()
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    Friend Function GetAesSessionKey() As String
        Return m_strAesSessionKey
    End Function

    Friend Function GetAesInitVector() As String
        Return m_strAesInitVector
    End Function

    Friend Function GetPayRouterIndex() As Integer
        Try
            ' Returns -1 when no comms object exists, because the exception from a Nothing m_oComm
            ' is caught.
            Return m_oComm.lConnectionIndex
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Works through the local confirm file, grouped by the PayRouter index stored with each
    ''' record. Index 0 records are confirmed in offline mode; records for indexes 1 to 10 go
    ''' through a temporary connection to that PayRouter. Successfully confirmed records are
    ''' deleted, and failures stay for a later startup.
    ''' </summary>
    Friend Sub ProcessLocalConfirmations(ByVal bSecureConnection As Boolean)
        Dim oConfirmFile As TPRConfirmFile
        Dim lRecordIdArray(0) As Integer
        Dim lRecordCount As Integer
        Dim iPRConnectionIndexCount As Integer
        Dim iPRConnectionIndex As Integer
        Dim bFailed As Boolean

        Dim lDeleteRecordsArray(0) As Integer
        Dim lDeleteRecordsCount As Integer

        Dim lRecordIndex As Integer
        Dim lRecordNumber As Integer

        Dim strRecordMerchantId As String = ""
        Dim strRecordClientId As String = ""
        Dim strRecordTrans As String = ""

        Dim oConfirm As TPrConfirmPacket
        Dim oTxData As PRClientTransInfo
        Dim oConfirmTrans As TPRInternalConfirmTransaction
        Dim clientSession As PRClientSession

        Try
            clientSession = Me ' just to initialise value so that Me can be passed as reference
            oConfirmFile = New TPRConfirmFile(clientSession)
            oConfirmTrans = New TPRInternalConfirmTransaction(clientSession)
            oTxData = New PRClientTransInfo


            TPRClientLog.Logit("Checking for local transaction confirmation requests...", False)

            ' The backup confirm file is used only when a backup location is configured.
            If oConfirmFile.InitTransactionFile(_parameters.strConfirmFileLocation, _parameters.strBackupConfirmFileLocation, Iif(Len(_parameters.strBackupConfirmFileLocation) > 0, True, False)) <> 0 Then
                TPRClientLog.LogErrorCodeAndMsg(oConfirmFile.lErrorCode, oConfirmFile.strErrorMessage)
            Else
                If oConfirmFile.DoesTransactionFileExist() Then
                    bFailed = False
                    ' The loop covers index 0 plus PayRouter indexes 1 to 10, eleven passes in
                    ' all.
                    iPRConnectionIndexCount = 10
                    iPRConnectionIndex = 0
                    lDeleteRecordsCount = 0
                    Do While iPRConnectionIndex <= iPRConnectionIndexCount And Not bFailed
                        ' The delete list is reset for every index, so each batch removes only
                        ' records confirmed in that pass.
                        lDeleteRecordsCount = 0
                        ReDim lDeleteRecordsArray(0)
                        ' A read error for one index is logged and the loop moves to the next
                        ' index.
                        If oConfirmFile.GetRecordIdsBasedOnPayRouterIndex(iPRConnectionIndex, lRecordIdArray, lRecordCount) <> 0 Then
                            TPRClientLog.LogErrorCodeAndMsg(oConfirmFile.lErrorCode, oConfirmFile.strErrorMessage)
                        Else
                            If lRecordCount <> 0 Then
                                TPRClientLog.Logit(lRecordCount & " transaction confirmation requests found for PayRouterIndex(" & iPRConnectionIndex & ")", False)

                                Dim bConnectFailed = False

                                If iPRConnectionIndex > 0 Then
                                    ' Connect.

                                    m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE
                                    ' If the secondary PayRouter cannot be reached, that index's
                                    ' records are left in the file untouched.
                                    If InternalConnect(iPRConnectionIndex, bSecureConnection) <> 0 Then
                                        bConnectFailed = True
                                    End If
                                Else
                                    ' For index 0, the comms object is started only when offline
                                    ' transactions are stored on the PED. The mode is set to
                                    ' offline either way.
                                    If _parameters.bStoreOfflineTxsOnPed Then
                                        m_oComm.StartClient(False, True, 0)
                                    End If
                                    m_lCommsMode = COMMUNICATIONS_MODE.CM_OFFLINE
                                End If

                                If Not bConnectFailed Then

                                    lRecordIndex = 0
                                    Do While lRecordIndex < lRecordCount And Not bFailed

                                        ' A record that cannot be read is logged and skipped, so
                                        ' it is neither confirmed nor deleted.
                                        If oConfirmFile.GetRecordByRecordIndex(lRecordNumber, strRecordMerchantId, strRecordClientId, strRecordTrans, lRecordIdArray(lRecordIndex)) <> 0 Then
                                            TPRClientLog.LogErrorCodeAndMsg(oConfirmFile.lErrorCode, oConfirmFile.strErrorMessage)
                                        Else
                                            clientSession = Me
                                            oConfirm = New TPrConfirmPacket(clientSession)
                                            oTxData = New PRClientTransInfo
                                            oConfirm.oTxInfo = oTxData
                                            oConfirm.BreakOutRequestPacket(strRecordTrans)

                                            ' The confirm runs as the record's merchant and
                                            ' client. The login state is set directly for the call
                                            ' and cleared afterwards, bypassing
                                            ' SetClientAsLoggedIn and SetClientAsLoggedOut, so no
                                            ' login or logout lines are logged.
                                            m_strMerchantID = strRecordMerchantId
                                            m_strClientID = strRecordClientId
                                            m_lClientState = CLIENT_STATE.CS_LOGGEDIN

                                            ' Only a zero result queues the record id for
                                            ' deletion. The array grows by one per success:
                                            ' successes for ids 7 and 9 give (7, 9) with a count
                                            ' of 2.
                                            If oConfirmTrans.ConfirmTransaction(oConfirm.strClientID, oConfirm.lTransRefNo, oConfirm.lConfirmType, oConfirm.strAuthCode, oConfirm.bUsingZenvitoReader, oTxData, True, , , oConfirm.bFuelTransaction) = 0 Then
                                                ReDim Preserve lDeleteRecordsArray(lDeleteRecordsCount)
                                                lDeleteRecordsArray(lDeleteRecordsCount) = lRecordIdArray(lRecordIndex)
                                                lDeleteRecordsCount = lDeleteRecordsCount + 1
                                            End If

                                            m_strMerchantID = ""
                                            m_strClientID = ""
                                            m_lClientState = CLIENT_STATE.CS_NOTLOGGEDIN
                                        End If
                                        lRecordIndex = lRecordIndex + 1
                                    Loop

                                    'delete processed confirms
                                    If lDeleteRecordsCount > 0 Then
                                        ' Deletion runs once per index, after all its records were
                                        ' tried. An exception before this point skips the
                                        ' deletion, and the whole batch stays in the file.
                                        If oConfirmFile.DeleteRecordsByRecordIndex(lDeleteRecordsArray, lDeleteRecordsCount) <> 0 Then
                                            TPRClientLog.LogErrorCodeAndMsg(oConfirmFile.lErrorCode, oConfirmFile.strErrorMessage)
                                        End If
                                    End If
                                    TPRClientLog.Logit(lDeleteRecordsCount & " transaction confirmation request(s) processed for " &
                                                       "PayRouterIndex(" & iPRConnectionIndex & ")", False)
                                    ' Only connections opened by InternalConnect are closed here.
                                    ' The index 0 path leaves whatever it started.
                                    If iPRConnectionIndex > 0 Then
                                        ' disconnect from the secondary PayRouter
                                        InternalDisconnect()
                                    End If
                                End If
                            End If
                        End If

                        iPRConnectionIndex = iPRConnectionIndex + 1
                    Loop
                End If

            End If

            TPRClientLog.Logit("Local transaction confirmation request processing finished.", False)

        Catch ex As Exception
            ' just to return
        End Try
    End Sub

    ''' <summary>
    ''' Single-attempt form of Connect's online path: it starts the comms at the given index with
    ''' its second flag False and performs the same key exchange and expiry refresh. It does not
    ''' retry, switch servers, fall back offline or upload offline transactions.
    ''' </summary>
    Private Function InternalConnect(ByRef lConnectionIndex As Object, ByVal bSecureConnection As Boolean) As Integer

        Dim oSessionKey As TPRClientSessionKey
        Dim oKeyFile As TPrEncryptionKeyFile
        Dim clientSession As PRClientSession
        Try

            InternalConnect = CommsResult.PRRES_FAILURE

            m_lCommsMode = COMMUNICATIONS_MODE.CM_ONLINE

            'establish connection to secondary PayRouter
            If m_oComm.StartClient(True, False, lConnectionIndex) <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
            Else
                'successful connection
                If bSecureConnection Or (_parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2 Or _parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3) Then
                    'check key index on the server
                    oKeyFile = New TPrEncryptionKeyFile
                    If oKeyFile.ReadConfiguration(_parameters.strEncryptionKeyFileLocation) <> 0 Then
                        m_strErrorMessage = oKeyFile.strErrorMessage
                        m_lErrorCode = oKeyFile.lErrorCode
                    Else
                        clientSession = Me
                        oSessionKey = New TPRClientSessionKey(clientSession)

                        'send session key using existing RSA public key
                        If GenerateSessionKeyAndIv(Iif(bSecureConnection, PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3, _parameters.lEncryptionType)) = 0 Then
                            If oSessionKey.SendSessionKey(oKeyFile.strKey, m_strAesSessionKey, m_strAesInitVector, oKeyFile.lKeyIndex) <> 0 Then
                                'if we get here then something is wrong with applying the
                                'supplied RSA key. to exchange session keys
                                'try to obtain another public key from the server again
                                If oSessionKey.lErrorCode = ERRNO_PRSESSION_REJECTEDKEY Then
                                    ' Same recovery as in Connect: after a rejected key, a new
                                    ' public key is fetched, saved, and the session key is sent
                                    ' once more.
                                    If GetNewRsaPublicKey(oKeyFile, True) = 0 Then
                                        If oSessionKey.SendSessionKey(oKeyFile.strKey, m_strAesSessionKey, m_strAesInitVector, oKeyFile.lKeyIndex) <> 0 Then
                                            m_strErrorMessage = oSessionKey.strErrorMessage
                                            m_lErrorCode = oSessionKey.lErrorCode
                                            InternalConnect = CommsResult.PRRES_FAILURE
                                        Else
                                            InternalConnect = CommsResult.PRRES_SUCCESS
                                        End If
                                    Else
                                        InternalConnect = CommsResult.PRRES_FAILURE
                                    End If
                                Else
                                    m_strErrorMessage = oSessionKey.strErrorMessage
                                    m_lErrorCode = oSessionKey.lErrorCode
                                    InternalConnect = CommsResult.PRRES_FAILURE
                                End If
                            Else
                                'key exchange succeeded so return
                                'check date to see if public key has expired
                                If oKeyFile.dtKeyExpiryDate < Today() Then
                                    'we need to get a new public key
                                    If GetNewRsaPublicKey(oKeyFile, False) = 0 Then
                                        ' An expired stored key is replaced and the session key
                                        ' resent, exactly as in Connect.
                                        If oSessionKey.SendSessionKey(oKeyFile.strKey, m_strAesSessionKey, m_strAesInitVector, oKeyFile.lKeyIndex) <> 0 Then
                                            m_strErrorMessage = oSessionKey.strErrorMessage
                                            m_lErrorCode = oSessionKey.lErrorCode
                                            InternalConnect = CommsResult.PRRES_FAILURE
                                        Else
                                            InternalConnect = CommsResult.PRRES_SUCCESS
                                        End If
                                    Else
                                        InternalConnect = CommsResult.PRRES_FAILURE
                                    End If
                                Else
                                    InternalConnect = CommsResult.PRRES_SUCCESS
                                End If
                            End If
                            If InternalConnect = CommsResult.PRRES_SUCCESS And _parameters.bOfflineModeEnabled Then
                                TPRClientLog.Logit("Operating in online mode", False)
                            End If
                        End If
                    End If
                Else
                    'bypass RSA key exchange
                    InternalConnect = CommsResult.PRRES_SUCCESS
                    If _parameters.bOfflineModeEnabled Then
                        TPRClientLog.Logit("Operating in online mode", False)
                    End If
                End If
                If InternalConnect = CommsResult.PRRES_FAILURE Then
                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.InternalConnect() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            InternalConnect = CommsResult.PRRES_FAILURE
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Unlike Disconnect, this leaves the login state alone; ProcessLocalConfirmations manages that
    ''' itself.
    ''' </summary>
    Private Sub InternalDisconnect()
        Try
            If m_oComm.StopClient() <> 0 Then
                m_strErrorMessage = m_oComm.strErrorMessage
                m_lErrorCode = m_oComm.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRConnectionControl.InternalDisconnect() Failed - " & ex.Message
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Sub

    Friend Function IsSecureConnection() As Boolean
        Try
            ' If m_oComm is Nothing, the exception is swallowed and the function returns the
            ' Boolean default, False.
            Return m_oComm.bSecureConnection
        Catch ex As Exception
            'ignore
        End Try
    End Function

    Friend Function StandInReConnect(ByRef oTxInfo As PRClientTransInfo, ByRef oStandIn As TPRClientStandInCheck) As Long
        Dim lCurrentPayRouter As Long
        Dim lConnectionIndex(0) As Long
        Dim lConnectionIndexCount As Long
        Dim bCheckSuccessful As Boolean
        Dim lLoop As Long
        Dim lReturnCode As Long
        Dim oLogin As PRClientLogin
        Dim strMerchantId As String
        Dim strClientId As String
        Dim strPassword As String = ""
        Dim lClientType As PRClientLogin.PRLOGIN_CLIENTTYPE

        Try
            oLogin = New PRClientLogin
            strPassword = ""
            StandInReConnect = CommsResult.PRRES_FAILURE

            ' The current index is kept so the original PayRouter can be reconnected if every
            ' alternative fails.
            lCurrentPayRouter = GetPayRouterIndex()

            'first try to login to other PayRouters
            GetConnectionIndexes(lConnectionIndex, lConnectionIndexCount, m_oComm.lConnectionIndex)
            ' The candidate list excludes the current index and any router with the same address.
            ' When it is empty, the session is left as it is and the call succeeds without logging
            ' out.
            If lConnectionIndexCount = 0 Then
                'there are no other PayRouters so we can just continue
                StandInReConnect = CommsResult.PRRES_SUCCESS
            Else
                ' Credentials and identity are captured before Disconnect. A successful Disconnect
                ' clears m_strMerchantID and m_strClientID through SetClientAsLoggedOut.
                GetLoginInfo(strPassword, lClientType)
                strMerchantId = m_strMerchantID
                strClientId = m_strClientID

                'force logout and disconnect here
                oLogin.Logout()
                ' Disconnect from the current PayRouter.
                Me.Disconnect()
                bCheckSuccessful = False
                lLoop = 1
                ' lLoop is 1-based and the candidate array 0-based, hence lLoop - 1. With
                ' candidates (1, 5), index 1 is tried first, then 5. A failed connect moves
                ' straight to the next candidate.
                Do While Not bCheckSuccessful And lLoop <= lConnectionIndexCount
                    'reconnect/login
                    If m_oComm.StartClient(True, True, lConnectionIndex(lLoop - 1), True) = 0 Then
                        If oLogin.Login(strMerchantId, strClientId, strPassword, lClientType) = PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN Then
                            ' A nonzero check result logs out and disconnects, and the loop tries
                            ' the next candidate.
                            lReturnCode = oStandIn.DoStandInCheck(oTxInfo, oStandIn.strPan, oStandIn.strTrackData)
                            If lReturnCode = 0 Then
                                bCheckSuccessful = True
                                StandInReConnect = 0
                            Else
                                'force logout and disconnect here
                                oLogin.Logout()
                                ' Disconnect from the current PayRouter.
                                Me.Disconnect()
                            End If
                        Else
                            ' Disconnect from the current PayRouter.
                            Me.Disconnect()
                        End If
                    End If
                    lLoop = lLoop + 1
                Loop

                ' After all candidates fail, the original index is reconnected. If login fails
                ' there, the session disconnects, Connect runs with forced offline, login is
                ' attempted again, and success is reported whatever that login returns. If the
                ' original cannot be started, the result stays PRRES_FAILURE.
                If Not bCheckSuccessful Then
                    'we need to try reschedule the original connection here
                    'we need to start a new connection with a greater support time
                    If m_oComm.StartClient(True, True, lCurrentPayRouter, True) = 0 Then
                        'successful connection so login here
                        If oLogin.Login(strMerchantId, strClientId, strPassword, lClientType) = PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN Then
                            StandInReConnect = CommsResult.PRRES_SUCCESS
                        Else
                            ' Disconnect from the current PayRouter.
                            Me.Disconnect()
                            Me.Connect(True, False, 0, True)
                            oLogin.Login(strMerchantId, strClientId, strPassword, lClientType)
                            StandInReConnect = CommsResult.PRRES_SUCCESS
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPrConnectionControl.StandInReConnect() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            StandInReConnect = CommsResult.PRRES_FAILURE
        End Try
    End Function

    ''' <summary>
    ''' Lists configured PayRouter indexes other than the current one. Blank addresses and addresses
    ''' equal to the current one are skipped. Example: current index 2 with addresses 1="a", 2="b",
    ''' 3="b", 4="" and 5="c" gives (1, 5) and a count of 2.
    ''' </summary>
    Private Sub GetConnectionIndexes(ByRef lConnectionIndex() As Long, ByRef lConnectionIndexCount As Long, ByVal lCurrentConnectionIndex As Long)
        Dim lLoop As Long
        Dim bAddConnectionIndex As Boolean
        Dim strCurrentConnectionIndexAddress As String = ""

        Try
            lConnectionIndexCount = 0
            'get ip address for current connection index
            strCurrentConnectionIndexAddress = GetIpAddressByIndex(lCurrentConnectionIndex)
            For lLoop = 1 To 10
                bAddConnectionIndex = False
                If Not lCurrentConnectionIndex = lLoop Then
                    ' Cases 0 to 9 match indexes 1 to 10: lLoop 3 selects case 2, which checks
                    ' strIPAddress3.
                    Select Case lLoop - 1
                        Case 0
                            If _parameters.strIPAddress1 <> "" And _parameters.strIPAddress1 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 1
                            If _parameters.strIPAddress2 <> "" And _parameters.strIPAddress2 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 2
                            If _parameters.strIPAddress3 <> "" And _parameters.strIPAddress3 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 3
                            If _parameters.strIPAddress4 <> "" And _parameters.strIPAddress4 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 4
                            If _parameters.strIPAddress5 <> "" And _parameters.strIPAddress5 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 5
                            If _parameters.strIPAddress6 <> "" And _parameters.strIPAddress6 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 6
                            If _parameters.strIPAddress7 <> "" And _parameters.strIPAddress7 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 7
                            If _parameters.strIPAddress8 <> "" And _parameters.strIPAddress8 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 8
                            If _parameters.strIPAddress9 <> "" And _parameters.strIPAddress9 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                        Case 9
                            If _parameters.strIPAddress10 <> "" And _parameters.strIPAddress10 <> strCurrentConnectionIndexAddress Then bAddConnectionIndex = True
                    End Select
                End If
                If bAddConnectionIndex Then
                    ' The array grows by one per accepted index. With no accepted index, the
                    ' caller's array is left as given and the count is 0.
                    ReDim Preserve lConnectionIndex(lConnectionIndexCount)
                    lConnectionIndex(lConnectionIndexCount) = lLoop
                    lConnectionIndexCount = lConnectionIndexCount + 1
                End If
            Next
        Catch ex As Exception
            'just ignore and go home
        End Try
    End Sub

    Private Function GetIpAddressByIndex(ByVal lConnectionIndex As Long) As String
        ' Any index outside 1 to 10, such as 0 or -1, gives "", so every non-blank address counts
        ' as different from it.
        Select Case lConnectionIndex
            Case 1
                GetIpAddressByIndex = _parameters.strIPAddress1
            Case 2
                GetIpAddressByIndex = _parameters.strIPAddress2
            Case 3
                GetIpAddressByIndex = _parameters.strIPAddress3
            Case 4
                GetIpAddressByIndex = _parameters.strIPAddress4
            Case 5
                GetIpAddressByIndex = _parameters.strIPAddress5
            Case 6
                GetIpAddressByIndex = _parameters.strIPAddress6
            Case 7
                GetIpAddressByIndex = _parameters.strIPAddress7
            Case 8
                GetIpAddressByIndex = _parameters.strIPAddress8
            Case 9
                GetIpAddressByIndex = _parameters.strIPAddress9
            Case 10
                GetIpAddressByIndex = _parameters.strIPAddress10
            Case Else
                GetIpAddressByIndex = ""
        End Select
    End Function
    Friend Function GetSmAesSessionKey() As String
        Return m_strSmAesSessionKey
    End Function

    Friend Function GetSmAesInitVector() As String
        Return m_strSmAesInitVector
    End Function


    Friend Function AutoResponseLogin() As Boolean
        ' These auto-response flags come straight from the copied parameters and need
        ' CreateObjects to have run.
        Return _parameters.bAutoResponseLogin
    End Function

    Friend Function AutoResponseLogout() As Boolean
        Return _parameters.bAutoResponseLogout
    End Function

    Friend Function AutoResponseChangePassword() As Boolean
        Return _parameters.bAutoResponseChangePassword
    End Function

    Friend Function AutoResponseEndSession() As Boolean
        Return _parameters.bAutoResponseEndSession
    End Function

    Friend Function IsTokenTransaction(ByVal strCardNumber As String, ByVal bKeyed As Boolean) As Boolean
        Dim bIsToken As Boolean = False
        ' Only keyed entries count. The prefix test ignores case, so a keyed "tok:1234" is a
        ' token, while the same number swiped, or anything shorter than four characters, is not.
        If bKeyed Then
            If Len(strCardNumber) >= 4 Then
                If Ucase$(Left$(strCardNumber, 4)) = "TOK:" Then bIsToken = True
            End If
        End If
        Return bIsToken
    End Function

    Friend Sub SetLoginInfo(ByVal strPassword As String, ByVal lClientType As PRClientLogin.PRLOGIN_CLIENTTYPE)
        Try
            ' Plain-string overload; the SecureString overload below stores into the same fields.
            m_strLoginPassword = strPassword
            m_lLoginCientType = lClientType
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub SetLoginInfo(ByVal secureString As System.Security.SecureString,
                            ByVal lClientType As PRClientLogin.PRLOGIN_CLIENTTYPE)
        Dim ptr As IntPtr = IntPtr.Zero
        Try
            ' The SecureString is copied to unmanaged Unicode memory and read back into a managed
            ' string, because the stored password is kept as a String.
            ptr = SecureStringToGlobalAllocUnicode(secureString)
            m_strLoginPassword = PtrToStringUni(ptr)
            m_lLoginCientType = lClientType
        Catch ex As Exception
            'ignore error
        Finally
            ' The Finally block zeroes and frees the unmanaged copy even when reading it back
            ' failed.
            ZeroFreeGlobalAllocUnicode(ptr)
        End Try
    End Sub

    Friend Sub GetLoginInfo(ByRef strPassword As String, ByRef lClientType As PRClientLogin.PRLOGIN_CLIENTTYPE)
        Try
            strPassword = m_strLoginPassword
            lClientType = m_lLoginCientType
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub SetLastTransWasSwipeFallback(ByVal bWasFallback)
        ' The parameter has no declared type, so under Option Strict Off it arrives as Object and
        ' is converted to Boolean on assignment.
        m_bLastTransWasSwipeFallback = bWasFallback
    End Sub

    Friend Function WasLastTransSwipeFallback() As Boolean
        WasLastTransSwipeFallback = m_bLastTransWasSwipeFallback
    End Function

    ''' <summary>
    ''' Splits an error response payload as CSV and returns its message in errorMessage. The result
    ''' is PRRES_SUCCESS when at least one field is found. A failed split stores the breakout error
    ''' code; an empty payload leaves errorMessage unchanged and returns PRRES_FAILURE.
    ''' </summary>
    Friend Function BreakoutErrorMessage(ByVal payload As String, ByRef errorMessage As String) As Integer
        Dim lFieldCount As Integer
        Dim strFields(0) As String

        BreakoutErrorMessage = CommsResult.PRRES_FAILURE

        Try
            Dim oCsv As New CSVRecord
            If oCsv.BreakOutFields(strFields, lFieldCount, payload) <> 0 Then
                m_strErrorMessage = "Failed breaking out Error response packet"
                m_lErrorCode = ERRNO_ERRORRESPONSE_BREAKOUT_ERROR
            Else
                If lFieldCount > 0 Then
                    errorMessage = strFields(0)
                    ' get the second field and use that if it exists to shows the error in the terminal's language
                    If lFieldCount = ErrorResponseCount.FieldCount_v80 AndAlso Not _useDefaultLanguage AndAlso Not String.IsNullOrEmpty(strFields(1)) Then
                        errorMessage = strFields(1)
                    End If
                    BreakoutErrorMessage = CommsResult.PRRES_SUCCESS
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged through ApplicationLog and the result stays PRRES_FAILURE,
            ' though errorMessage may already hold the first field.
            Zenvito.Library.Common.ApplicationLog.LogException(ex)
        End Try
    End Function

    Friend Sub StoreExtraInfoObject(ByRef oExtraInfo As TPRExtraPacketData)
        ' Copies every field into a new object, so later changes the caller makes to its own
        ' object are not seen by the session.
        m_oExtraInfo = New TPRExtraPacketData
        m_oExtraInfo.strMerchantID = oExtraInfo.strMerchantID
        m_oExtraInfo.strClientID = oExtraInfo.strClientID
        m_oExtraInfo.lCardReaderIndex = oExtraInfo.lCardReaderIndex
        m_oExtraInfo.strIsoCurrCodeNumeric = oExtraInfo.strIsoCurrCodeNumeric
        m_oExtraInfo.lTrueDataEntry = oExtraInfo.lTrueDataEntry
        m_oExtraInfo.lFloorLimit = oExtraInfo.lFloorLimit
        m_oExtraInfo.lDataFieldsBitmap = oExtraInfo.lDataFieldsBitmap
        m_oExtraInfo.lAllowedTransactionsBitmap = oExtraInfo.lAllowedTransactionsBitmap
        m_oExtraInfo.strAllowedCurrencies = oExtraInfo.strAllowedCurrencies
        m_oExtraInfo.lLimitRecID = oExtraInfo.lLimitRecID
        m_oExtraInfo.lAcquirerRecID = oExtraInfo.lAcquirerRecID
        m_oExtraInfo.bUnderFloorLimit = oExtraInfo.bUnderFloorLimit
        m_oExtraInfo.bAllowPinBypass = oExtraInfo.bAllowPinBypass
        m_oExtraInfo.lStandInFloorLimit = oExtraInfo.lStandInFloorLimit
        m_oExtraInfo.lCashFloorLimit = oExtraInfo.lCashFloorLimit
        m_oExtraInfo.lStandInCashFloorLimit = oExtraInfo.lStandInCashFloorLimit
        m_oExtraInfo.lMaxTransactionAmount = oExtraInfo.lMaxTransactionAmount
        m_oExtraInfo.lMaxCashAmount = oExtraInfo.lMaxCashAmount
        m_oExtraInfo.strCardClass = oExtraInfo.strCardClass
        m_oExtraInfo.bClearFallback = oExtraInfo.bClearFallback
        m_oExtraInfo.lFallbackResponse = oExtraInfo.lFallbackResponse
        m_oExtraInfo.strPacketType = oExtraInfo.strPacketType
        m_oExtraInfo.bNoUsingZenvitoReader = oExtraInfo.bNoUsingZenvitoReader
    End Sub

    Friend Sub gRetrieveExtraInfoObject(ByRef oExtraInfo As TPRExtraPacketData)
        ' Copies into the caller's existing object. StoreExtraInfoObject must have run first;
        ' otherwise m_oExtraInfo is Nothing and the resulting exception is not caught here.
        oExtraInfo.strMerchantID = m_oExtraInfo.strMerchantID
        oExtraInfo.strClientID = m_oExtraInfo.strClientID
        oExtraInfo.lCardReaderIndex = m_oExtraInfo.lCardReaderIndex
        oExtraInfo.strIsoCurrCodeNumeric = m_oExtraInfo.strIsoCurrCodeNumeric
        oExtraInfo.lTrueDataEntry = m_oExtraInfo.lTrueDataEntry
        oExtraInfo.lFloorLimit = m_oExtraInfo.lFloorLimit
        oExtraInfo.lDataFieldsBitmap = m_oExtraInfo.lDataFieldsBitmap
        oExtraInfo.lAllowedTransactionsBitmap = m_oExtraInfo.lAllowedTransactionsBitmap
        oExtraInfo.strAllowedCurrencies = m_oExtraInfo.strAllowedCurrencies
        oExtraInfo.lLimitRecID = m_oExtraInfo.lLimitRecID
        oExtraInfo.lAcquirerRecID = m_oExtraInfo.lAcquirerRecID
        oExtraInfo.bUnderFloorLimit = m_oExtraInfo.bUnderFloorLimit
        oExtraInfo.bAllowPinBypass = m_oExtraInfo.bAllowPinBypass
        oExtraInfo.lStandInFloorLimit = m_oExtraInfo.lStandInFloorLimit
        oExtraInfo.lCashFloorLimit = m_oExtraInfo.lCashFloorLimit
        oExtraInfo.lStandInCashFloorLimit = m_oExtraInfo.lStandInCashFloorLimit
        oExtraInfo.lMaxTransactionAmount = m_oExtraInfo.lMaxTransactionAmount
        oExtraInfo.lMaxCashAmount = m_oExtraInfo.lMaxCashAmount
        oExtraInfo.strCardClass = m_oExtraInfo.strCardClass
        oExtraInfo.bClearFallback = m_oExtraInfo.bClearFallback
        oExtraInfo.lFallbackResponse = m_oExtraInfo.lFallbackResponse
        oExtraInfo.strPacketType = m_oExtraInfo.strPacketType
        oExtraInfo.bNoUsingZenvitoReader = m_oExtraInfo.bNoUsingZenvitoReader
    End Sub

    Friend Sub FilterPayRouterError(ByVal lErrorCode As Integer, ByVal strErrorMessage As String, ByRef lNewErrorCode As Integer, ByRef strNewErrorMessage As String)
        Try
            ' An alternate message from the filter tables replaces the server text when one exists
            ' for the code.
            strNewErrorMessage = m_oFilterError.GetAlternateErrorMessage(lErrorCode)
            If strNewErrorMessage = "" Then
                strNewErrorMessage = strErrorMessage
            End If
            ' Codes the filter marks as general server errors become ERRNO_PAYROUTERGENERAL; other
            ' codes pass through. If the filter throws, the code and message come back unchanged.
            If m_oFilterError.IsGeneralServerErrorCode(lErrorCode) Then
                'General Server error code - do not send back to POS !
                lNewErrorCode = ERRNO_PAYROUTERGENERAL
            Else
                lNewErrorCode = lErrorCode
            End If
        Catch ex As Exception
            lNewErrorCode = lErrorCode
            strNewErrorMessage = strErrorMessage
        End Try
    End Sub

    Friend Sub SetStatusCodeAndMessage(ByVal strMessage As String, ByVal lCode As Integer)
        Dim strLocalisedStatusMsg As String

        Try
            ' The stored message is the localised text when the converter has one for the code,
            ' else the given text. The status file gets the original strMessage, not the localised
            ' one.
            strLocalisedStatusMsg = m_oStatusMsgConvertor.LocaliseStatusMsg(lCode)
            If strLocalisedStatusMsg <> "" Then
                m_strStatusMessage = strLocalisedStatusMsg
            Else
                m_strStatusMessage = strMessage
            End If
            m_lStatusCode = lCode
            If _parameters.bWriteToStatusFile = True Then
                WriteToStatusFile(strMessage, lCode)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub WriteToStatusFile(ByVal strMessage As String, ByVal lCode As Integer)
        Dim oFs As Zenvito.Library.Common.FileSystem
        Dim iFileID As Integer
        Try
            oFs = New Zenvito.Library.Common.FileSystem
            ' Appends one "code,message" line per call, for example "12,Connecting", and writes
            ' only when OpenFile returns a positive file id. Any error is ignored.
            iFileID = oFs.OpenFile(_parameters.strStatusFileLocation + STATUSFILE_NAME, Zenvito.Library.Common.FileSystem.OpenFileMode.ForAppend)
            If iFileID > 0 Then
                oFs.WriteLineToFile(iFileID, lCode & "," & strMessage)
                oFs.CloseFile(iFileID)
            End If
            oFs = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DeleteStatusFile()
        Dim oFs As Zenvito.Library.Common.FileSystem
        Try
            oFs = New Zenvito.Library.Common.FileSystem
            ' A missing file or any other error is ignored.
            oFs.DeleteFile(_parameters.strStatusFileLocation + STATUSFILE_NAME)
            oFs = New Zenvito.Library.Common.FileSystem
        Catch ex As Exception

        End Try
    End Sub

    Friend Function GetStatusCode() As Integer
        Return m_lStatusCode
    End Function

    Friend Function GetStatusMessage() As String
        Return m_strStatusMessage
    End Function

    Friend Sub InitialiseStatusCodeAndMessage()
        ' The code resets to 0 (the PRRES_SUCCESS value) and the message to empty. With status
        ' file writing enabled, the old file is deleted so the next status lines start a new file.
        m_lStatusCode = CommsResult.PRRES_SUCCESS
        m_strStatusMessage = ""
        If _parameters.bWriteToStatusFile Then
            DeleteStatusFile()
        End If
    End Sub

    Public Sub SetRemoveCardStatusToError()
        ' Callers set and clear this flag; RemoveCardStatus reports it.
        m_RemoveCardStatus = REMOVECARD_STATUS.STATUS_ERROR
    End Sub

    Public Sub ClearRemoveCardStatus()
        m_RemoveCardStatus = REMOVECARD_STATUS.STATUS_NONE
    End Sub

#End Region

#Region "Public Properties"
    Friend Property strClearTextCardNumber As String
        Set(value As String)
            ' Stored and returned unchanged; nothing in this class clears it.
            m_strClearTextCardNumber = value
        End Set
        Get
            Return m_strClearTextCardNumber
        End Get
    End Property

    Friend Property strClearTextTrack2data As String
        Set(value As String)
            m_strClearTextTrack2Data = value
        End Set
        Get
            Return m_strClearTextTrack2Data
        End Get
    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property Parameters() As PRClientParms
        Get
            ' Returns the internal copy rather than a new one, so callers can change settings on a
            ' live session; SetSmProtocolVersion does so. It is Nothing before CreateObjects and
            ' after a complete DestroyObjects.
            Return _parameters
        End Get
    End Property

    ''' <summary>
    ''' Provides access to the multiple IP Addresses configured for SSL connections
    ''' </summary>
    ''' <value>Instance of TPRClientIPController</value>
    ''' <returns>Instance of TPRClientIPController</returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property IpController As TPrClientIPController
        Get
            ' Created in CreateObjects and set to Nothing by DestroyObjects.
            Return m_oIPController
        End Get
    End Property

    Public Property SupportedCardSchemes() As String
        Get
            Return m_strSupportedCardSchemes
        End Get
        Set(Value As String)
            m_strSupportedCardSchemes = Value
        End Set
    End Property

    Public ReadOnly Property RemoveCardStatus() As Integer
        Get
            ' The enum value is returned as an Integer, so COM callers see 0 for STATUS_NONE and 1
            ' for STATUS_ERROR.
            Return m_RemoveCardStatus
        End Get
    End Property

    Public Property CardSchemePinSlots() As String
        Get
            Return m_strCardSchemePinSlots
        End Get
        Set(Value As String)
            ' The setter takes any string as is; SetCardSchemePinSlots writes the same field.
            m_strCardSchemePinSlots = Value
        End Set
    End Property

    Public Property PrLocaleId() As String
        Get
            Return m_strPrLocaleId
        End Get
        Set(Value As String)
            m_strPrLocaleId = Value
        End Set
    End Property

    Public Property DonationAmount() As String
        Get
            Return _donationAmount
        End Get
        Set(value As String)
            _donationAmount = value
        End Set
    End Property

    Public Property CharityName() As String
        Get
            Return _charityName
        End Get
        Set(value As String)
            _charityName = value
        End Set
    End Property

    Public Property SupportedDataEntries() As String
        Get
            Return m_strSupportedDataEntries
        End Get
        Set(Value As String)
            ' The same field is filled by SetUnSupportedDataEntryTypes.
            m_strSupportedDataEntries = Value
        End Set
    End Property

#End Region
End Class
