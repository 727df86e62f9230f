''' <summary>
''' Confirms an earlier transaction as authorised, declined or cancelled; see
''' TPRInternalConfirmTransaction. Session must be set, started and logged in. Returns 0 on
''' success, the reply's message is then in strMessage; otherwise 1 with strErrorMessage and
''' lErrorCode set.
''' </summary>
Public Class PRClientConfirmTransaction

    ''' <summary>
    ''' Each value equals the matching confirm packet type, so lConfirmType reaches
    ''' TPRInternalConfirmTransaction without conversion.
    ''' </summary>
    Public Enum PRCONFIRMTRANS_CONFIRMTYPE
        PRCONFIRMTRANS_CONFIRMTYPE_OK = TPrConfirmPacket.PRPACKET_CONFIRMTYPE_AUTHORISE
        PRCONFIRMTRANS_CONFIRMTYPE_DECLINED = TPrConfirmPacket.PRPACKET_CONFIRMTYPE_DECLINE
        PRCONFIRMTRANS_CONFIRMTYPE_CANCEL = TPrConfirmPacket.PRPACKET_CONFIRMTYPE_CANCEL
    End Enum

    ''' <summary>
    ''' Only COMMERCIAL changes the request, by passing bCommercialCard as True; DEFAULT or any
    ''' other value passes False.
    ''' </summary>
    Public Enum PRCONFIRMTRANS_CARDCLASS
        PRCONFIRMTRANS_CARDCLASS_DEFAULT = 0
        PRCONFIRMTRANS_CARDCLASS_COMMERCIAL = 1
    End Enum

    ''' <summary>
    ''' The error fields are never cleared, so after a 0 return they can still hold an earlier
    ''' failure; read them only after 1.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    Private m_strMessage As String = ""

    Public Property Session As PRClientSession

    Public Function ConfirmTransaction(ByVal strClientID As String, ByVal lTransRefNo As Integer, ByVal lConfirmType As PRCONFIRMTRANS_CONFIRMTYPE,
                                       ByVal strAuthCode As String, ByVal bUsingZenvitoReader As Boolean, ByRef oTxInfo As PRClientTransInfo,
                                       Optional ByVal lCardClass As PRCONFIRMTRANS_CARDCLASS = PRCONFIRMTRANS_CARDCLASS.PRCONFIRMTRANS_CARDCLASS_DEFAULT) As Integer
        ' Cleared first, so after any failure strMessage is empty rather than the previous reply's
        ' message.
        m_strMessage = ""
        ' The checks run in order and stop at the first failure; on a broken connection the
        ' session's own error message and code are copied.
        If Session Is Nothing Then
            m_strErrorMessage = ERRMSG_GENERAL_COMMSOBJNOTCREATED
            m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
        ElseIf Not Session.IsClientLoggedIn() Then
            m_strErrorMessage = ERRMSG_GENERAL_CLIENTNOTLOGGEDIN
            m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
        ElseIf Session.IsConnectionIntact("") <> 0 Then
            m_strErrorMessage = Session.strErrorMessage
            m_lErrorCode = Session.lErrorCode
        Else
            Dim oConfirm As New TPRInternalConfirmTransaction(Session)
            ' Passing Nothing is allowed: a new PRClientTransInfo is created and, as the parameter
            ' is ByRef, handed back to the caller.
            If oTxInfo Is Nothing Then oTxInfo = New PRClientTransInfo
            If oConfirm.ConfirmTransaction(strClientID, lTransRefNo, lConfirmType, strAuthCode, bUsingZenvitoReader, oTxInfo, False,
                                           bCommercialCard:=(lCardClass = PRCONFIRMTRANS_CARDCLASS.PRCONFIRMTRANS_CARDCLASS_COMMERCIAL)) = 0 Then
                m_strMessage = oTxInfo.strMessage
                Return 0
            End If
            m_strErrorMessage = oConfirm.strErrorMessage
            m_lErrorCode = oConfirm.lErrorCode
        End If
        ' Every failure path, including the checks above, ends here with 1.
        Return 1
    End Function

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

    Public ReadOnly Property strMessage() As String
        Get
            Return m_strMessage
        End Get
    End Property

End Class
