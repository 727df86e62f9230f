Imports System.ComponentModel
Imports System.Reflection
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' Custom TMS Configuration
''' Calls for TMS task
''' </summary>
''' <remarks>
''' Use to call TMS configurations
''' </remarks>

Public Class CustomTMSConfig
    Private _taskName As String = ""
    Private _taskDescription As String = ""
    Private _tmsRunTime As String = ""
    Private _runTimeWindow As Date = Now
    Private _taskEnabled As String = ""
    Private _guardianConfig As GuardianConfig


    ''' <summary>
    ''' Kept out of the property grid.
    ''' </summary>
    <Browsable(False)> _
    Public Property GuardianConfig() As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal value As GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Enable or Disable TMS task
    ''' </summary>
    <TypeConverter(GetType(Zenvito.WinApp.GuardianConfiguration.TaskRunEnabled))> _
    <Category("General")> _
    <ResourceManagerClass.LocalizedDescription("DescTMSTaskType")> _
    <ResourceManagerClass.LocalizedDisplayName("TMSTaskType")> _
    <[ReadOnly](False)> _
    Public Property TaskEnabled() As String
        Get
            Return _taskEnabled
        End Get
        Set(ByVal value As String)
            _taskEnabled = value
            ' value must not be Nothing, since Trim is called on it. A blank value locks the
            ' three fields; a non-blank value unlocks them again.
            If _taskEnabled.Trim = "" Then
                SetIsReadOnlyProperty("TaskName", True)
                SetIsReadOnlyProperty("TaskDescription", True)
                SetIsReadOnlyProperty("TMSRunTime", True)
            Else
                SetIsReadOnlyProperty("TaskName", False)
                SetIsReadOnlyProperty("TaskDescription", False)
                SetIsReadOnlyProperty("TMSRunTime", False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Name of the TMS call
    ''' </summary>
    <Category("General")> _
    <ResourceManagerClass.LocalizedDescription("DescTMSTaskName")> _
    <ResourceManagerClass.LocalizedDisplayName("TMSTaskName")> _
    <[ReadOnly](False)> _
    Public Property TaskName() As String
        Get
            Return _taskName
        End Get
        Set(ByVal value As String)
            ' A Nothing, empty or all-space name is replaced by the default text.
            If value Is Nothing OrElse value.Trim = "" Then value = "Daily TMS Call"
            _taskName = value
        End Set
    End Property

    ''' <summary>
    ''' Description of the TMS call
    ''' </summary>
    <Category("General")> _
    <ResourceManagerClass.LocalizedDescription("DescTMSTaskDescription")> _
    <ResourceManagerClass.LocalizedDisplayName("TMSTaskDescription")> _
    <[ReadOnly](False)> _
    Public Property TaskDescription() As String
        Get
            Return _taskDescription
        End Get
        Set(ByVal value As String)
            ' Same default rule as TaskName.
            If value Is Nothing OrElse value.Trim = "" Then value = "Run Daily TMS Call"
            _taskDescription = value
        End Set
    End Property

    ''' <summary>
    ''' TMS call start time
    ''' </summary>
    <TypeConverter(GetType(Zenvito.WinApp.GuardianConfiguration.TaskRunTime))> _
    <Category("General")> _
    <ResourceManagerClass.LocalizedDescription("DescTMSTaskStart")> _
    <ResourceManagerClass.LocalizedDisplayName("TMSTaskStart")> _
    <[ReadOnly](False)> _
    Public Property TMSRunTime() As String
        Get
            Return _tmsRunTime
        End Get
        Set(ByVal value As String)
            ' Stored as given, with no default for blank.
            _tmsRunTime = value
        End Set
    End Property

    ''' <summary>
    ''' Allows user to set a custom Read-Only attribute in runtime
    ''' </summary>
    ''' <param name="fieldName">Name of the field to make read-only in class instance</param>
    ''' <param name="isReadOnly">True to set read-only; False to remove read-only</param>
    Private Sub SetIsReadOnlyProperty(ByVal fieldName As String, ByVal isReadOnly As Boolean)
        ' Descriptors are looked up by type, not instance, so the change reaches every
        ' CustomTMSConfig in this process, not only this one.
        Dim configType = Me.GetType
        Dim propertyDescriptors = TypeDescriptor.GetProperties(configType)
        ' fieldName must match a property name exactly; otherwise Item returns Nothing and the
        ' next line throws.
        Dim propertyDescriptor = propertyDescriptors.Item(fieldName)
        Dim attributeCollection = propertyDescriptor.Attributes
        ' Each target property declares its own ReadOnly(False), so each has its own attribute
        ' instance to change.
        Dim isReadOnlyAttribute = CType(attributeCollection(GetType(ReadOnlyAttribute)), ReadOnlyAttribute)
        ' ReadOnlyAttribute has no public setter, so its private isReadOnly field is written
        ' through reflection (Mono names it "<IsReadOnly>k__BackingField").
        Dim isReadOnlyField = If(isReadOnlyAttribute.GetType.GetField("isReadOnly", BindingFlags.NonPublic Or BindingFlags.Instance), isReadOnlyAttribute.GetType.GetField("<IsReadOnly>k__BackingField", BindingFlags.NonPublic Or BindingFlags.Instance))
        isReadOnlyField.SetValue(isReadOnlyAttribute, isReadOnly)
    End Sub
End Class
