Imports System.ComponentModel
Imports System.Globalization
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianConfiguration.GuardianConfigConstants

''' <summary>
''' A drop-down of fixed text values for a string grid row; each converter below names its list.
''' </summary>
Public MustInherit Class StandardStringValues
    Inherits StringConverter

    ''' <summary>
    ''' Each subclass supplies its list here. The context is handed through so that a subclass can
    ''' read the object being edited from context.Instance, as TaxfreeProviderNames and NorsaToIDs
    ''' do.
    ''' </summary>
    Protected MustOverride Function Values(ByVal context As ITypeDescriptorContext) As ICollection

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        ' The collection is rebuilt from Values each time the grid asks. A list read from a file
        ' or from the edited object therefore reflects its state when the drop-down opens, not
        ' when the converter was created.
        Return New StandardValuesCollection(Values(context))
    End Function

    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        ' True makes the row a pick list rather than free text, so only the listed values can be
        ' chosen. TaxfreeProviderNames and NorsaToIDs override this to False so that other text
        ' can be typed.
        Return True
    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        ' Without True here, the grid would show no drop-down and would never call
        ' GetStandardValues.
        Return True
    End Function
End Class

''' <summary>
''' The same for an Integer grid row: the chosen text is parsed back into the number.
''' </summary>
Public MustInherit Class StandardIntegerValues
    Inherits Int32Converter

    ''' <summary>
    ''' Entries should be Integers, as Linefeeds gives. The grid shows them as text through
    ''' Int32Converter and stores the chosen one as the row's Integer.
    ''' </summary>
    Protected MustOverride Function Values(ByVal context As ITypeDescriptorContext) As ICollection

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        ' As in StandardStringValues, the list is read again on every call.
        Return New StandardValuesCollection(Values(context))
    End Function

    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        ' Exclusive here too, so a number outside the list cannot be typed into the row.
        Return True
    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class

Public Class PrinterType
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailablePrinterTypes
    End Function
End Class

Public Class RMSPrinterNumber
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableRMSPrinters
    End Function
End Class

Public Class DisplayModes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableDisplayModes
    End Function
End Class

Public Class ScreenWidth
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableWidthSettings
    End Function
End Class

Public Class ScreenHeight
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableHeightSettings
    End Function
End Class

Public Class StartUpPositions
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableStartupPositions
    End Function
End Class

Public Class BackgroundTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableBackgroundType
    End Function
End Class

''' <summary>
''' This one derives from the Integer base, so the baud rate row holds a number, not text.
''' </summary>
Public Class PrinterDirectBaudRates
    Inherits StandardIntegerValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCommsBaudRates
    End Function
End Class

Public Class PrinterCommsParity
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCommsParity
    End Function
End Class

''' <summary>
''' Data bits are stored as an Integer. Stop bits, below, go through the string base instead.
''' </summary>
Public Class PrinterCommsDatabit
    Inherits StandardIntegerValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCommsDatabits
    End Function
End Class

Public Class PrinterCommsStopbit
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCommsStopbit
    End Function
End Class

Public Class PrinterCommsFlowcontrol
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCommsFlowcontrol
    End Function
End Class

''' <summary>
''' The empty choice stands for TMS call type 0 (no call).
''' </summary>
Public Class TaskRunEnabled
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        ' Concat puts the empty string ahead of every call type. ToArray is needed because Concat
        ' yields a lazy sequence, which is not an ICollection and could not be returned or passed
        ' to StandardValuesCollection.
        Return New String() {""}.Concat(AvailableTMSCallTypes).ToArray()
    End Function
End Class

Public Class TaskRunTime
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableTMSTimes
    End Function
End Class

''' <summary>
''' COM1 to COM16; the configuration keeps the number after "COM".
''' </summary>
Public Class ComPorts
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        ' Enumerable.Range(1, 16) yields 1 through 16. Each number is appended to COMMS_PORTNO
        ' with &, which turns the Integer into text; port 3, for example, becomes COMMS_PORTNO
        ' followed by "3".
        Return Enumerable.Range(1, 16).Select(Function(port) COMMS_PORTNO & port).ToArray()
    End Function
End Class

Public Class Linefeeds
    Inherits StandardIntegerValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        ' Range takes a start and a count, so this gives eleven entries, 0 through 10, not 0
        ' through 11.
        Return Enumerable.Range(0, 11).ToArray()
    End Function
End Class

Public Class Currencies
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCurrencies
    End Function
End Class

''' <summary>
''' The empty choice means no fuel card scheme.
''' </summary>
Public Class FuelTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        ' This uses the same empty-first pattern as TaskRunEnabled, and ToArray is needed for the
        ' same reason.
        Return New String() {""}.Concat(AvailableFuelTypes).ToArray()
    End Function
End Class

Public Class Acquirers
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableAcquirers
    End Function
End Class

Public Class InstallTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableInstallTypes
    End Function
End Class

Public Class SwipeTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableSwipeTypes
    End Function
End Class

Public Class EposTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableEposTypes
    End Function
End Class

Public Class CardSplitTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCardSplitTypes
    End Function
End Class

Public Class ChipAndPinDevices
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableDeviceTypes
    End Function
End Class

Public Class PedCommunicationTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailablePedCommunicationTypes
    End Function
End Class

Public Class ConfigModes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableConfigModes
    End Function
End Class

Public Class ConfirmationModes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableConfirmationModes
    End Function
End Class

Public Class ReceiptInfos
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableReceiptInfos
    End Function
End Class

Public Class CashbackTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableCashBackTypes
    End Function
End Class

Public Class ReferralTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return AvailableReferralTypes
    End Function
End Class

Public Class GratuityPromptTypes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return GRATUITY_PROMPT_TYPES
    End Function
End Class

Public Class EcommIntegrationModes
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Return ECOMM_INTEGRATION_TYPES
    End Function
End Class

''' <summary>
''' The language codes of MerchantLanguages.xml in the program's folder.
''' </summary>
Public Class MerchantLanguages
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        ' BaseDirectory is the folder the application was loaded from, not the current working
        ' directory. The file is found there however the program was started.
        Return LocalisationUtils.GetLanguageCodes(AppDomain.CurrentDomain.BaseDirectory)
    End Function
End Class

''' <summary>
''' "0 - No Taxfree" and each provider of TaxfreeProviders.xml in the grid object's config folder,
''' as "id - name"; the configuration keeps the id.
''' </summary>
Public Class TaxfreeProviderNames
    Inherits StandardStringValues
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        ' The no-provider entry is added before anything is loaded, so it is in the list even when
        ' the file cannot be read.
        Dim names As New List(Of String) From {"0 - No Taxfree"}
        Try
            ' The edited object must be a CustomServerConfig. The file path is plain concatenation
            ' of ConfigFileLocation and TaxfreeProvidersConfigName, so any separator between them
            ' has to come from one of those two values.
            Dim providers As TaxfreeProviders = LoadTaxfreeProviders(DirectCast(context.Instance, CustomServerConfig).ConfigFileLocation & TaxfreeProvidersConfigName)
            ' A provider with ProviderID 7 and Name "Alpha" appears as "7 - Alpha". The
            ' configuration later keeps the part before the dash.
            names.AddRange(providers.Providers.Select(Function(p) p.ProviderID & " - " & p.Name))
        Catch ex As Exception
            ' Any failure is logged instead of being thrown into the grid, and the drop-down keeps
            ' whatever was added before it. That covers a missing file, unreadable contents, or an
            ' edited object of another type, and it leaves at least "0 - No Taxfree".
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.Message)
        End Try
        ' A List is already an ICollection, so no ToArray is needed here.
        Return names
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        ' False lets the user type an id that is not in the file; the row keeps that text as
        ' entered.
        Return False
    End Function
End Class

''' <summary>
''' The site names of connectioninfo.ini (the grid object's ConnInfo): the live sites for the live
''' id, the test sites for the test id. Another name may be typed.
''' </summary>
Public Class NorsaToIDs
    Inherits StandardStringValues
    ''' <summary>
    ''' This is the only difference between the two site converters. NorsaToIDs keeps entries whose
    ''' bTestMode is False, and NorsaToTestIDs overrides this to keep those whose bTestMode is True,
    ''' so one Values method serves both.
    ''' </summary>
    Protected Overridable Function TestSites() As Boolean
        Return False
    End Function
    Protected Overrides Function Values(ByVal context As ITypeDescriptorContext) As ICollection
        Dim connInfo As CONNINFO() = DirectCast(context.Instance, CustomServerConfig).ConnInfo
        ' When the edited object has no ConnInfo loaded, the drop-down is empty rather than
        ' failing on a null array.
        If connInfo Is Nothing Then Return New String() {}
        ' TestSites is called once per entry inside the filter. Matching names keep their order in
        ' ConnInfo, and duplicate names are not removed.
        Return connInfo.Where(Function(c) c.bTestMode = TestSites()).Select(Function(c) c.strName).ToArray()
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        ' With False, the row stays an editable text box that offers the site names as
        ' suggestions.
        Return False
    End Function
End Class

Public Class NorsaToTestIDs
    Inherits NorsaToIDs
    Protected Overrides Function TestSites() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Shows the Windows printer settings as expandable rows, the printer name on the collapsed row.
''' </summary>
Public Class WindowsPrinterConverter
    Inherits ExpandableObjectConverter
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' When the grid asks for the collapsed row's text, the printer name is returned. Any other
        ' conversion, and any value that is not a WindowsPrinter (including Nothing), goes to
        ' ExpandableObjectConverter, which also supplies the child rows.
        If destinationType Is GetType(String) AndAlso TypeOf value Is WindowsPrinter Then Return DirectCast(value, WindowsPrinter).WindowsPrinterName
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

''' <summary>
''' Shows the serial printer settings as expandable rows, the port on the collapsed row.
''' </summary>
Public Class PrinterDirectConverter
    Inherits ExpandableObjectConverter
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' This works the same way as WindowsPrinterConverter, but shows PrinterPort. Values of
        ' another type, or Nothing, fall through to the base conversion.
        If destinationType Is GetType(String) AndAlso TypeOf value Is PrinterDirectSerial Then Return DirectCast(value, PrinterDirectSerial).PrinterPort
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
