Imports System.Xml
Imports Zenvito.Library.Common
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common.ObscureData
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.Encryption


Partial Public Class XMLTransactionInfoParameters

	''' <summary>
	''' Builds one element named after transactionStepName that holds every field of
	''' transactionInfo, plus errorInfo and methodReturnCode, and writes it under the Test_results
	''' root of the file at pathAndFile. A step already in the file is replaced in place, and its
	''' stored TimestampStart and TimestampEnd are kept. Returns PARSE_OK on success, FILE_NOT_FOUND
	''' when the file is absent, NODE_MISSING when there is no Test_results root, and EXCEPTION for
	''' any thrown error.
	''' </summary>
	Function AddTransactionInfoNode(pathAndFile As String, _
					transactionStepName As String, _
					ByRef transactionInfo As TransactionInfo, _
					errorInfo As ErrorInfo, _
					methodReturnCode As MethodReturnCodes.MethodReturnCode) _
					As XMLTransactionInfoParameters.PARSEFILETYPE

		' This stays PARSE_OK unless one of the failure branches below sets it.
		Dim retValue As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
		' dateTimeString stays empty until GetDateStamp runs, which happens only after the file
		' has been found and loaded. An empty value here therefore never reaches the output. It is
		' read by the TimestampStart branches alone.
		Dim dateTimeString As String = ""
		' testResultsNode is filled by the root lookup further down. If that lookup returns
		' Nothing, no step element is built, nothing is written to the file, and the call returns
		' NODE_MISSING.
		Dim testResultsNode As XmlNode = Nothing
		' newNodeAddedInDoc is built apart from the document tree and receives every field as a
		' child, one after another. It is attached under Test_results only at the very end, either
		' appended or swapped in for existingNode.
		Dim newNodeAddedInDoc As XmlNode = Nothing
		' existingNode stays Nothing for a step that is not yet in the file. Whether it is Nothing
		' decides three things below: where TimestampStart comes from, where TimestampEnd comes
		' from, and whether the finished node is appended or replaces the old one.
		Dim existingNode As XmlNode = Nothing
		' idAttribute serves every Id attribute in the currency, fuel product, receipt line and
		' tax-free product loops. A fresh attribute is created on each pass before it is appended,
		' so no two elements share one attribute object.
		Dim idAttribute As XmlAttribute

        ' elementToAdd always holds the current direct child of the step element. Pointing it at a
        ' new element right after AppendChild is harmless, because the tree keeps its own
        ' reference to every appended element.
        Dim elementToAdd As XmlElement
        ' errElement is the scratch reference for second-level children. That covers the enum
        ' Value and Text pairs, the receipt rule values, the DCC fields, the fuel and tax-free
        ' entries, and the children of ErrorInfo and MethodReturnCode.
        Dim errElement As XmlElement

		' These three hold third-level children. errorInfoElement holds the fuel ErrorInformation
		' fields and the tax-free Product fields. allowedProductElement holds each
		' AllowedProduct's code and description. transactionProductElement holds the children of
		' each TransactionProduct and each ReceiptLine.
		Dim errorInfoElement As XmlElement = Nothing
		Dim allowedProductElement As XmlElement = Nothing
		Dim transactionProductElement As XmlElement = Nothing

        ' These three are overwritten only when errorInfo is not Nothing. Their initial values are
        ' therefore the output defaults for the ErrorInfo element, so they must keep their
        ' initialisers here.
        Dim errorSource As String = ""
        Dim errorMessage As String = ""
        Dim errorNumber As Integer = 0

		' fuelProductCode is shared by the AllowedProduct and TransactionProduct loops. Each loop
		' assigns it before writing it, so a code from an allowed product never carries into a
		' transaction product entry. The other fuel strings hold getter results written as
		' returned.
		Dim fuelProductCode As String = ""
		Dim fuelProductDescription As String = ""
		Dim transactionProductAmount As String = ""
		Dim transactionProductLitres As String = ""
		Dim transactionProductQuantity As String = ""
        ' taxfreeProducts is assigned once from transactionInfo.TaxFreeProductInfo, just before
        ' the tax-free loop. ProductCount, every per-index getter and GetTotalSaleAmount are read
        ' through this one reference. taxfreeProductInfoNumberOfTableEntries holds ProductCount,
        ' so the written count and the loop bound are the same number.
        Dim taxfreeProducts As TaxfreeProductInfo
        Dim taxfreeProductInfoNumberOfTableEntries As Integer = 0
		' isoCurrencyCode, currencyName and currencyExponent receive the values that
		' GetAllowedCurrencyInfo supplies for one index. They are declared outside the loop, so
		' each pass writes whatever the call leaves in them for that index.
		Dim isoCurrencyCode As String = ""
		Dim currencyName As String = ""
		Dim currencyExponent As Integer = 0
		' name takes each DataFields member name in turn, and dataField is the enum value parsed
		' back from that name. Together they drive the DataFieldRequirements loop.
		Dim name As String = ""
		Dim dataField As TransactionInfo.DataFields
		Dim allowedTransactionTypes As Integer = 0
		' Each of these counts is read once from FuelProductInfo. It is both written as a count
		' element and used as its loop's upper bound, so every count element matches the number of
		' entries written after it.
		Dim allowedProductCount As Integer = 0
		Dim transactionProductCount As Integer = 0
		Dim receiptLineCount As Integer = 0
		' These hold the merchant and customer text for one ReceiptLine index. Both are
		' overwritten on every pass before they are used.
		Dim customerReceiptLineText As String = ""
        Dim merchantReceiptLineText As String = ""
        ' Either rules object may come back as Nothing. The If checks around their use keep a
        ' missing rule set from throwing, and leave the matching element empty instead.
        Dim merchantReceiptRules As ReceiptRules = Nothing
        Dim customerReceiptRules As ReceiptRules = Nothing
        ' These are loop counters only. ISOCurrencyCodeIndex drives both the currency loop and the
        ' tax-free product loop, and productIndex drives the receipt line loop.
        Dim ISOCurrencyCodeIndex As Integer = 0
		Dim allowedProductIndex As Integer = 0
		Dim transactionProductIndex As Integer = 0
		Dim productIndex As Integer = 0
        ' These receive stamps read from the existing step. They are written only when
        ' NodeFoundReadContent returns True; otherwise they stay empty and a fresh GetDateStamp
        ' value is written instead.
        Dim transactionStepTimeStampStart As String = ""
        Dim transactionStepTimeStampEnd As String = ""
		' The Try covers the existence check, the load, every field read from transactionInfo, and
		' the save. A failure anywhere in that chain ends as the EXCEPTION result instead of an
		' error for the caller.
		Try

			' File.Exists returns False instead of throwing for an empty or invalid path, or one
			' the process may not read. All of those cases come back as FILE_NOT_FOUND.
			If (System.IO.File.Exists(pathAndFile) = True) Then
				' XmlDocument is a reference type. Every change made through xmlDoc below is
				' therefore made to the same object the dictionary holds for this path.
				Dim xmlDoc As XmlDocument
				' One XmlDocument per path is kept in _fileXmlDocumentDict. The first call for a
				' path loads and stores it, and later calls reuse the same object.
				If _fileXmlDocumentDict.ContainsKey(pathAndFile) Then
					' A cached document is reused as an object only. Its contents are replaced by
					' the reload that follows.
					xmlDoc = _fileXmlDocumentDict(pathAndFile)
				Else
					' A fresh document is created only for a path that has no dictionary entry
					' yet.
					xmlDoc = New XmlDocument
					' If the file is not well-formed XML, Load throws before the Add below runs. A
					' path whose file fails to parse therefore never enters the dictionary, and
					' the next call starts fresh.
					xmlDoc.Load(pathAndFile)
                    ' The Add comes after a successful Load and after the ContainsKey check. This
                    ' method on its own therefore never adds the same key twice.
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If
                ' The file is read again on every call, even when the document came from the
                ' cache. The tree edited below therefore always starts from what is on disk, not
                ' from an earlier in-memory state.
                xmlDoc.Load(pathAndFile)
                ' This is taken once, before any field is built. Only a new TimestampStart uses
                ' it; TimestampEnd takes its own reading at the end.
                dateTimeString = GetDateStamp()
                ' The query is relative to the document node, so Test_results must be the root
                ' element. A file that has it nested deeper returns NODE_MISSING.
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")
				' Everything from here to the Save depends on the root element existing. The Else
				' branch only sets the result.
				If (IsNothing(testResultsNode) = False) Then
					' The step name is used both as the element name and, just below, as the XPath
					' query that finds an earlier record. It must be a valid XML element name, or
					' the call ends in EXCEPTION before anything is changed.
					newNodeAddedInDoc = xmlDoc.CreateNode("element", transactionStepName, "")
					' Only the first child with this name is found. If the file already holds
					' duplicates, only that first one is replaced and the rest stay as they are.
					existingNode = testResultsNode.SelectSingleNode(transactionStepName)

                    ' TimestampStart is always the first child of the step element, and
                    ' TimestampEnd is always the last.
                    elementToAdd = xmlDoc.CreateElement("TimestampStart")
                    ' A rerun of the same step keeps the first recorded start time. The current
                    ' time is used only for a new step, or for an old record that has no
                    ' TimestampStart.
                    If IsNothing(existingNode) = True Then
                        ' A step that is new to the file gets the stamp taken right after loading.
                        elementToAdd.InnerText = dateTimeString
                    Else
                        ' read the timestamp start value from the file node if it exists else put the current timeslamp in
                        If NodeFoundReadContent(existingNode, "TimestampStart", transactionStepTimeStampStart) = True Then
                            elementToAdd.InnerText = transactionStepTimeStampStart ' take what's already stored; must be for this test case (existing node)
                        Else
                            ' This covers an existing step element that has no readable
                            ' TimestampStart. The current time is used then, so the rewritten
                            ' record always has a start stamp.
                            elementToAdd.InnerText = dateTimeString
                        End If
                    End If
                    newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("AddressDigits")
					' transactionInfo is passed ByRef but is never assigned in this method. It is
					' only read through its properties and getters, field by field, in the order
					' the elements appear.
					elementToAdd.InnerText = transactionInfo.AddressDigits
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("AllowedCurrencyCount")
					' The count is written before its entries. A reader can compare
					' AllowedCurrencyCount with the number of AllowedCurrency siblings that follow
					' it.
					elementToAdd.InnerText = transactionInfo.AllowedCurrencyCount.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)
                    ' The Id attributes are zero-based and match the index passed to
                    ' GetAllowedCurrencyInfo. With AllowedCurrencyCount 3 the entries get Id 0, 1
                    ' and 2. A count of 0 makes the loop run no times, so only the count element
                    ' is written.
                    For ISOCurrencyCodeIndex = 0 To transactionInfo.AllowedCurrencyCount - 1
                        elementToAdd = xmlDoc.CreateElement("AllowedCurrency")
                        idAttribute = xmlDoc.CreateAttribute("Id")
                        ' The Id is the loop index as decimal text, so the third currency carries
                        ' Id="2".
                        idAttribute.Value = (ISOCurrencyCodeIndex).ToString
                        elementToAdd.Attributes.Append(idAttribute)
                        ' The three variables are read right after this call and are not reset
                        ' between passes. Each AllowedCurrency therefore holds exactly what the
                        ' call leaves in them for its index.
                        transactionInfo.GetAllowedCurrencyInfo(ISOCurrencyCodeIndex, isoCurrencyCode, currencyName, currencyExponent)
                        errElement = xmlDoc.CreateElement("IsoCurrencyCode")
                        errElement.InnerText = isoCurrencyCode
                        elementToAdd.AppendChild(errElement)
                        errElement = xmlDoc.CreateElement("CurrencyName")
                        errElement.InnerText = currencyName
                        elementToAdd.AppendChild(errElement)
                        errElement = xmlDoc.CreateElement("CurrencyExponent")
                        errElement.InnerText = currencyExponent.ToString
                        elementToAdd.AppendChild(errElement)
                        ' Each AllowedCurrency is appended straight to the step element, with no
                        ' wrapper. The entries sit as siblings between AllowedCurrencyCount and
                        ' AllowedTransactionTypes.
                        newNodeAddedInDoc.AppendChild(elementToAdd)
                    Next ISOCurrencyCodeIndex

                    ' ReadAllowedTransactionTypesValue reduces the allowed types to one integer.
                    ' That integer is written in decimal, not as a list of names.
                    allowedTransactionTypes = ReadAllowedTransactionTypesValue(transactionInfo)
                    elementToAdd = xmlDoc.CreateElement("AllowedTransactionTypes")
                    elementToAdd.InnerText = allowedTransactionTypes.ToString
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("AuthorisationCode")
                    elementToAdd.InnerText = transactionInfo.AuthorisationCode
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("AuthorisationMessage")
                    elementToAdd.InnerText = transactionInfo.AuthorisationMessage
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    ' AuthSource, like every enum field below, is a container element with no text
                    ' of its own. Its data lives only in its Value and Text children.
                    elementToAdd = xmlDoc.CreateElement("AuthSource")

                    errElement = xmlDoc.CreateElement("AuthSourceValue")
                    ' Each enum field is written twice: the Value element holds the integer and
                    ' the Text element holds the enum member name from ToString. A value with no
                    ' matching member prints as the number in both.
                    errElement.InnerText = CInt(transactionInfo.AuthSource).ToString
                    elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("AuthSourceText")
					' The Text child comes from the enum's ToString, so renaming an enum member
					' changes what this element contains in newly written files.
					errElement.InnerText = transactionInfo.AuthSource.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("AvsCheckResult")

					errElement = xmlDoc.CreateElement("AvsCheckResultValue")
					errElement.InnerText = CInt(transactionInfo.AvsCheckResult).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("AvsCheckResultText")
					errElement.InnerText = transactionInfo.AvsCheckResult.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CardClassification")

					errElement = xmlDoc.CreateElement("CardClassificationValue")
					errElement.InnerText = CInt(transactionInfo.CardClassification).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("CardClassificationText")
					errElement.InnerText = transactionInfo.CardClassification.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CardHolderName")
					elementToAdd.InnerText = transactionInfo.CardHolderName
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CardNumber")
					' The card number goes through ObscureCardNumber before it is stored. This
					' element never receives the value exactly as read from transactionInfo.
					elementToAdd.InnerText = ObscureCardNumber(transactionInfo.CardNumber)

					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CardOnFileIndicator")

					errElement = xmlDoc.CreateElement("CardOnFileIndicatorValue")
					errElement.InnerText = CInt(transactionInfo.CardOnFileIndicator).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("CardOnFileIndicatorText")
					errElement.InnerText = transactionInfo.CardOnFileIndicator.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)
					elementToAdd = xmlDoc.CreateElement("CardOnFileTransactionInitiatedBy")

					errElement = xmlDoc.CreateElement("CardOnFileTransactionInitiatedByValue")
					errElement.InnerText = CInt(transactionInfo.CardOnFileTransactionInitiatedBy).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("CardOnFileTransactionInitiatedByText")
					errElement.InnerText = transactionInfo.CardOnFileTransactionInitiatedBy.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CardScheme")
					' CardScheme is read with the argument False, and only that form is written to
					' the file.
					elementToAdd.InnerText = transactionInfo.CardScheme(False)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CardTokenAction")

					errElement = xmlDoc.CreateElement("CardTokenActionValue")
					errElement.InnerText = CInt(transactionInfo.CardTokenAction).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("CardTokenActionText")
					errElement.InnerText = transactionInfo.CardTokenAction.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					'
					' "new"
					'
					elementToAdd = xmlDoc.CreateElement("CashAmount")
					' CashAmount is written exactly as the property returns it, with no number
					' formatting applied here.
					elementToAdd.InnerText = transactionInfo.CashAmount
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ContactlessAvailableOfflineSpend")
					elementToAdd.InnerText = transactionInfo.ContactlessAvailableOfflineSpend
					newNodeAddedInDoc.AppendChild(elementToAdd)
					'
					'  "new"  
					'
					elementToAdd = xmlDoc.CreateElement("CurrencyCode")
					elementToAdd.InnerText = transactionInfo.CurrencyCode
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CurrentTransactionState")

					errElement = xmlDoc.CreateElement("CurrentTransactionStateValue")
					' The state written is the one current at the time of this call. A rerun of
					' the same step replaces it with the state at the rerun.
					errElement.InnerText = CInt(transactionInfo.CurrentTransactionState).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("CurrentTransactionStateText")
					errElement.InnerText = transactionInfo.CurrentTransactionState.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CustomerCountryCode")
					elementToAdd.InnerText = transactionInfo.CustomerCountryCode
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CustomerReceipt")
					' The text is set through InnerText. Characters such as < and & are therefore
					' stored as escaped text on save and are never parsed as markup, which matters
					' for multi-line receipt text.
					elementToAdd.InnerText = transactionInfo.CustomerReceipt
					newNodeAddedInDoc.AppendChild(elementToAdd)

					'
					' same rules for customer and merchant receipt
					'
					elementToAdd = xmlDoc.CreateElement("CustomerReceiptRules")
					' False selects the customer rules here, and True selects the merchant rules
					' further down. When GetReceiptRules returns Nothing, an empty
					' CustomerReceiptRules element is still written, so the element is present
					' either way.
					customerReceiptRules = transactionInfo.GetReceiptRules(False)
					' The nine rule children always appear in this order: ObscureDigits,
					' ObscureDigitsLeft, ObscureDigitCount, PrintCardNumber, PrintExpiryDate,
					' PrintStartDate, PrintIssueNumber, PrintSignatureLine, PrintCvm.
					If (IsNothing(customerReceiptRules) = False) Then
						errElement = xmlDoc.CreateElement("ObscureDigits")
						errElement.InnerText = customerReceiptRules.ObscureDigits.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("ObscureDigitsLeft")
						errElement.InnerText = customerReceiptRules.ObscureDigitsLeft.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("ObscureDigitCount")
						errElement.InnerText = customerReceiptRules.ObscureDigitCount.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintCardNumber")
						errElement.InnerText = customerReceiptRules.PrintCardNumber.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintExpiryDate")
						errElement.InnerText = customerReceiptRules.PrintExpiryDate.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintStartDate")
						errElement.InnerText = customerReceiptRules.PrintStartDate.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintIssueNumber")
						errElement.InnerText = customerReceiptRules.PrintIssueNumber.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintSignatureLine")
						errElement.InnerText = customerReceiptRules.PrintSignatureLine.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintCvm")
						errElement.InnerText = customerReceiptRules.PrintCvm.ToString
						elementToAdd.AppendChild(errElement)
					End If

					' The CustomerReceiptRules element is appended whether it was filled or left
					' empty, so its position among the step's children does not depend on the
					' rules.
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CustomerRenderedReceipt")
					' CustomerRenderedReceipt is a separate element from CustomerReceipt. Both are
					' written, each from its own property.
					elementToAdd.InnerText = transactionInfo.CustomerRenderedReceipt
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("CustomerVerificationMethod")

					errElement = xmlDoc.CreateElement("CustomerVerificationMethodValue")
					errElement.InnerText = CInt(transactionInfo.CustomerVerificationMethod).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("CustomerVerificationMethodText")
					errElement.InnerText = transactionInfo.CustomerVerificationMethod.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("Cv2AvsMessage")
					elementToAdd.InnerText = transactionInfo.Cv2AvsMessage
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("Cv2CheckResult")

					errElement = xmlDoc.CreateElement("Cv2CheckResultValue")
					errElement.InnerText = CInt(transactionInfo.Cv2CheckResult).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("Cv2CheckResultText")
					errElement.InnerText = transactionInfo.Cv2CheckResult.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("Cv2Number")
					elementToAdd.InnerText = transactionInfo.Cv2Number
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("Cv2NumberLength")
					elementToAdd.InnerText = transactionInfo.Cv2NumberLength.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DataEntry")

					errElement = xmlDoc.CreateElement("DataEntryValue")
					errElement.InnerText = CInt(transactionInfo.DataEntry).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DataEntryText")
					errElement.InnerText = transactionInfo.DataEntry.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DataFieldRequirements")
					' There is one child per member of DataFields, named after the member and
					' written in Enum.GetNames order. A member added to the enum appears here with
					' no change to this code.
					For Each name In [Enum].GetNames(GetType(TransactionInfo.DataFields))
						errElement = xmlDoc.CreateElement(name)
						' The name comes from GetNames on the same enum type, so Parse always
						' finds it. This line turns the name back into the value that
						' GetDataFieldRequirement expects.
						dataField = CType([Enum].Parse(GetType(TransactionInfo.DataFields), name), TransactionInfo.DataFields)
						' The requirement is written through ToString, so its text form depends on
						' the type that GetDataFieldRequirement returns.
						errElement.InnerText = transactionInfo.GetDataFieldRequirement(dataField).ToString
						elementToAdd.AppendChild(errElement)
					Next
					' DataFieldRequirements is attached only after every member has been added, so
					' it always holds one child per enum name.
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DccAccepted")

					elementToAdd.InnerText = transactionInfo.DccAccepted.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DccAllowed")
					elementToAdd.InnerText = transactionInfo.DccAllowed.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DccFields")

					' All fourteen DCC values are written unconditionally, each fetched by its own
					' DccFields key. The DccFields element therefore always has the same children
					' whether or not DCC applies.
					errElement = xmlDoc.CreateElement("DccAmount")
					' Each DCC value goes in as GetDccFieldValue returns it. The child order is
					' fixed by these lines, not by the order of the DccFields members.
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccAmount)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccCurrencyCode")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyCode)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccCurrencyExponent")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyExponent)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccCurrencyName")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyName)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccDisplayOptions")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccDisplayOptions)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccFormattedAmount")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccFormattedAmount)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccMargin")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMargin)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccMarkupTrailerText")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkupTrailerText)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccNarrative")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccNarrative)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccRateDisplayDecimals")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateDisplayDecimals)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccRateSource")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccRateSourceTimeStamp")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSourceTimeStamp)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("DccReceiptTrailor")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccReceiptTrailor)
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("ExchangeRate")
					errElement.InnerText = transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.ExchangeRate)
					elementToAdd.AppendChild(errElement)

					' DccFields is attached after all fourteen children, directly after
					' DccAllowed.
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DeviceSerialNumber")
					elementToAdd.InnerText = transactionInfo.DeviceSerialNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("DriverCode")
					elementToAdd.InnerText = transactionInfo.DriverCode
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EcommerceCardHolderAuthValue")
					elementToAdd.InnerText = transactionInfo.EcommerceCardHolderAuthValue
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EcommerceIndicator")
					elementToAdd.InnerText = transactionInfo.EcommerceIndicator
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EcommProcessing")
					' EcommProcessing is written through ToString, not as a Value and Text pair
					' like the enum fields around it.
					elementToAdd.InnerText = transactionInfo.EcommProcessing.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EcommSecurityAttempted")

					errElement = xmlDoc.CreateElement("EcommSecurityAttemptedValue")
					errElement.InnerText = CInt(transactionInfo.EcommSecurityAttempted).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("EcommSecurityAttemptedText")
					errElement.InnerText = transactionInfo.EcommSecurityAttempted.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EcommSecurityResult")

					errElement = xmlDoc.CreateElement("EcommSecurityResultValue")
					errElement.InnerText = CInt(transactionInfo.EcommSecurityResult).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("EcommSecurityResultText")
					errElement.InnerText = transactionInfo.EcommSecurityResult.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EcommerceTransactionId")
					elementToAdd.InnerText = transactionInfo.EcommerceTransactionId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvAip")
					' The Emv fields from EmvAip through EmvPreferredApplicationLabel are written
					' through ToString. Those from EmvResponseCode onward are assigned directly.
					elementToAdd.InnerText = transactionInfo.EmvAip.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvApplicationIdentifier")
					elementToAdd.InnerText = transactionInfo.EmvApplicationIdentifier.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvApplicationLabel")
					elementToAdd.InnerText = transactionInfo.EmvApplicationLabel.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvAppVersion")
					elementToAdd.InnerText = transactionInfo.EmvAppVersion.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvAtc")
					elementToAdd.InnerText = transactionInfo.EmvAtc.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvAuc")
					elementToAdd.InnerText = transactionInfo.EmvAuc.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvCid")
					elementToAdd.InnerText = transactionInfo.EmvCid.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvCryptogramAmount")
					elementToAdd.InnerText = transactionInfo.EmvCryptogramAmount.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvCvmr")
					elementToAdd.InnerText = transactionInfo.EmvCvmr.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvDfName")
					elementToAdd.InnerText = transactionInfo.EmvDfName.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIacDefault")
					elementToAdd.InnerText = transactionInfo.EmvIacDefault.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIacDenial")
					elementToAdd.InnerText = transactionInfo.EmvIacDenial.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIacOnline")
					elementToAdd.InnerText = transactionInfo.EmvIacOnline.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIad")
					elementToAdd.InnerText = transactionInfo.EmvIad.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIssuerAuthData")
					elementToAdd.InnerText = transactionInfo.EmvIssuerAuthData.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIssuerKeyIndex")
					elementToAdd.InnerText = transactionInfo.EmvIssuerKeyIndex.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvIssuerScriptData")
					elementToAdd.InnerText = transactionInfo.EmvIssuerScriptData.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvOfflineAuthCode")
					elementToAdd.InnerText = transactionInfo.EmvOfflineAuthCode.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvPanSequenceNumber")
					elementToAdd.InnerText = transactionInfo.EmvPanSequenceNumber.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvPreferredApplicationLabel")
					elementToAdd.InnerText = transactionInfo.EmvPreferredApplicationLabel.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' From here to EmvUnpredictableNumber the properties are assigned to InnerText
					' as they are, with no ToString.
					elementToAdd = xmlDoc.CreateElement("EmvResponseCode")
					elementToAdd.InnerText = transactionInfo.EmvResponseCode
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTerminalCapabilities")
					elementToAdd.InnerText = transactionInfo.EmvTerminalCapabilities
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTerminalTransactionDate")
					elementToAdd.InnerText = transactionInfo.EmvTerminalTransactionDate
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTerminalType")
					elementToAdd.InnerText = transactionInfo.EmvTerminalType
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTransactionCryptogram")
					elementToAdd.InnerText = transactionInfo.EmvTransactionCryptogram
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTransactionType")
					elementToAdd.InnerText = transactionInfo.EmvTransactionType
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTsi")
					elementToAdd.InnerText = transactionInfo.EmvTsi
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvTvr")
					elementToAdd.InnerText = transactionInfo.EmvTvr
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("EmvUnpredictableNumber")
					elementToAdd.InnerText = transactionInfo.EmvUnpredictableNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ExpiryDate")
					elementToAdd.InnerText = transactionInfo.ExpiryDate
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ForceOnlineReason")

					errElement = xmlDoc.CreateElement("ForceOnlineReasonValue")
					errElement.InnerText = CInt(transactionInfo.ForceOnlineReason).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("ForceOnlineReasonText")
					errElement.InnerText = transactionInfo.ForceOnlineReason.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("FuelBunkerCard")
					elementToAdd.InnerText = transactionInfo.FuelBunkerCard.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("FuelCardPinVerified")
					elementToAdd.InnerText = transactionInfo.FuelCardPinVerified.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("FuelPrintBunkerTotal")
					elementToAdd.InnerText = transactionInfo.FuelPrintBunkerTotal.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' FuelProductInfo's children come in a fixed order: ErrorInformation,
					' AllowedProductCount, the AllowedProduct entries, TransactionProductCount,
					' the TransactionProduct entries, ReceiptLineCount, the ReceiptLine entries,
					' and DisallowedProducts.
					elementToAdd = xmlDoc.CreateElement("FuelProductInfo")

                    errElement = xmlDoc.CreateElement("ErrorInformation")
                    ' The fuel error details come from FuelProductInfo's own ErrorInformation.
                    ' They are separate from the errorInfo parameter, which is written near the
                    ' end of the record.
                    With transactionInfo.FuelProductInfo.ErrorInformation
                        errorInfoElement = xmlDoc.CreateElement("ErrorSource")
                        ' The order here is ErrorSource, ErrorNumber, ErrorMessage. The ErrorInfo
                        ' element near the end uses ErrorSource, ErrorMessage, ErrorNumber, so a
                        ' reader must match these children by name, not by position.
                        errorInfoElement.InnerText = .ErrorSource
                        errElement.AppendChild(errorInfoElement)
                        errorInfoElement = xmlDoc.CreateElement("ErrorNumber")
                        errorInfoElement.InnerText = .ErrorNumber.ToString
                        errElement.AppendChild(errorInfoElement)
                        errorInfoElement = xmlDoc.CreateElement("ErrorMessage")
                        errorInfoElement.InnerText = .ErrorMessage
                        errElement.AppendChild(errorInfoElement)
                        ' ErrorInformation is the first child of FuelProductInfo and is written
                        ' even when its fields are empty.
                        elementToAdd.AppendChild(errElement)
                    End With

                    errElement = xmlDoc.CreateElement("AllowedProductCount")
                    ' The count is read once into a local. A Visual Basic For loop evaluates its
                    ' end value only once, so the loop runs exactly the number of times written in
                    ' AllowedProductCount.
                    allowedProductCount = transactionInfo.FuelProductInfo.AllowedProductCount
                    errElement.InnerText = allowedProductCount.ToString
                    elementToAdd.AppendChild(errElement)
                    ' This uses the same zero-based Id scheme as the currencies. With an
                    ' AllowedProductCount of 0, only the count element is written.
                    For allowedProductIndex = 0 To allowedProductCount - 1
                        errElement = xmlDoc.CreateElement("AllowedProduct")
                        idAttribute = xmlDoc.CreateAttribute("Id")
                        idAttribute.Value = (allowedProductIndex).ToString
                        errElement.Attributes.Append(idAttribute)
                        ' Two getter calls are made per index, one for each
                        ' AllowedFuelProductFields member, and both use the same zero-based index
                        ' as the Id.
                        fuelProductCode = transactionInfo.FuelProductInfo.GetAllowedProductField(allowedProductIndex, TransactionData.FuelProductInfo.AllowedFuelProductFields.ProductCode)
                        fuelProductDescription = transactionInfo.FuelProductInfo.GetAllowedProductField(allowedProductIndex, TransactionData.FuelProductInfo.AllowedFuelProductFields.ProductDescription)
                        allowedProductElement = xmlDoc.CreateElement("ProductCode")
                        allowedProductElement.InnerText = fuelProductCode
                        errElement.AppendChild(allowedProductElement)
                        allowedProductElement = xmlDoc.CreateElement("ProductDescription")
                        allowedProductElement.InnerText = fuelProductDescription
                        errElement.AppendChild(allowedProductElement)
                        ' AllowedProduct entries are direct children of FuelProductInfo and sit
                        ' between the two count elements.
                        elementToAdd.AppendChild(errElement)
                    Next allowedProductIndex

                    errElement = xmlDoc.CreateElement("TransactionProductCount")
                    transactionProductCount = transactionInfo.FuelProductInfo.TransactionProductCount
                    errElement.InnerText = transactionProductCount.ToString
                    elementToAdd.AppendChild(errElement)
                    ' With TransactionProductCount 2, the loop writes TransactionProduct Id 0 and
                    ' Id 1. With 0, the end value is -1 and the loop runs no times.
                    For transactionProductIndex = 0 To transactionProductCount - 1
                        errElement = xmlDoc.CreateElement("TransactionProduct")
                        idAttribute = xmlDoc.CreateAttribute("Id")
                        idAttribute.Value = (transactionProductIndex).ToString
                        errElement.Attributes.Append(idAttribute)
                        ' Litres is read before Amount, but Amount is written first. The child
                        ' order in the file is ProductCode, Amount, Litres, Quantity.
                        fuelProductCode = transactionInfo.FuelProductInfo.GetTransactionProductField(transactionProductIndex, TransactionData.FuelProductInfo.FuelTransactionProductFields.ProductCode)
                        transactionProductLitres = transactionInfo.FuelProductInfo.GetTransactionProductField(transactionProductIndex, TransactionData.FuelProductInfo.FuelTransactionProductFields.Litres)
                        transactionProductAmount = transactionInfo.FuelProductInfo.GetTransactionProductField(transactionProductIndex, TransactionData.FuelProductInfo.FuelTransactionProductFields.Amount)
                        transactionProductQuantity = transactionInfo.FuelProductInfo.GetTransactionProductField(transactionProductIndex, TransactionData.FuelProductInfo.FuelTransactionProductFields.Quantity)
                        transactionProductElement = xmlDoc.CreateElement("ProductCode")
                        transactionProductElement.InnerText = fuelProductCode
                        errElement.AppendChild(transactionProductElement)
                        transactionProductElement = xmlDoc.CreateElement("Amount")
                        transactionProductElement.InnerText = transactionProductAmount
                        errElement.AppendChild(transactionProductElement)
                        transactionProductElement = xmlDoc.CreateElement("Litres")
                        transactionProductElement.InnerText = transactionProductLitres
                        errElement.AppendChild(transactionProductElement)
                        transactionProductElement = xmlDoc.CreateElement("Quantity")
                        transactionProductElement.InnerText = transactionProductQuantity
                        errElement.AppendChild(transactionProductElement)
                        ' Each TransactionProduct has exactly four children, even when a getter
                        ' returns empty text.
                        elementToAdd.AppendChild(errElement)
                    Next transactionProductIndex

                    errElement = xmlDoc.CreateElement("ReceiptLineCount")
                    receiptLineCount = transactionInfo.FuelProductInfo.ReceiptLineCount
                    errElement.InnerText = receiptLineCount.ToString
                    elementToAdd.AppendChild(errElement)
                    ' Each ReceiptLine pairs the merchant text (True) and the customer text
                    ' (False) for the same index. With ReceiptLineCount 2 there are two
                    ' ReceiptLine elements, Id 0 and 1, each holding both lines.
                    For productIndex = 0 To receiptLineCount - 1
                        errElement = xmlDoc.CreateElement("ReceiptLine")
                        idAttribute = xmlDoc.CreateAttribute("Id")
                        idAttribute.Value = (productIndex).ToString
                        errElement.Attributes.Append(idAttribute)
                        ' GetReceiptLine is called twice per index, with True for the merchant
                        ' line and False for the customer line.
                        merchantReceiptLineText = transactionInfo.FuelProductInfo.GetReceiptLine(True, productIndex)
                        transactionProductElement = xmlDoc.CreateElement("MerchantReceiptLine")
                        transactionProductElement.InnerText = merchantReceiptLineText
                        errElement.AppendChild(transactionProductElement)
                        customerReceiptLineText = transactionInfo.FuelProductInfo.GetReceiptLine(False, productIndex)
                        transactionProductElement = xmlDoc.CreateElement("CustomerReceiptLine")
                        transactionProductElement.InnerText = customerReceiptLineText
                        errElement.AppendChild(transactionProductElement)
                        elementToAdd.AppendChild(errElement)
                    Next productIndex

                    errElement = xmlDoc.CreateElement("DisallowedProducts")
                    ' DisallowedProducts is a single text value, written after all three lists as
                    ' the last child of FuelProductInfo.
                    errElement.InnerText = transactionInfo.FuelProductInfo.DisallowedProducts
                    elementToAdd.AppendChild(errElement)

                    ' FuelProductInfo is attached once it is complete, right after
                    ' FuelPrintBunkerTotal.
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("GratuityAmount")
                    ' GratuityAmount is assigned as returned, with no ToString, while
                    ' GratuityRequestSent below goes through ToString.
                    elementToAdd.InnerText = transactionInfo.GratuityAmount
                    newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("GratuityRequestSent")
					elementToAdd.InnerText = transactionInfo.GratuityRequestSent.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("GuardianConfigId")
					elementToAdd.InnerText = transactionInfo.GuardianConfigId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("HaveOnlineFuelAllowedProducts")
					elementToAdd.InnerText = transactionInfo.HaveOnlineFuelAllowedProducts.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("IssueNumber")
					elementToAdd.InnerText = transactionInfo.IssueNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("IssueNumberLength")
					elementToAdd.InnerText = transactionInfo.IssueNumberLength.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("MerchantNumber")
					elementToAdd.InnerText = transactionInfo.MerchantNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					'
					' same rules for customer and merchant receipt
					'
					elementToAdd = xmlDoc.CreateElement("MerchantReceiptRules")
					' The merchant rules are written with the same nine children, in the same
					' order as the customer rules. When no rules are returned,
					' MerchantReceiptRules is left empty.
					merchantReceiptRules = transactionInfo.GetReceiptRules(True)
					' GetReceiptRules is called separately for the merchant side. A Nothing result
					' for one side does not affect the other.
					If (IsNothing(merchantReceiptRules) = False) Then
						errElement = xmlDoc.CreateElement("ObscureDigits")
						errElement.InnerText = merchantReceiptRules.ObscureDigits.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("ObscureDigitsLeft")
						errElement.InnerText = merchantReceiptRules.ObscureDigitsLeft.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("ObscureDigitCount")
						errElement.InnerText = merchantReceiptRules.ObscureDigitCount.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintCardNumber")
						errElement.InnerText = merchantReceiptRules.PrintCardNumber.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintExpiryDate")
						errElement.InnerText = merchantReceiptRules.PrintExpiryDate.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintStartDate")
						errElement.InnerText = merchantReceiptRules.PrintStartDate.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintIssueNumber")
						errElement.InnerText = merchantReceiptRules.PrintIssueNumber.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintSignatureLine")
						errElement.InnerText = merchantReceiptRules.PrintSignatureLine.ToString
						elementToAdd.AppendChild(errElement)
						errElement = xmlDoc.CreateElement("PrintCvm")
						errElement.InnerText = merchantReceiptRules.PrintCvm.ToString
						elementToAdd.AppendChild(errElement)
					End If

					' MerchantReceiptRules is appended empty or full, in the same way as
					' CustomerReceiptRules.
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("MerchantReferenceNumber")
					elementToAdd.InnerText = transactionInfo.MerchantReferenceNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("MerchantRenderedReceipt")
					elementToAdd.InnerText = transactionInfo.MerchantRenderedReceipt
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ObscuredCardNumber")
					' ObscuredCardNumber is passed through ObscureCardNumber as well before it is
					' written.
					elementToAdd.InnerText = ObscureCardNumber(transactionInfo.ObscuredCardNumber)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("OdometerReading")
					' OdometerReading is converted with ToString, so its text form follows the
					' default formatting of the property's type.
					elementToAdd.InnerText = transactionInfo.OdometerReading.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("OPINBlock")
					elementToAdd.InnerText = transactionInfo.OPINBlock
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("PostalCode")
					elementToAdd.InnerText = transactionInfo.PostalCode
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ProductRestriction")
					elementToAdd.InnerText = transactionInfo.ProductRestriction
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ReferenceText1")
					elementToAdd.InnerText = transactionInfo.ReferenceText1
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ReferenceText2")
					elementToAdd.InnerText = transactionInfo.ReferenceText2
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ReferenceText3")
					elementToAdd.InnerText = transactionInfo.ReferenceText3
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ReferenceText4")
					elementToAdd.InnerText = transactionInfo.ReferenceText4
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ReferralPhoneNumber")
					elementToAdd.InnerText = transactionInfo.ReferralPhoneNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("RegistrationNumber")
					elementToAdd.InnerText = transactionInfo.RegistrationNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("ResponseReason")
					' ResponseReason is written only through ToString, with no separate integer
					' Value child.
					elementToAdd.InnerText = transactionInfo.ResponseReason.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("SchemeReference")
					elementToAdd.InnerText = transactionInfo.SchemeReference
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("SREDBlock")
					elementToAdd.InnerText = transactionInfo.SREDBlock
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("StartDate")
					elementToAdd.InnerText = transactionInfo.StartDate
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("StartTransactionAcceptedByPed")
					elementToAdd.InnerText = transactionInfo.StartTransactionAcceptedByPed.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' allowedTransactionTypes is reused as a scratch integer here and again for
					' TransactionFeatures and TransactionSetting. Each value is written right
					' after it is read, so one use does not affect the next.
					allowedTransactionTypes = ReadStartTransactionDataEntryTypes(transactionInfo)
					elementToAdd = xmlDoc.CreateElement("StartTransactionDataEntryTypes")
					elementToAdd.InnerText = allowedTransactionTypes.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' The element name SupplemntaryId matches the property name exactly as
					' spelled.
					elementToAdd = xmlDoc.CreateElement("SupplemntaryId")
					elementToAdd.InnerText = transactionInfo.SupplemntaryId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeActualVatRate")
					elementToAdd.InnerText = transactionInfo.TaxFreeActualVatRate
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeAdminFee")
					elementToAdd.InnerText = transactionInfo.TaxFreeAdminFee
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeCardData")
					elementToAdd.InnerText = transactionInfo.TaxfreeCardData
					newNodeAddedInDoc.AppendChild(elementToAdd)


					elementToAdd = xmlDoc.CreateElement("TaxfreeClientId")
					elementToAdd.InnerText = transactionInfo.TaxfreeClientId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeCustomerReceipt")
					elementToAdd.InnerText = transactionInfo.TaxfreeCustomerReceipt
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeElligible")
					' TaxfreeElligible is written through ToString, keeping the property's
					' spelling as the element name.
					elementToAdd.InnerText = transactionInfo.TaxfreeElligible.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeFormNumber")
					elementToAdd.InnerText = transactionInfo.TaxFreeFormNumber
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeFormNumber2")
					elementToAdd.InnerText = transactionInfo.TaxfreeFormNumber2
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeMerchantId")
					elementToAdd.InnerText = transactionInfo.TaxfreeMerchantId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeMerchantReceipt")
					elementToAdd.InnerText = transactionInfo.TaxfreeMerchantReceipt
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeOperatorId")
					elementToAdd.InnerText = transactionInfo.TaxfreeOperatorId
					newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("TaxFreeProductInfo")

                    ' The loop below reuses ISOCurrencyCodeIndex as the tax-free product index.
                    taxfreeProducts = transactionInfo.TaxFreeProductInfo

                    errElement = xmlDoc.CreateElement("ProductCount")
                    ' ProductCount is read once. The written ProductCount element and the loop
                    ' bound therefore cannot disagree within one call.
                    taxfreeProductInfoNumberOfTableEntries = taxfreeProducts.ProductCount
                    errElement.InnerText = taxfreeProductInfoNumberOfTableEntries.ToString
                    elementToAdd.AppendChild(errElement)

                    ' Products get Ids 0 to ProductCount minus 1. TotalSaleAmount is written after
                    ' all products, even when ProductCount is 0.
                    For ISOCurrencyCodeIndex = 0 To taxfreeProductInfoNumberOfTableEntries - 1
                        errElement = xmlDoc.CreateElement("Product")
                        idAttribute = xmlDoc.CreateAttribute("Id")
                        idAttribute.Value = (ISOCurrencyCodeIndex).ToString
                        errElement.Attributes.Append(idAttribute)

                        errorInfoElement = xmlDoc.CreateElement("ProductCode")
                        ' Each product makes five getter calls on the same index. ProductCode,
                        ' ProductDescription and ProductvatRate are written as returned, while
                        ' ProductQuantity and SaleAmount go through ToString.
                        errorInfoElement.InnerText = taxfreeProducts.GetProductCode(ISOCurrencyCodeIndex)
                        errElement.AppendChild(errorInfoElement)

                        errorInfoElement = xmlDoc.CreateElement("ProductDescription")
                        errorInfoElement.InnerText = taxfreeProducts.GetProductDescription(ISOCurrencyCodeIndex)
                        errElement.AppendChild(errorInfoElement)

                        errorInfoElement = xmlDoc.CreateElement("ProductvatRate")
                        errorInfoElement.InnerText = taxfreeProducts.GetProductvatRate(ISOCurrencyCodeIndex)
                        errElement.AppendChild(errorInfoElement)

                        errorInfoElement = xmlDoc.CreateElement("ProductQuantity")
                        errorInfoElement.InnerText = taxfreeProducts.GetProductQuantity(ISOCurrencyCodeIndex).ToString
                        errElement.AppendChild(errorInfoElement)

                        errorInfoElement = xmlDoc.CreateElement("SaleAmount")
                        errorInfoElement.InnerText = taxfreeProducts.GetSaleAmount(ISOCurrencyCodeIndex).ToString
                        errElement.AppendChild(errorInfoElement)

                        elementToAdd.AppendChild(errElement)
                    Next ISOCurrencyCodeIndex
                    errElement = xmlDoc.CreateElement("TotalSaleAmount")
                    ' GetTotalSaleAmount is read from the same taxfreeProducts reference, after
                    ' the per-product entries.
                    errElement.InnerText = taxfreeProducts.GetTotalSaleAmount.ToString
                    elementToAdd.AppendChild(errElement)

                    ' TaxFreeProductInfo is attached with ProductCount first, then the products,
                    ' then TotalSaleAmount.
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("TaxFreeProvidedBy")

					errElement = xmlDoc.CreateElement("TaxFreeProvidedByValue")
					errElement.InnerText = CInt(transactionInfo.TaxFreeProvidedBy).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TaxFreeProvidedByText")
					errElement.InnerText = transactionInfo.TaxFreeProvidedBy.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeQuantity")
					' The element is named TaxFreeQuantity but is filled from the property
					' TaxFreeQuatity, so a search by one name does not find the other.
					elementToAdd.InnerText = transactionInfo.TaxFreeQuatity.ToString
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("TaxfreeReferenceNumber")
                    ' TaxfreeReferenceNumber goes through ToString, unlike the tax-free text
                    ' fields around it.
                    elementToAdd.InnerText = transactionInfo.TaxfreeReferenceNumber.ToString
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    elementToAdd = xmlDoc.CreateElement("TaxFreeRefundAmount")
					elementToAdd.InnerText = transactionInfo.TaxFreeRefundAmount
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeRefundCalculationType")

					errElement = xmlDoc.CreateElement("TaxFreeRefundCalculationTypeValue")
					errElement.InnerText = CInt(transactionInfo.TaxFreeRefundCalculationType).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TaxFreeRefundCalculationTypeText")
					errElement.InnerText = transactionInfo.TaxFreeRefundCalculationType.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeRenderedReceipt")
					elementToAdd.InnerText = transactionInfo.TaxfreeRenderedReceipt
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeSiteId")
					elementToAdd.InnerText = transactionInfo.TaxFreeSiteId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeTillId")
					elementToAdd.InnerText = transactionInfo.TaxFreeTillId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeToken")
					elementToAdd.InnerText = transactionInfo.TaxfreeToken
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeTokenLookup")

					errElement = xmlDoc.CreateElement("TaxfreeTokenLookupValue")
					errElement.InnerText = CInt(transactionInfo.TaxfreeTokenLookup).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TaxfreeTokenLookupText")
					errElement.InnerText = transactionInfo.TaxfreeTokenLookup.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeTouristName")
					elementToAdd.InnerText = transactionInfo.TaxFreeTouristName
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxfreeTransaction")
					elementToAdd.InnerText = transactionInfo.TaxfreeTransaction.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeTypeOfRefund")

					errElement = xmlDoc.CreateElement("TaxFreeTypeOfRefundValue")
					errElement.InnerText = CInt(transactionInfo.TaxFreeTypeOfRefund).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TaxFreeTypeOfRefundText")
					errElement.InnerText = transactionInfo.TaxFreeTypeOfRefund.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeVatAmount")
					elementToAdd.InnerText = transactionInfo.TaxFreeVatAmount
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TaxFreeVatRate")
					' TaxFreeVatRate goes through ToString, while TaxFreeActualVatRate earlier is
					' assigned directly.
					elementToAdd.InnerText = transactionInfo.TaxFreeVatRate.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TerminalId")
					elementToAdd.InnerText = transactionInfo.TerminalId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TestCaseId")
					' TestCaseId is taken from transactionInfo. It plays no part in choosing which
					' step element is replaced; only transactionStepName does that.
					elementToAdd.InnerText = transactionInfo.TestCaseId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("Token")
					elementToAdd.InnerText = transactionInfo.Token
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TokenCardAction")

					errElement = xmlDoc.CreateElement("TokenCardActionValue")
					errElement.InnerText = CInt(transactionInfo.TokenCardAction).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TokenCardActionText")
					errElement.InnerText = transactionInfo.TokenCardAction.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TrackData")
					elementToAdd.InnerText = transactionInfo.TrackData
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TrackingToken")
					elementToAdd.InnerText = transactionInfo.TrackingToken
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionAmount")
					elementToAdd.InnerText = transactionInfo.TransactionAmount
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionDate")
					elementToAdd.InnerText = transactionInfo.TransactionDate
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' ReadTransactionFeatures reduces the features to one integer, which is
					' written in decimal.
					allowedTransactionTypes = ReadTransactionFeatures(transactionInfo)
					elementToAdd = xmlDoc.CreateElement("TransactionFeatures")
					elementToAdd.InnerText = allowedTransactionTypes.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionMode")

					' The container is named TransactionMode, but its children are named
					' TransModeValue and TransModeText after the property. This breaks the usual
					' parent-name pattern for Value and Text children.
					errElement = xmlDoc.CreateElement("TransModeValue")
					errElement.InnerText = CInt(transactionInfo.TransMode).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TransModeText")
					errElement.InnerText = transactionInfo.TransMode.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionReference")
					elementToAdd.InnerText = transactionInfo.TransactionReference.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' ReadTransactionSetting likewise yields one integer, written right away so
					' that reusing the variable is safe.
					allowedTransactionTypes = ReadTransactionSetting(transactionInfo)
					elementToAdd = xmlDoc.CreateElement("TransactionSetting")
					elementToAdd.InnerText = allowedTransactionTypes.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionSettled")
					elementToAdd.InnerText = transactionInfo.TransactionSettled.ToString
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionTime")
					elementToAdd.InnerText = transactionInfo.TransactionTime
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransType")

					' TransType follows the usual pattern: its children are named after the
					' container.
					errElement = xmlDoc.CreateElement("TransTypeValue")
					errElement.InnerText = CInt(transactionInfo.TransType).ToString
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("TransTypeText")
					errElement.InnerText = transactionInfo.TransType.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("TransactionUniqueId")
					elementToAdd.InnerText = transactionInfo.TransactionUniqueId
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("UniqueClientReference")
					elementToAdd.InnerText = transactionInfo.UniqueClientReference
					newNodeAddedInDoc.AppendChild(elementToAdd)

					elementToAdd = xmlDoc.CreateElement("VehicleCode")
					elementToAdd.InnerText = transactionInfo.VehicleCode
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' ErrorInfo comes after every transactionInfo field and before
					' MethodReturnCode and TimestampEnd, so these three are always the last
					' children of the step.
					elementToAdd = xmlDoc.CreateElement("ErrorInfo")
					' Without an errorInfo, the ErrorInfo element still gets its three children,
					' holding empty strings and 0.
					If Not IsNothing(errorInfo) Then
						' The three values are copied as a group. An errorInfo that is present but
						' holds empty fields writes those empty fields, not the defaults.
						errorSource = errorInfo.ErrorSource
						errorMessage = errorInfo.ErrorMessage
						errorNumber = errorInfo.ErrorNumber
					End If

					' The order here is ErrorSource, ErrorMessage, ErrorNumber.
					errElement = xmlDoc.CreateElement("ErrorSource")
					errElement.InnerText = errorSource
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("ErrorMessage")
					errElement.InnerText = errorMessage
					elementToAdd.AppendChild(errElement)
					errElement = xmlDoc.CreateElement("ErrorNumber")
					errElement.InnerText = errorNumber.ToString
					elementToAdd.AppendChild(errElement)
					newNodeAddedInDoc.AppendChild(elementToAdd)
                    elementToAdd = xmlDoc.CreateElement("MethodReturnCode")
                    ' The return code is recorded both as its integer and as its member name.
                    errElement = xmlDoc.CreateElement("MethodReturnCodeValue")
                    ' CInt gives the underlying enum value. With the Text child below, a reader
                    ' can match the code by number or by name.
                    errElement.InnerText = CInt(methodReturnCode).ToString
                    elementToAdd.AppendChild(errElement)
                    errElement = xmlDoc.CreateElement("MethodReturnCodeText")
                    errElement.InnerText = methodReturnCode.ToString
                    elementToAdd.AppendChild(errElement)
                    newNodeAddedInDoc.AppendChild(elementToAdd)

                    ' TimestampEnd is appended last, after MethodReturnCode, so it is always the
                    ' final child of the step element.
                    elementToAdd = xmlDoc.CreateElement("TimestampEnd")


                    ' This follows the same rule as the start stamp. Once a step has a
                    ' TimestampEnd, later rewrites keep it, so the stored end time is the one from
                    ' the first write. GetDateStamp is called afresh instead of reusing
                    ' dateTimeString, so a new end stamp is taken after all fields have been read.
                    If IsNothing(existingNode) = True Then
						' A new step is stamped here, after all transactionInfo reads. Its end
						' stamp is therefore never earlier than its start stamp from this same
						' call.
						elementToAdd.InnerText = GetDateStamp()
                    Else
                        If NodeFoundReadContent(existingNode, "TimestampEnd", transactionStepTimeStampEnd) = True Then
                            elementToAdd.InnerText = transactionStepTimeStampEnd ' take what's already stored; must be for this test case (existing node)
                        Else
                            ' An existing step whose stored TimestampEnd cannot be read gets a
                            ' fresh end stamp, while its start stamp may still be the old one.
                            elementToAdd.InnerText = GetDateStamp()
                        End If
                    End If
					' The step element is now complete. Its first child is TimestampStart and its
					' last is TimestampEnd.
					newNodeAddedInDoc.AppendChild(elementToAdd)

					' The new node is attached to the document only here, after every field has
					' been built. An exception while building therefore leaves the cached tree and
					' the file as they were. ReplaceChild keeps a rerun step at its old position
					' among its siblings, while a new step is appended last. The whole document,
					' including all other steps, is then saved back to pathAndFile.
					If IsNothing(existingNode) = True Then
						' A new step goes after all existing children of Test_results, so steps
						' appear in the order they were first recorded.
						testResultsNode.AppendChild(newNodeAddedInDoc)
					Else
						' ReplaceChild removes existingNode from the tree and puts the new element
						' in its place. Later duplicates with the same name are not touched.
						testResultsNode.ReplaceChild(newNodeAddedInDoc, existingNode)
                    End If
                    ' just save the node in the file (replace if it already exists)
                    xmlDoc.Save(pathAndFile)
                Else
					' The file is neither modified nor saved when the root element is missing.
					retValue = PARSEFILETYPE.NODE_MISSING
				End If

			Else
				' No file is created here. The caller must supply an existing file with a
				' Test_results root.
				retValue = PARSEFILETYPE.FILE_NOT_FOUND
			End If
		Catch ex As Exception
			' Any exception, including a failed Load or Save, is turned into the EXCEPTION result
			' and not rethrown. An exception thrown before the save leaves the file unchanged.
			retValue = PARSEFILETYPE.EXCEPTION
		End Try
		' retValue is PARSE_OK only when the whole build and the Save both completed. Each other
		' outcome was set in exactly one branch above.
		Return retValue
	End Function

End Class
