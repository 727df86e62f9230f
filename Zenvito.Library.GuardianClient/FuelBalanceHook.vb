' Runs a fuel balance enquiry through ProcessTransaction for a till and drive. It then maps the
' returned FuelBalanceInfo response code onto this class's own enum and keeps the card balance for
' the ResponseCode and CardBalance properties. Call Process before reading the properties. Until a
' call succeeds they return FUELBALANCE_RC_AUTHORISED (the enum's first, zero value) and 0. A
' failed Process leaves any earlier values in place.
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common

Public Class FuelBalanceHook
    Public Enum FUELBALANCE_RESPONSECODE
        FUELBALANCE_RC_AUTHORISED
        FUELBALANCE_RC_CARDNOTSUPPORTED
        FUELBALANCE_RC_CARDEXPIRED
        FUELBALANCE_RC_INVALIDCURRENCY
        FUELBALANCE_RC_INSUFFICIENTFUNDS
        FUELBALANCE_RC_DECLINED
        FUELBALANCE_RC_CARDNOTFOUND
    End Enum

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing drive is logged and _drive keeps its empty-string default, the same as the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal drive As String)
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        End If

        _drive = drive
    End Sub

    ''' <summary>
    ''' Returns True only when ProcessFuelBalance returns 0 and the response code has been mapped.
    ''' Any exception is logged and yields False.
    ''' </summary>
    Public Function Process(ByRef tillInformation As TillInformation) As Boolean
        Dim Result As Boolean = False

        Try

            Dim processTrans As New ProcessTransaction(tillInformation, _drive)

            Dim balanceInfo As New FuelBalanceInfo
            If Not processTrans.ProcessFuelBalance(balanceInfo) = 0 Then
                Return Result
            End If

            ' The balance is stored whatever the response code, so a declined enquiry still
            ' updates CardBalance.
            _cardBalance = balanceInfo.CardBalance
            Select Case balanceInfo.ResponseCode
                Case FuelBalanceInfo.FuelBalanceResponseCode.AUTHORISED
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_AUTHORISED
                Case FuelBalanceInfo.FuelBalanceResponseCode.CARDNOTACCEPTED
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_CARDNOTSUPPORTED
                Case FuelBalanceInfo.FuelBalanceResponseCode.CARDEXPIRED
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_CARDEXPIRED
                Case FuelBalanceInfo.FuelBalanceResponseCode.INSUFFICIENTFUNDS
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_INSUFFICIENTFUNDS
                Case FuelBalanceInfo.FuelBalanceResponseCode.DECLINED
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_DECLINED
                Case FuelBalanceInfo.FuelBalanceResponseCode.CARDNOTFOUND
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_CARDNOTFOUND
                ' Every FuelBalanceInfo code not listed above maps to
                ' FUELBALANCE_RC_INVALIDCURRENCY, which has no case of its own.
                Case Else
                    _responseCode = FUELBALANCE_RESPONSECODE.FUELBALANCE_RC_INVALIDCURRENCY
            End Select
            Result = True

        Catch ex As Exception

            ApplicationLog.LogException(ex, 0, New ErrorInfo)

        End Try

        Return Result
    End Function

    Public ReadOnly Property ResponseCode() As FUELBALANCE_RESPONSECODE
        Get
            Return _responseCode
        End Get
    End Property

    Public ReadOnly Property CardBalance() As Integer
        Get
            Return _cardBalance
        End Get
    End Property

    Private _responseCode As FUELBALANCE_RESPONSECODE
    Private _cardBalance As Integer = 0
    Private _drive As String = ""
End Class
