' Translates between the PRClientTransInfo enumerations and the short text codes used for fields
' of the payload packet. Each field has a Str function that turns an enum value into its code and,
' for all but auth source, an ID function that turns a code back into the enum. Within a pair, the
' listed values map onto each other, so a value written by one side reads back as the same value
' on the other. The pairs differ in how they handle unlisted input: each side picks its own
' default. Every function wraps its Select Case in a Try, and most of the Catch blocks return a
' fixed fallback. Only GetResponseCodeTypeID is Public; the rest are Private to the partial class.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

Partial Friend Class TPRPayLoadPacket
    'Data entry methods available
    Private Function GetDataEntryTypeStr(ByVal lDataEntryType As PRClientTransInfo.PRTRANSINFO_DATAENTRY) _
        As String

        ' An enum value with no Case gives an empty string. GetDataEntryTypeID reads that empty
        ' string back as keyed, so an unknown entry method comes back as keyed after a round trip.
        Try
          Select Case lDataEntryType
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
              Return "K"
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
              Return "S"
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
              Return "D"
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
              Return "N"
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
              Return "C"
            Case Else
              Return ""
          End Select
        Catch ex As Exception
          Return ""
        End Try

    End Function

    Private Function GetDataEntryTypeID(ByVal strDataEntryType As String) As PRClientTransInfo.PRTRANSINFO_DATAENTRY
        Try
            ' A VB string Select Case treats Nothing as equal to the empty string. So Nothing, the
            ' empty string and any unlisted code all fall to Case Else and return keyed.
            Select Case strDataEntryType
                Case "K"
                    Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                Case "S"
                            Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                Case "D"
                            Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                Case "N"
                            Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                Case "C"
                            Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                Case Else
                            Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
            End Select
        Catch ex As Exception
                Return PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
        End Try

    End Function

    Private Function GetTransModeTypeStr(ByVal lTransModeType As PRClientTransInfo.PRTRANSINFO_TRANSMODE) _
        As String

        Try
           ' An unlisted enum value gives an empty string, while the Catch gives M. Both end up as
           ' mail order when read by GetTransModeTypeID, because the empty string is not a listed
           ' code and falls to its Case Else.
           Select Case lTransModeType
                Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
                    Return "P"
                Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
                    Return "E"
                Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CAUTHORITY
                     Return "C"
                Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
                    Return "M"
                Case Else
                           Return ""
            End Select
        Catch ex As Exception
            Return "M"
        End Try

    End Function

    Private Function GetTransModeTypeID(ByVal strTransMode As String) _
        As PRClientTransInfo.PRTRANSINFO_TRANSMODE
        Try
            ' Anything other than P, E or C returns mail order, including Nothing and the empty
            ' string. So the M case and the Case Else give the same result.
            Select Case strTransMode
                Case "P"
                    Return PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
                Case "E"
                    Return PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
                Case "C"
                            Return PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CAUTHORITY
                Case "M"
                    Return PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
                Case Else
                            Return PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
            End Select
        Catch ex As Exception
                Return PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
        End Try


    End Function


    Private Function GetDccStatusStr(ByVal lDccStatus As PRClientTransInfo.PRTRANSINFO_DCCSTATUS) _
        As String


        Try
          GetDccStatusStr = ""
          ' Only the two customer choices get their own codes; NOTAVAILABLE and every other value
          ' share 1. For example, REJECTEDBYCUSTOMER gives 2, and GetDccStatusID("2") returns
          ' REJECTEDBYCUSTOMER again.
          Select Case lDccStatus
            Case PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_REJECTEDBYCUSTOMER
              Return "2"
            Case PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_ACCEPTEDBYCUSTOMER
              Return "3"
            Case Else
              Return "1"
          End Select

        Catch ex As Exception
          Return ""
        End Try

    End Function

    Private Function GetDccStatusID(ByVal strDccStatus As String) As PRClientTransInfo.PRTRANSINFO_DCCSTATUS
        Try
            ' The strings 1, empty, Nothing and any unlisted string all give NOTAVAILABLE. This is
            ' the reverse of the shared 1 written by GetDccStatusStr.
            Select Case strDccStatus
                Case "3"
                    Return PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_ACCEPTEDBYCUSTOMER
                Case "2"
                            Return PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_REJECTEDBYCUSTOMER
                Case Else
                            Return PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_NOTAVAILABLE
            End Select
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Letters are only meaningful per field, so a code must be decoded with the function for its
    ''' own field. For example, C means TAPPED for data entry, CAUTHORITY for transaction mode and
    ''' CAD for force online.
    ''' </summary>
    Private Function GetForceOnlineTypeStr(ByVal lForceOnlineType As PRClientTransInfo.PRTRANSINFO_FORCEONLINE) _
        As String

        Try
          ' This presets the return value, so an enum value matched by no Case returns an empty
          ' string. That is the same code PRDECIDE uses, so such a value reads back as PRDECIDE.
          GetForceOnlineTypeStr = ""
          Select Case lForceOnlineType
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
              Return "F"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE
              ' PRDECIDE is written as no letter at all. GetForceOnlineTypeID maps the empty
              ' string, and also Nothing, back to PRDECIDE.
              Return ""
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_DONTFORCE
              Return "N"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL
              Return "L"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE
              Return "G"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEAUTHORSE
              Return "X"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FALLBACKTOMAGSTRIPE
              Return "U"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC
              Return "I"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD
              Return "C"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED
              Return "E"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD
              Return "P"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD
              Return "B"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_OVERFLOORLIMIT
              Return "O"
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CADRANDOM
              Return "T"
          End Select
        Catch ex As Exception
          ' The fallback here is F, force. The reverse function's Catch falls back to DONTFORCE
          ' instead.
          Return "F"
        End Try

    End Function

    Private Function GetForceOnlineTypeID(ByVal strForceOnline As String) _
        As PRClientTransInfo.PRTRANSINFO_FORCEONLINE

        Try
            ' There are thirteen letters plus the empty string, each the exact inverse of a case
            ' in GetForceOnlineTypeStr. For example, "O" returns OVERFLOORLIMIT and "" returns
            ' PRDECIDE.
            Select Case strForceOnline
                Case "F"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                Case ""
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE
                Case "N"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_DONTFORCE
                Case "L"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL
                Case "G"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE
                Case "X"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEAUTHORSE
                Case "U"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FALLBACKTOMAGSTRIPE
                Case "I"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC
                Case "C"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD
                Case "E"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED
                Case "P"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD
                Case "B"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD
                Case "O"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_OVERFLOORLIMIT
                Case "T"
                    Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CADRANDOM
            End Select

        Catch ex As Exception
                Return PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_DONTFORCE
        End Try

    End Function

    Private Function GetCv2StatusTypeStr(ByVal lCv2StatusType As PRClientTransInfo.PRTRANSINFO_CV2STATUS) _
        As String

        Try
          ' NOTREQUIRED is written as an empty string rather than 0. GetCv2StatusTypeID accepts
          ' either 0 or empty for it, so both forms read back the same. PROVIDED is 1, and the
          ' three statuses without a value (ILLEGIBLE, NOIMPRINT, BYPASS) are 2 to 4.
          Select Case lCv2StatusType
            Case PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOTREQUIRED
              Return ""
            Case PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_ILLEGIBLE
              Return "2"
            Case PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOIMPRINT
              Return "3"
            Case PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_BYPASS
              Return "4"
            Case PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_PROVIDED
              Return "1"
            Case Else
              Return ""
          End Select
        Catch ex As Exception
          Return ""
        End Try

    End Function

    Private Function GetCv2StatusTypeID(ByVal strCv2Status As String) _
        As PRClientTransInfo.PRTRANSINFO_CV2STATUS

        Try
            Select Case strCv2Status
                ' Nothing also lands in this case, because VB string comparison treats it as equal
                ' to String.Empty.
                Case "0", String.Empty
                    Return PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOTREQUIRED
                Case "2"
                    Return PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_ILLEGIBLE
                Case "3"
                            Return PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOIMPRINT
                Case "4"
                            Return PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_BYPASS
                Case "1"
                            Return PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_PROVIDED
                Case Else
                            Return ""
            End Select
        Catch ex As Exception
                Return PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_NOTREQUIRED
        End Try

    End Function

    Private Function GetResponseCodeTypeStr(ByVal lResponseCodeType As PRClientTransInfo.PRTRANSINFO_RESPONSECODE) _
        As String

        Try
          GetResponseCodeTypeStr = ""
          ' This preset covers enum values not named below and gives the same empty string as
          ' NONE. GetResponseCodeTypeID maps that empty string back to NONE.
          Select Case lResponseCodeType
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
              Return "A"
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
              Return "R"
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
              Return "D"
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
              Return ""
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_RECEIPTINFOERROR
              Return "E"
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED
              Return "U"
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_FALLFORWARD
              Return "W"
          End Select
        Catch ex As Exception
          Return ""
        End Try

    End Function

    ''' <summary>
    ''' This function is Public, unlike the other mappings here, so code outside the class can turn
    ''' a response code into the enum. Empty, Nothing and unlisted codes all return NONE, both
    ''' through Case Else and through the Catch.
    ''' </summary>
    Public Function GetResponseCodeTypeID(ByVal strResponseCode As String) _
        As PRClientTransInfo.PRTRANSINFO_RESPONSECODE

        Try
            Select Case strResponseCode
                Case "A"
                    Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                Case "R"
                    Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                Case "D"
                    Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
                Case "E"
                    Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_RECEIPTINFOERROR
                Case "U"
                    Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED
                Case "W"
                    Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_FALLFORWARD
                Case Else
            Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
            End Select
        Catch ex As Exception
            Return PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
        End Try

    End Function

    Private Function GetAuthSourceTypeStr(ByVal lAuthSourceType As PRClientTransInfo.PRTRANSINFO_AUTHSOURCE) _
        As String

        Try
          ' The codes skip 5. STANDINDEVGEN gets 3 and OFFLINEPREAUTH gets 4, the reverse of the
          ' order in which their cases appear.
          Select Case lAuthSourceType
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
              Return "0"
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_ONLINEAUTH
              Return "1"
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_VOICEAUTH
              Return "2"
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEPREAUTH
              Return "4"
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_STANDINDEVGEN
              Return "3"
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN
              Return "6"
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEVOICE
              Return "7"
            Case Else
              ' Unlisted values share 6 with OFFLINEDEVGEN, so the code alone cannot tell them
              ' apart. The Catch below gives an empty string instead.
              Return "6"
          End Select
        Catch ex As Exception
          Return ""
        End Try

    End Function

End Class
