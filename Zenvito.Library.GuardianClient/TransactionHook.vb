Option Strict On
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianServer
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PrClient

<ComClass(TransactionHook.ClassId, TransactionHook.InterfaceId, TransactionHook.EventsId)> _
Public Class TransactionHook

#Region "COM GUIDs"
    'These  GUIDs provide the COM identity for this class 
    'and its COM interfaces. If you change them, existing 
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "EE34F014-69EE-473F-A82E-2664CE97E41F"
    Public Const InterfaceId As String = "918F4AA6-EC58-4A09-9AC2-D0A541FC74AC"
    Public Const EventsId As String = "65AD641E-2408-43E0-A816-60CB8BC450E8"
#End Region

    ''' <summary>
    ''' This single object holds the state of every transaction on this instance. Each Process
    ''' call overwrites its fields in place, so overlapping calls on one instance would mix
    ''' their data. Fuel products added through AddProductInfo stay in it across calls until
    ''' InitialiseProductInfo clears them.
    ''' </summary>
    Private _internalTransactionInfo As New Zenvito.Library.TransactionData.TransactionInfo
    Private _drive As String = ""
    Private _testCaseId As String = ""
    Private _guardianConfigId As String = ""

#Region "Constructors"
    ''' <summary>
    ''' COM clients can only create the class through a public constructor with no parameters.
    ''' An instance made this way has an empty drive, test case id and configuration id.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(drive As String)
        If drive Is Nothing Then
            ' The object is still created with _drive left empty. Callers get no error beyond
            ' this log entry.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Sub
        Else
            _drive = drive
        End If
    End Sub

    Public Sub New(drive As String, testCaseId As String, guardianConfigId As String)
        ' Only testCaseId is checked. When it is Nothing, all three fields stay empty.
        ' Otherwise drive and guardianConfigId are stored as given, even if they are Nothing.
        If testCaseId Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Sub
        Else
            _drive = drive
            _testCaseId = testCaseId
            _guardianConfigId = guardianConfigId
        End If
    End Sub

#End Region

#Region "Enums"
    ''' <summary>
    ''' COM clients pass these as numbers, 0 to 7 in declaration order. Reordering or inserting
    ''' members changes what existing callers' values mean, so add new members only at the end.
    ''' </summary>
    Public Enum TRANSACTIONHOOK_TRANSACTIONTYPE
        INT_TT_SALE
        INT_TT_REFUND
        INT_TT_PREAUTH
        INT_TT_FINALAUTH
        INT_TT_PREAUTHPARTIAL
        INT_TT_FINALAUTHADVISE
        INT_TT_SALEWITHCASH
        INT_TT_ACCOUNTVERIFCATION
        ' Aliases of 002 (tester forms): each by the caption of the type the tester picks
        TRANSACTIONHOOK_PAYMENT = INT_TT_SALE
        TRANSACTIONHOOK_PAYMENTWITHCASH = INT_TT_SALEWITHCASH
        TRANSACTIONHOOK_REFUND = INT_TT_REFUND
        TRANSACTIONHOOK_FINALAUTH = INT_TT_PREAUTH
        TRANSACTIONHOOK_FINALAUTHCOMPLETION = INT_TT_FINALAUTH
        TRANSACTIONHOOK_PARTIALFINALAUTH = INT_TT_PREAUTHPARTIAL
        TRANSACTIONHOOK_FINALAUTHADVICE = INT_TT_FINALAUTHADVISE
        TRANSACTIONHOOK_ACCOUNTVERIFICATION = INT_TT_ACCOUNTVERIFCATION
        TRANSACTIONHOOK_TRANSACTIONTYPE_SALE = INT_TT_SALE
        TRANSACTIONHOOK_TRANSACTIONTYPE_REFUND = INT_TT_REFUND
        TRANSACTIONHOOK_TRANSACTIONTYPE_PREAUTHORISATION = INT_TT_PREAUTH
        TRANSACTIONHOOK_TRANSACTIONTYPE_COMPLETION = INT_TT_FINALAUTH
        TRANSACTIONHOOK_sale = INT_TT_SALE
        TRANSACTIONHOOK_CardCheck = INT_TT_ACCOUNTVERIFCATION
    End Enum
#End Region

#Region "Private Functions"
    Private Sub SetInternalTransactionInfoObject(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE,
                                                     transactionAmount As Integer,
                                                     gratuityAmount As Integer,
                                                     cashAmount As Integer,
                                                     referenceText As String,
                                                     customerPresent As Boolean,
                                                     Optional rrn As String = "")
        'Set trans type to internal Transaction Info object
        Select Case transactionType
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE
                ' Every member of the enum has a case. A number from a COM caller outside 0 to
                ' 7 matches none, so TransType keeps the value from the previous call on this
                ' instance.
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_CR_PAYMENT
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTH
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_CR_FINAL_AUTH
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTHADVISE
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_CR_FINAL_AUTH_ADVISE
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTH
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_CR_PREAUTH
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTHPARTIAL
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_CR_PREAUTH_PARTIAL
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_REFUND
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_CR_REFUND
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALEWITHCASH
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_DR_PAYMENT_WITH_CASHOUT
            Case TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_ACCOUNTVERIFCATION
                _internalTransactionInfo.TransType = Zenvito.Library.TransactionData.TransactionInfo.TransactionType.TRANS_TYPE_DR_ACCOUNT_VERIFICATION
        End Select

        ' Set the rest of the description elements
        _internalTransactionInfo.TransactionAmount = transactionAmount.ToString
        _internalTransactionInfo.GratuityAmount = gratuityAmount.ToString
        _internalTransactionInfo.CashAmount = cashAmount.ToString
        _internalTransactionInfo.ReferenceText1 = referenceText

        If customerPresent Then
            _internalTransactionInfo.TransMode = Zenvito.Library.TransactionData.TransactionInfo.TransactionMode.TRANS_MODE_CUST_IN_ATTENDANCE
        Else
            _internalTransactionInfo.TransMode = Zenvito.Library.TransactionData.TransactionInfo.TransactionMode.TRANS_MODE_CUST_NOT_IN_ATTENDANCE
        End If

        ' These come from the constructor and are copied onto every transaction this instance
        ' sends.
        _internalTransactionInfo.TestCaseId = _testCaseId
        _internalTransactionInfo.GuardianConfigId = _guardianConfigId
        ' The optional rrn defaults to an empty string, so overloads that take no RRN clear
        ' MerchantReferenceNumber instead of leaving the previous transaction's value.
        _internalTransactionInfo.MerchantReferenceNumber = rrn
    End Sub

    Private Function InternalProcess(ByRef tillInformation As TillInformation, _
                                     ByRef transInfo As TransactionInfo,
                                     customerReceiptDisabled As Boolean) As Boolean
        Dim returnValue As Boolean = False
        Try
            ' Both tests are cheap null checks, so using Or, which evaluates both sides,
            ' changes nothing. On Nothing no transaction is sent and the method returns False.
            If tillInformation Is Nothing Or transInfo Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Else
                ' Setup the till - basic declaration for fuel
                Dim processTrans As New ProcessTransaction(tillInformation, _drive)
                ' The object the caller passed in is only checked for Nothing and is then
                ' replaced. If ProcessTransaction throws, the caller's ByRef variable is
                ' left holding this fresh, empty object rather than its own.
                transInfo = New TransactionInfo

                ' initialise the internal receipt component
                GuardianClientReceiptCommon.gInitialiseReceipts()

                ' process the transaction
                processTrans.ProcessTransaction(_internalTransactionInfo, customerReceiptDisabled)
                ' get the external transaction info object
                transInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
                ' Only an authorised response returns True. Declines and every other response
                ' code return False, but transInfo is still filled in, so callers read
                ' transInfo.ResponseCode to tell a decline apart from a failure.
                If transInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                    returnValue = True
                End If
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try
        ' False covers three cases: a Nothing argument, an exception, or a response other than
        ' authorised.
        Return returnValue
    End Function

#End Region

#Region "Process Functions COM visible to VB6 and other containers"
    'Process is called when the interface is not required
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo) As Boolean

        'Set trans type to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, "", True)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, False)
    End Function
    'Process is called when the interface is not required, with customer present defined
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                customerPresent As Boolean, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo) As Boolean

        'Set trans type to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, "", customerPresent)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, False)
    End Function
    'Process is called when the interface is not required, with customer present defined and reference text enabled
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                customerPresent As Boolean, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo) As Boolean

        'Set all trans types to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, customerPresent)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, False)
    End Function
    'Process is called with a RRN for e-commerce and guardian login requirement.
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                customerPresent As Boolean, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo, _
                                transactionRRN As String) As Boolean

        'Set all trans types to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, customerPresent, transactionRRN)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, False)
    End Function

    'Process is called when the interface is not required (customer always present)
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                gratuityAmount As Integer, _
                                cashAmount As Integer, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo) As Boolean

        'Set trans type to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, gratuityAmount, cashAmount, "", True)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, False)
    End Function
    'Process with reference text
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo) As Boolean

        'Set trans type to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, True)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, False)
    End Function
    'Process with reference text and customer receipt enable flag
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo, _
                                customerReceiptDisabled As Boolean) As Boolean

        'Set trans type to internal Transaction Info object
        SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, True)

        ' process the transaction with the interface to the customer disabled
        Return InternalProcess(tillInfo, transInfo, customerReceiptDisabled)
    End Function
    'Process is called to process the transaction using PrClient - customer present defined and reference text enabled
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                customerPresent As Boolean, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo, _
                                processClientInstruction As GuardianClientUtils.ProcessClientInstruction) As Boolean

        ' All PrClient overloads start with False, so any exception leaves the result as not
        ' authorised. None of them use tillInfo, and they do not check it for Nothing.
        Dim returnCode As Boolean = False

        Try
            'Create internal transaction Info object
            SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, customerPresent)

            ' load the Guardian config data - needs to be done before transactions now required
            Dim gConfig As New GuardianConfiguration.GuardianConfig
            ' The configuration is read from _drive (C:\ when empty). It is reloaded on every call.
            GuardianConfigConstants.LoadGuardianConfig(gConfig, _drive)
            Dim guardianProcessor As New IfsfGuardianProcessor(processClientInstruction, gConfig)

            ' Start the process
            guardianProcessor.ProcessTransaction(_internalTransactionInfo)

            'Create external transaction Info object
            transInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
            ' If an exception is thrown before this point, transInfo is not assigned and the
            ' caller keeps the object it passed in.
            If transInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                returnCode = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return returnCode
    End Function
    'Process is called to process the transaction using PrClient - UK Enhancements
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                cashbackAmount As Integer, _
                                customerPresent As Boolean, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo, _
                                processClientInstruction As GuardianClientUtils.ProcessClientInstruction, _
                                transactionRRN As String) As Boolean

        Dim returnCode As Boolean = False

        Try
            'Create internal transaction Info object
            SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, cashbackAmount, referenceText, customerPresent, transactionRRN)

            ' load the Guardian config data - needs to be done before transactions now required
            Dim gConfig As New GuardianConfiguration.GuardianConfig
            GuardianConfigConstants.LoadGuardianConfig(gConfig, _drive)
            Dim guardianProcessor As New IfsfGuardianProcessor(processClientInstruction, gConfig)

            ' Start the process
            guardianProcessor.ProcessTransaction(_internalTransactionInfo)

            'Create external transaction Info object
            transInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
            If transInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                returnCode = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return returnCode
    End Function
    'Process is called to process the transaction using PrClient - customer present defined and reference text enabled
    'with a RRN for guardian login and e-commerce requirement.
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                customerPresent As Boolean, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo, _
                                processClientInstruction As GuardianClientUtils.ProcessClientInstruction, _
                                transactionRRN As String) As Boolean

        Dim returnCode As Boolean = False

        Try
            'Create internal transaction Info object
            SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, customerPresent, transactionRRN)

            ' load the Guardian config data - needs to be done before transactions now required
            Dim gConfig As New GuardianConfiguration.GuardianConfig
            GuardianConfigConstants.LoadGuardianConfig(gConfig, _drive)
            Dim guardianProcessor As New IfsfGuardianProcessor(processClientInstruction, gConfig)

            ' Start the process
            guardianProcessor.ProcessTransaction(_internalTransactionInfo)

            'Create external transaction Info object
            transInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
            If transInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                returnCode = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return returnCode
    End Function
    'Process is called to process the transaction using PrClient - customer present defined and reference text enabled and use an alternate Guardian Server config section
    Public Function Process(transactionType As TRANSACTIONHOOK_TRANSACTIONTYPE, _
                                transactionAmount As Integer, _
                                customerPresent As Boolean, _
                                referenceText As String, _
                                ByRef tillInfo As TillInformation, _
                                ByRef transInfo As TransactionInfo, _
                                processClientInstruction As GuardianClientUtils.ProcessClientInstruction, _
                                guardianServerConfigFile As String, _
                                transactionRRN As String) As Boolean

        Dim returnCode As Boolean = False

        ' This is written on every call to this overload, before any argument is checked.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Process modified", 0, Nothing, -1)

        Try
            'Create internal transaction Info object
            SetInternalTransactionInfoObject(transactionType, transactionAmount, 0, 0, referenceText, customerPresent, transactionRRN)

            ' load the Guardian config data - needs to be done before transactions now required
            Dim gConfig As New GuardianConfiguration.GuardianConfig
            ' This object is only a source for its ClientConfig section. Loading into it
            ' rather than into gConfig keeps the other sections of gConfig from being
            ' overwritten.
            Dim gConfigTest As New GuardianConfiguration.GuardianConfig
            GuardianConfigConstants.LoadGuardianConfig(gConfig, _drive)

            ' Nothing here throws NullReferenceException, which is caught below, so the call
            ' returns False without processing. A name of one character is treated the same as
            ' an empty one and the default configuration is used.
            If guardianServerConfigFile.Length > 1 Then
                ' A return of 0 means the load worked. Only the ClientConfig section is taken
                ' from the alternate file; every other section keeps the values loaded from
                ' the default location above. The default is loaded first so that a failed
                ' alternate load still leaves a complete configuration.
                If GuardianConfigConstants.LoadGuardianServerTestConfig(gConfigTest, guardianServerConfigFile) = 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Guardian Server configuration: """ & guardianServerConfigFile & """ ClientConfig section has been loaded (in TransactionHook)", 0, Nothing, -1)
                    gConfig.ClientConfig = gConfigTest.ClientConfig
                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Guardian Server configuration: """ & guardianServerConfigFile & """ ClientConfig section load failed, using default Guardian Server configuration", 0, Nothing, -1)
                End If

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Using default Guardian Server configuration", 0, Nothing, -1)
            End If


            Dim guardianProcessor As New IfsfGuardianProcessor(processClientInstruction, gConfig)

            ' Start the process
            guardianProcessor.ProcessTransaction(_internalTransactionInfo)

            'Create external transaction Info object
            transInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
            If transInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                returnCode = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return returnCode
    End Function

    ' Used to initialise the Product List to ensure that no previous products are present
    Public Sub InitialiseProductInfo()
        ' SetInternalTransactionInfoObject never touches the product list. Call this before
        ' adding the products for each new transaction, or the products from earlier ones are
        ' sent again.
        _internalTransactionInfo.FuelProductInfo.ClearAllProducts()
    End Sub

    ' Used to input product data for G4
    Public Sub AddProductInfo(productCode As String, amount As String, litres As String, quantity As Integer)
        ' A Nothing litres value is replaced so that the product is still added. productCode
        ' and amount are not checked here.
        If litres Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Litres is null - setting it to an empty string", 0, Nothing, -1)
            litres = ""
        End If

        ' CType converts the string through VB numeric parsing. A fraction is rounded, so
        ' "12.6" becomes 13. A non-numeric string throws, and so does a value outside the
        ' Integer range. Nothing is caught here, so the exception goes back to the caller and
        ' no product is added.
        _internalTransactionInfo.FuelProductInfo.AddSingleTransactionProduct(productCode, CType(amount, Integer), litres, quantity)
    End Sub
#End Region

End Class
