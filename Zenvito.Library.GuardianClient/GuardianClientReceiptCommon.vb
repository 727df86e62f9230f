' Keeps a module-wide list of receipt texts in the public fields ReceiptCount and Receipts, shared
' by every caller in the assembly. gInitialiseReceipts empties the list and gAddReceipt appends to
' it. gAddReceipt may drop merchant receipts or put the full card number back into them, depending
' on configuration. The getters read entries by index. ReceiptCount, not the array length, is the
' number of valid entries.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration

Module GuardianClientReceiptCommon
    Function gGetReceiptCount() As Integer
        Return ReceiptCount
    End Function

    Function gGetReceiptText(ByVal index As Integer) As String
        Dim returnString As String = ""

        Try

            ' Only the upper bound is checked. A negative index throws, the empty Catch swallows
            ' the exception, and "" is returned.
            If index < ReceiptCount Then
                returnString = Receipts(index).receiptText
            Else
                returnString = ""
            End If

        Catch ex As Exception

        End Try

        Return returnString
    End Function

    Sub gInitialiseReceipts()
        ReceiptCount = 0
        ' This leaves one default, unused slot at index 0 while the count is 0. The next
        ' gAddReceipt overwrites that slot.
        ReDim Receipts(0)
    End Sub

    Function gIsSignatureRequiredOnReceipt(ByVal index As Integer) As Boolean
        Dim returnValue As Boolean = False

        Try

            ' An index at or above ReceiptCount, or a negative one caught below, gives False.
            If index < ReceiptCount Then
                returnValue = Receipts(index).signatureVerification
            Else
                returnValue = False
            End If

        Catch ex As Exception

        End Try

        Return returnValue
    End Function

    Function gGetReceiptType(ByVal index As Integer) As ReceiptProvider.ZENVITO_RECEIPTTYPE
        Dim returnValue As ReceiptProvider.ZENVITO_RECEIPTTYPE = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_UNKNOWN

        ' This getter has no Try, so a negative index throws to the caller instead of returning
        ' RECEIPTTYPE_UNKNOWN.
        If index < ReceiptCount Then
            returnValue = Receipts(index).receiptType
        Else
            returnValue = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_UNKNOWN
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' When online, the number is obscured if E2EE is enabled or ObscureCardNumber is set. When
    ''' offline, only the offline flag matching the E2EE state counts. For example, offline with
    ''' E2EE on and ObscureCardNumberInE2eeOfflineMode off gives False, even if
    ''' ObscureCardNumberInOfflineMode is True.
    ''' </summary>
    Function gShouldCardNumberBeObscured(ByVal connectedOnline As Boolean, ByVal configuration As GuardianConfig) As Boolean
        Dim returnValue As Boolean = False

        If connectedOnline Then
            If configuration.ServerConfig.E2EEEnabled Then
                returnValue = True
            ElseIf configuration.ServerConfig.ObscureCardNumber Then
                returnValue = True
            End If
        Else
            If configuration.ServerConfig.E2EEEnabled Then
                If configuration.ServerConfig.ObscureCardNumberInE2eeOfflineMode Then
                    returnValue = True
                End If
            Else
                If configuration.ServerConfig.ObscureCardNumberInOfflineMode Then
                    returnValue = True
                End If
            End If
        End If

        Return returnValue
    End Function

    Sub gAddReceipt(ByVal connectedOnline As Boolean, ByVal receiptType As ReceiptProvider.ZENVITO_RECEIPTTYPE, ByVal receiptText As String, ByVal pan As String, ByVal signatureVerification As Boolean, ByVal configuration As GuardianConfig)
        Try
            Dim completeReceiptTypes As Boolean

            ' The three merchant receipt types are discarded when MakeReceiptsAvailabletoClient is
            ' False. Every other type is always kept.
            If (receiptType = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTAUTHORISED Or receiptType = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTCANCELLED Or receiptType = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTDECLINED) _
                                                    And configuration.ServerConfig.MakeReceiptsAvailabletoClient = False Then
                completeReceiptTypes = False
            Else
                completeReceiptTypes = True
            End If

            If completeReceiptTypes Then
                ' When the number need not be obscured, the masked, four-grouped number in a
                ' merchant receipt is replaced with the full number. If the text does not contain
                ' exactly that masked form, Replace changes nothing. A Nothing pan or receiptText
                ' throws, and the empty Catch drops the receipt without a trace.
                If Not gShouldCardNumberBeObscured(connectedOnline, configuration) And (receiptType = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTAUTHORISED Or receiptType = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTCANCELLED Or receiptType = ReceiptProvider.ZENVITO_RECEIPTTYPE.RECEIPTTYPE_MERCHANTDECLINED) Then
                    Dim maskedCardNumber As String = TextUtils.InsertSpaceCharacters(ObscureData.ObscureCardNumber(pan, 4), 4)
                    Dim fullCardNumber As String = TextUtils.InsertSpaceCharacters(pan, 4)
                    receiptText = receiptText.Replace(maskedCardNumber, fullCardNumber)
                End If

                ' This grows the array to ReceiptCount + 1 elements. For example, after
                ' initialisation the count is 0, the length stays 1 and slot 0 is filled. The next
                ' add makes the length 2 and fills slot 1.
                ReDim Preserve Receipts(ReceiptCount)

                Receipts(ReceiptCount).receiptType = receiptType
                Receipts(ReceiptCount).receiptText = receiptText
                Receipts(ReceiptCount).signatureVerification = signatureVerification
                ' The count is raised last, so an exception before this line leaves the count
                ' unchanged.
                ReceiptCount = ReceiptCount + 1
            End If
        Catch ex As Exception

        End Try
    End Sub

    Structure TRANSACTIONRECEIPTS
        Dim receiptText As String
        Dim receiptType As ReceiptProvider.ZENVITO_RECEIPTTYPE
        Dim signatureVerification As Boolean
    End Structure

    Public ReceiptCount As Integer = 0
    Public Receipts() As TRANSACTIONRECEIPTS
End Module
