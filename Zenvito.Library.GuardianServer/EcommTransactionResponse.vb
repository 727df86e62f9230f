Imports System
Imports System.Xml.Serialization
Imports Zenvito.Library.TransactionData

''' <summary>
''' Modelling of E-Comm transaction data class. This is used to process E-Comm transactions
''' </summary>
Public Class EcommTransactionResponse

#Region "Private Member Variables"

    ''' <summary>
    ''' Every field stays Nothing until set, and each setter stores any value, including Nothing
    ''' or an empty string, unchecked.
    ''' </summary>
    Private _StatusCode As String
    Private _StatusDetail As String
    ''' <summary>
    ''' Both authorisation values are kept as strings, so leading zeros or letters pass through
    ''' unchanged.
    ''' </summary>
    Private _TxAuthNo As String
    Private _BankAuthCode As String

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Get or Set status code
    ''' </summary>
    ''' <value>Value to set</value>
    ''' <returns>Current value</returns>
    Public Property StatusCode() As String
        Get
            Return _StatusCode
        End Get
        Set(ByVal value As String)
            _StatusCode = value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set status detail
    ''' </summary>
    ''' <value>Value to set</value>
    ''' <returns>Current value</returns>
    Public Property StatusDetail() As String
        Get
            Return _StatusDetail
        End Get
        Set(ByVal value As String)
            _StatusDetail = value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set bank transaction authorisation number
    ''' </summary>
    ''' <value>Value to set</value>
    ''' <returns>Current value</returns>
    Public Property TxAuthNo() As String
        Get
            Return _TxAuthNo
        End Get
        Set(ByVal value As String)
            _TxAuthNo = value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set bank authorisation code
    ''' </summary>
    ''' <value>Value to set</value>
    ''' <returns>Current value</returns>
    Public Property BankAuthCode() As String
        Get
            Return _BankAuthCode
        End Get
        Set(ByVal value As String)
            _BankAuthCode = value
        End Set
    End Property

#End Region

End Class
