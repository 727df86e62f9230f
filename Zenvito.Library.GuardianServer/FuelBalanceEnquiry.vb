' Keeps the device request handler, configuration and till information supplied at construction,
' and offers a fuel balance enquiry entry point along with error details. As written,
' ProcessRequest only checks its two arguments for Nothing, logging when either is missing, and
' returns 1 in every case. ErrorInformation draws on the stored error through GetCopy.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' The implementation of the fuel balance enquiry functionality
''' </summary>
Public Class FuelBalanceEnquiry

#Region "Private member variables"
    Private _errorInfo As ErrorInfo
    Private _configuration As GuardianConfig
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest = Nothing
    Private _tillInformation As TillInformation = Nothing

#End Region

#Region "Public Methods"

    Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest, ByRef configuration As GuardianConfig, ByRef tillInformation As TillInformation)

        ' If the handler or the configuration is Nothing, none of the three fields is assigned.
        ' The till information is then dropped as well, and the object keeps its Nothing defaults.
        If requestHandler Is Nothing Or configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        Else
            _deviceRequestHandler = requestHandler
            _configuration = configuration
            _tillInformation = tillInformation
        End If

    End Sub
    ''' <summary>
    ''' Performs fuel balance enquiry
    ''' </summary>
    ''' <param name="balanceInfo">Returns the balances</param>
    ''' <param name="transactionInfo">The source transaction information</param>
    ''' <returns>0 for success; 1 for failure</returns>
    Public Function ProcessRequest(ByRef balanceInfo As FuelBalanceInfo, ByRef transactionInfo As TransactionInfo) As Integer

        ' Starts at the failure value 1. Nothing below changes it, so every call returns 1.
        Dim processRequestResult As Integer = 1

        If balanceInfo Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)

        End If

        Return processRequestResult

    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets error information
    ''' </summary>
    ''' <returns>Error information</returns>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' Never returns Nothing: when no error is stored, a new ErrorInfo is returned instead.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo

            Else
                Return _errorInfo.GetCopy

            End If
        End Get

    End Property

#End Region

End Class
