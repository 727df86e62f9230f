' Exposes a till's merchant and receipt details to COM clients as read/write string properties.
' Each property wraps a private field that starts as an empty string. Setters store whatever
' arrives, Nothing included. Getters pass the field through TextUtils.ConvertNothingToString
' before handing it back. An instance is passed by reference into TokenTransactionHook.Process,
' which gives it to ProcessTransaction with the work folder.
Imports System.Runtime.InteropServices
Imports Zenvito.Library.Common
''' <summary>
''' ComClass publishes the public members through a class interface and an events interface bound to
''' the three constants below.
''' </summary>
<ComClass(TillInformation.ClassId, TillInformation.InterfaceId, TillInformation.EventsId)> _
Public Class TillInformation
    #Region "Com GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "293F286D-A8CE-4A94-B56B-71C1D608D386"
    Public Const InterfaceId As String = "771D2B48-DB17-45F8-802B-128CD668CA7F"
    Public Const EventsId As String = "361E4D3B-A255-4FB6-908F-4A3768012498"
    #End Region
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    Public Sub New()
    End Sub

    ''' <summary>
    ''' All ten fields start as empty strings, so a getter called before its setter passes an empty
    ''' string, not Nothing, into ConvertNothingToString.
    ''' </summary>
    Private _merchantName As String = ""
    Private _address1 As String = ""
    Private _address2 As String = ""
    Private _address3 As String = ""
    Private _address4 As String = ""
    Private _phoneNumber As String = ""
    Private _siteNumber As String = ""
    Private _tillNumber As String = ""
    Private _receiptNumber As String = ""
    Private _operatorId As String = ""

    'Note : Strings returned via Com should not be passed as null. 
    <ComVisible(True)> _
    Public Property MerchantName() As String
        Get
            ' The setter does not guard against Nothing, so the check is made on the way out,
            ' which is where the COM note above requires it.
            MerchantName = TextUtils.ConvertNothingToString(_merchantName)
        End Get
        Set(ByVal Value As String)
            _merchantName = Value
        End Set
    End Property

    ''' <summary>
    ''' The remaining properties repeat the same pattern: an unchecked store on set and
    ''' ConvertNothingToString on get.
    ''' </summary>
    <ComVisible(True)> _
Public Property Address1() As String
        Get
            Address1 = TextUtils.ConvertNothingToString(_address1)
        End Get
        Set(ByVal Value As String)
            _address1 = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property Address2() As String
        Get
            Address2 = TextUtils.ConvertNothingToString(_address2)
        End Get
        Set(ByVal Value As String)
            _address2 = Value
        End Set
    End Property
    <ComVisible(True)> _
Public Property Address3() As String
        Get
            Address3 = TextUtils.ConvertNothingToString(_address3)
        End Get
        Set(ByVal Value As String)
            _address3 = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property Address4() As String
        Get
            Address4 = TextUtils.ConvertNothingToString(_address4)
        End Get
        Set(ByVal Value As String)
            _address4 = Value
        End Set
    End Property
    <ComVisible(True)> _
Public Property PhoneNumber() As String
        Get
            PhoneNumber = TextUtils.ConvertNothingToString(_phoneNumber)
        End Get
        Set(ByVal Value As String)
            _phoneNumber = Value
        End Set
    End Property


    <ComVisible(True)> _
Public Property SiteNumber() As String
        Get
            SiteNumber = TextUtils.ConvertNothingToString(_siteNumber)
        End Get
        Set(ByVal Value As String)
            _siteNumber = Value
        End Set
    End Property


    <ComVisible(True)> _
Public Property TillNumber() As String
        Get
            TillNumber = TextUtils.ConvertNothingToString(_tillNumber)
        End Get
        Set(ByVal Value As String)
            _tillNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' ReceiptNumber is plain text like the other identifiers; nothing in this class numbers or
    ''' increments it.
    ''' </summary>
    <ComVisible(True)> _
Public Property ReceiptNumber() As String
        Get
            ReceiptNumber = TextUtils.ConvertNothingToString(_receiptNumber)
        End Get
        Set(ByVal Value As String)
            _receiptNumber = Value
        End Set
    End Property

    <ComVisible(True)> _
    Public Property OperatorId() As String
        Get
            OperatorId = TextUtils.ConvertNothingToString(_operatorId)
        End Get
        Set(ByVal Value As String)
            _operatorId = Value
        End Set
    End Property

End Class
