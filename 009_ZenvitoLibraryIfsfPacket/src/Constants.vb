''' <summary>
''' Members number from 0 in declared order, and binary serialization stores those numbers, so keep
''' the order.
''' </summary>
<System.Serializable(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Enum SeparatorType
    Dot
    Comma
End Enum


<System.Serializable(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")> _
Public Enum WidthType
    [Single]
    [Double]
End Enum


''' <summary>
''' The XML type name is RequestResultType, so the 1 in the .NET name never appears in serialized
''' XML.
''' </summary>
<System.Serializable(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.Xml.Serialization.XmlType(TypeName:="RequestResultType")> _
Public Enum RequestResultType1
    Success
    PartialFailure
    Failure
    DeviceUnavailable
    Aborted
    TimedOut
    FormatError
    ParsingError
    ValidationError
    MissingMandatoryData
End Enum


''' <summary>
''' XmlSerializer writes each member's name as its XML text, so renaming a member changes the value
''' on the wire.
''' </summary>
<System.Serializable(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.Xml.Serialization.XmlType([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")> _
Public Enum TransactionType
    Credit
    Debit
    CashBack
End Enum


<System.Serializable(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.Xml.Serialization.XmlType([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")> _
Public Enum ServiceRequestType
    Diagnosis
    SendOfflineTransactions
    Reconciliation
    ReconciliationWithClosure
    Login
    Logoff
    OnlineAgent
    RepeatLastMessage
    Administration
    GlobalReconciliation
    GlobalReconciliationWithClosure
    AbortRequest
End Enum


''' <summary>
''' These names are the XML codes themselves, so keep their exact spelling and case.
''' </summary>
<System.Serializable(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"), _
 System.Xml.Serialization.XmlType([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")> _
Public Enum UnitOfMeasureCode
    EA
    FOT
    GLI
    GLL
    GRM
    INH
    KGM
    LBR
    MTR
    CM
    LTR
    CL
    KG
End Enum
