' Holds four administrator settings as plain read-write properties, each backed by a private field
' with a default value. System.ComponentModel attributes put all four under one "Admin Settings"
' category and leave them editable. Display names and descriptions come from ResourceManagerClass
' attributes keyed by resource names. No setter validates or converts its input.
Imports System.ComponentModel
Imports Zenvito.Library.Common

Public Class CustomAdminConfig

	''' <summary>
	''' Starts empty, but the setter accepts any string, including Nothing, so the getter reads it
	''' through TextUtils.ConvertNothingToString.
	''' </summary>
	Private _pedLanguage As String = ""
	''' <summary>
	''' Zero until set; no range is checked here.
	''' </summary>
	Private _logLevel As Integer = 0
	Private _defaultDrive As String = ""
	Private _useRetailCloud As Boolean = False

	<CategoryAttribute("Admin Settings"), ResourceManagerClass.LocalizedDisplayNameAttribute("PedLanguage"), ResourceManagerClass.LocalizedDescriptionAttribute("DescPedLanguage")> _
	 <[ReadOnly](False)> _
	Public Property PedLanguage() As String
		Get
			Return TextUtils.ConvertNothingToString(_pedLanguage)
		End Get
		Set(ByVal Value As String)
			_pedLanguage = Value
		End Set
	End Property

	<CategoryAttribute("Admin Settings"), ResourceManagerClass.LocalizedDisplayNameAttribute("LogLevel"), ResourceManagerClass.LocalizedDescriptionAttribute("DescLogLevel")> _
	<[ReadOnly](False)> _
Public Property LogLevel() As Integer
		Get
			Return _logLevel
		End Get
		Set(ByVal Value As Integer)
			_logLevel = Value
		End Set
	End Property

	<CategoryAttribute("Admin Settings"), ResourceManagerClass.LocalizedDisplayNameAttribute("DefaultDrive"), ResourceManagerClass.LocalizedDescriptionAttribute("DescDefaultDrive")> _
	<[ReadOnly](False)> _
Public Property DefaultDrive() As String
		Get
			Return _defaultDrive
		End Get
		Set(ByVal Value As String)
			_defaultDrive = Value
		End Set
	End Property

	''' <summary>
	''' Defaults to False; setting it only stores the value.
	''' </summary>
	<CategoryAttribute("Admin Settings"), ResourceManagerClass.LocalizedDisplayNameAttribute("UseRetailCloud"), ResourceManagerClass.LocalizedDescriptionAttribute("DescUseRetailCloud")> _
	<[ReadOnly](False)> _
Public Property UseRetailCloud() As Boolean
		Get
			Return _useRetailCloud
		End Get
		Set(ByVal Value As Boolean)
			_useRetailCloud = Value
		End Set
	End Property


End Class
