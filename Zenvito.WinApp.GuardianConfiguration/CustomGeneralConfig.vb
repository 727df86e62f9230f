Imports System.ComponentModel

''' <summary>
''' The General tab: the integration type and the till details printed on receipts.
''' </summary>
Public Class CustomGeneralConfig

    ''' <summary>
    ''' IntegrationType is a String whose conversion and any drop-down choices come from the
    ''' IntegrationTypes converter. The "" initializer means an unset row reads as an empty string
    ''' rather than Nothing. The category name is a literal, while the shown label and help text are
    ''' passed as keys to the ResourceManagerClass attributes.
    ''' </summary>
    <Category("General"), TypeConverter(GetType(IntegrationTypes)),
     ResourceManagerClass.LocalizedDisplayName("IntegrationType"), ResourceManagerClass.LocalizedDescription("DescIntegrationType")>
    Public Property IntegrationType As String = ""

    ''' <summary>
    ''' MerchantName and the address and phone rows below are free-text strings. Nothing in this
    ''' class checks their length or format, so any text the grid accepts is kept as typed.
    ''' </summary>
    <Category("Till Information"), ResourceManagerClass.LocalizedDisplayName("TillMerchantName"), ResourceManagerClass.LocalizedDescription("DescTillMerchantName")>
    Public Property MerchantName As String = ""

    ''' <summary>
    ''' The four address lines are independent. A blank line is stored as "", and a later line can
    ''' be filled while an earlier one is empty.
    ''' </summary>
    <Category("Till Information"), ResourceManagerClass.LocalizedDisplayName("TillAddressLine1"), ResourceManagerClass.LocalizedDescription("DescTillAddressLine1")>
    Public Property Address1 As String = ""

    <Category("Till Information"), ResourceManagerClass.LocalizedDisplayName("TillAddressLine2"), ResourceManagerClass.LocalizedDescription("DescTillAddressLine2")>
    Public Property Address2 As String = ""

    <Category("Till Information"), ResourceManagerClass.LocalizedDisplayName("TillAddressLine3"), ResourceManagerClass.LocalizedDescription("DescTillAddressLine3")>
    Public Property Address3 As String = ""

    <Category("Till Information"), ResourceManagerClass.LocalizedDisplayName("TillAddressLine4"), ResourceManagerClass.LocalizedDescription("DescTillAddressLine4")>
    Public Property Address4 As String = ""

    <Category("Till Information"), ResourceManagerClass.LocalizedDisplayName("TillPhoneNumber"), ResourceManagerClass.LocalizedDescription("DescTillPhoneNumber")>
    Public Property PhoneNumber As String = ""

End Class
