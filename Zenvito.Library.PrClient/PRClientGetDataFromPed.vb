' Reads a CV2, an expiry date or a cashback amount through a new TPRClientGetDataFromPed created
' for each call, keeping the text read in ReadData. Each Get method returns 0 on success; on
' failure it logs a warning and returns 1.
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog


Public Class PRClientGetDataFromPed
    Private Const NO_ERROR As Integer = 0
    Private _session As PRClientSession
    ''' <summary>
    ''' Holds the text from the last successful read. A failed read leaves the previous value in
    ''' place.
    ''' </summary>
    Private _readData As String = ""
    Private _errorInfo As ErrorInfo

    Public Sub New(ByRef session As PRClientSession)
        _errorInfo = New ErrorInfo
        _session = session
    End Sub

    ''' <summary>
    ''' Passes the caller's length bounds straight through, with 0 as the maximum value for CV2
    ''' entry.
    ''' </summary>
    Public Function GetCv2Entry(minimumLength As Integer, maximumLength As Integer) As Integer
        Dim returnValue As Integer = 1

        Dim getData As New TPRClientGetDataFromPed(_session)

        If getData.GetData(TPRClientGetDataFromPed.DataType.Cv2, minimumLength, maximumLength, 0) <> 0 Then
            Log(LogFileSeverity.WARNING, "Failed reading CV2 data", NO_ERROR, _errorInfo, -1)
            Return returnValue
        Else
            _readData = getData.ReadData
        End If

        returnValue = 0

        Return returnValue
    End Function

    Public Function GetExpiryDate() As Integer
        Dim returnValue As Integer = 1

        Dim getData As New TPRClientGetDataFromPed(_session)

        ' The expiry date is fixed at exactly four characters, with minimum and maximum length
        ' both 4 and a maximum value of 0.
        If getData.GetData(TPRClientGetDataFromPed.DataType.ExpiryDate, 4, 4, 0) <> 0 Then
            Log(LogFileSeverity.WARNING, "Failed reading expiry date", NO_ERROR, _errorInfo, -1)
            Return returnValue
        Else
            _readData = getData.ReadData
        End If

        returnValue = 0

        Return returnValue
    End Function

    ''' <summary>
    ''' Unlike the other two reads, this passes the caller's maxValue through as the fourth argument
    ''' instead of 0.
    ''' </summary>
    Public Function GetCashback(minimumLength As Integer, maximumLength As Integer, maxValue As Integer) As Integer
        Dim returnValue As Integer = 1

        Dim getData As New TPRClientGetDataFromPed(_session)

        If getData.GetData(TPRClientGetDataFromPed.DataType.CashbackAmount, minimumLength, maximumLength, maxValue) <> 0 Then
            Log(LogFileSeverity.WARNING, "Failed reading cashback", NO_ERROR, _errorInfo, -1)
            Return returnValue
        Else
            _readData = getData.ReadData
        End If

        returnValue = 0

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the ErrorInfo built in the constructor through GetCopy, falling back to a new one if
    ''' the field is Nothing.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Public ReadOnly Property ReadData As String
        Get
            Return _readData
        End Get
    End Property
End Class
