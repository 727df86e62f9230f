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
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <System.Xml.Serialization.XmlIgnore> Complete = Success
    <System.Xml.Serialization.XmlIgnore> SystemMalfunction = Failure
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
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <System.Xml.Serialization.XmlIgnore> Purchase = Debit
    <System.Xml.Serialization.XmlIgnore> Refund = Credit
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
    ' Further request kinds the clients use; written on the wire under these names.
    EndOfDay = 12
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <System.Xml.Serialization.XmlIgnore> LogOn = Login
    <System.Xml.Serialization.XmlIgnore> request = Login
    <System.Xml.Serialization.XmlIgnore> ConfigPush = Administration
    <System.Xml.Serialization.XmlIgnore> XReport = Reconciliation
    <System.Xml.Serialization.XmlIgnore> InterimReportRequest = Reconciliation
    <System.Xml.Serialization.XmlIgnore> ZReport = ReconciliationWithClosure
    <System.Xml.Serialization.XmlIgnore> ReconciliationReport = ReconciliationWithClosure
    <System.Xml.Serialization.XmlIgnore> PeriodEndRequest = ReconciliationWithClosure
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
    ' The callers' names for the members above; XmlIgnore keeps the standard names on the wire.
    <System.Xml.Serialization.XmlIgnore> Litre = LTR
    <System.Xml.Serialization.XmlIgnore> Litres = LTR
End Enum
