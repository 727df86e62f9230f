Option Strict On
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' This class is responsible for holding information on how to define a table
''' and its associated fields.
''' </summary>
''' 
<ComClass(TTableFieldDef.ClassId, TTableFieldDef.InterfaceId, TTableFieldDef.EventsId)>
Public Class TTableFieldDef
  '
  '*******************************************************************
  '*	Class Name	:	TTableFieldDef
  '*	File Name		:	TTableFieldDef.cls
  '*	Date				:	03 APR 2002
  '*
  '*	Purpose			:	This class is responsible for holding information on how to define a table
  '*                and its assoicated fields.
  '***************************************************************************************
  '**********************************************************************************************
  Public Const ClassId As String = "48d9166f-2b8b-4ec0-9631-e85e64ed1b20"
  Public Const InterfaceId As String = "d97bf019-14d3-4e3a-9a64-b6ccb3e35f7d"
  Public Const EventsId As String = "2d7aea50-ba32-4498-aae5-6f597d362c43"

  ' Class Structure for holding field information.
  Private Structure TABLEFIELDDEF_FIELDDEFINITION

    Public strFieldName As String
    Public lDataType As TABLEFIELDDEF_DATATYPE
    ''' <summary>
    ''' The linked flag is only stored here and returned by IsLinkedField.
    ''' </summary>
    Public bLinkedField As Boolean

  End Structure

  ''' <summary>
  ''' Members after the first take the next number: INT 0, LONG 1, DOUBLE 2, STRING 3, INT64 4.
  ''' </summary>
  Public Enum TABLEFIELDDEF_DATATYPE
    TABLEFIELDDEF_DT_INT = 0
    TABLEFIELDDEF_DT_LONG
    TABLEFIELDDEF_DT_DOUBLE
    TABLEFIELDDEF_DT_STRING
    TABLEFIELDDEF_DT_INT64
  End Enum

  'Array to hold field definition information.
  Private m_lNumberOfFields As Integer
  ''' <summary>
  ''' Only the first m_lNumberOfFields entries are in use; slot 0 exists even when no field is
  ''' defined.
  ''' </summary>
  Private m_stFields() As TABLEFIELDDEF_FIELDDEFINITION

  '*********************************************************************
  '*                       Private Methods
  '*********************************************************************
  Private Sub Class_Initialize_Renamed()

    m_lNumberOfFields = 0

    'Make sure the array is populated with at least blank elements.
    ReDim m_stFields(0)

  End Sub

  '*********************************************************************
  '*                        Public Methods
  '*********************************************************************
  Public Sub New()

    MyBase.New()

    Class_Initialize_Renamed()
  End Sub

  Private Sub Class_Terminate_Renamed()

    'Clear the arrays from memory.
    ReDim m_stFields(0)
  End Sub

  ''' <summary>
  ''' This procedure adds field information to be defined.
  ''' </summary>
  ''' 
  Public Sub AddField(ByVal strFieldName As String, ByVal lDataType As TABLEFIELDDEF_DATATYPE, ByVal bLinkedField As Boolean)

    'Resize the array to contain the new field.
    ReDim Preserve m_stFields(m_lNumberOfFields)

    'Add the new field information to the array.
    m_stFields(m_lNumberOfFields).strFieldName = strFieldName
    ' Names are not checked for duplicates. The lookups by name stop at the first match and ignore
    ' a later definition, while GetFieldName still returns it by position.
    m_stFields(m_lNumberOfFields).lDataType = lDataType
    m_stFields(m_lNumberOfFields).bLinkedField = bLinkedField

    m_lNumberOfFields = m_lNumberOfFields + 1

  End Sub

  ''' <summary>
  ''' This procedure returns the desired data type for the passed field name.
  ''' </summary>
  ''' <param name="strFieldName">desired field name</param>
  ''' 
  Public Function GetFieldDataType(ByVal strFieldName As String) As TABLEFIELDDEF_DATATYPE

    Dim lFieldCounter As Integer
    ' An unknown name reports TABLEFIELDDEF_DT_STRING, the same as a field defined as string.
    Dim lDataType As TABLEFIELDDEF_DATATYPE

    'Initialization.
    lDataType = TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING

    'Loop through the stored field data.
    For lFieldCounter = 0 To m_lNumberOfFields - 1
      'If the desired field is found, return its value.
      If m_stFields(lFieldCounter).strFieldName = strFieldName Then
        lDataType = m_stFields(lFieldCounter).lDataType
        Exit For
      End If
    Next lFieldCounter

    'Return the value to the caller
    Return lDataType

  End Function

  ''' <summary>
  ''' This procedure returns the linkedattribute for a given field name.
  ''' </summary>
  ''' <param name="strFieldName">desired field name</param>
  ''' 
  Public Function IsLinkedField(ByVal strFieldName As String) As Boolean

    ' An unknown name reports False.
    Dim lFieldCounter As Integer

    'Initialization.
    IsLinkedField = False

    'Loop through the stored field data.
    For lFieldCounter = 0 To m_lNumberOfFields - 1
      'If the desired field is found, return its value.
      If m_stFields(lFieldCounter).strFieldName = strFieldName Then
        IsLinkedField = m_stFields(lFieldCounter).bLinkedField
        Exit For
      End If
    Next lFieldCounter

  End Function

  ''' <summary>
  ''' This procedure returns the desired field name based on the passed
  ''' field number
  ''' </summary>
  ''' <param name="lFieldNumber">desired field to be returned</param>
  ''' 
  Public Function GetFieldName(ByVal lFieldNumber As Integer) As String

    Dim strReturnString As String

    strReturnString = ""

    ' The index is zero-based. With 3 fields defined, 0 to 2 are valid; 3 or a negative index
    ' throws, which is logged, and "" is returned. With no fields defined, index 0 reads the blank
    ' slot and returns Nothing.
    Try
      'Just return it here.
      strReturnString = m_stFields(lFieldNumber).strFieldName

	  Catch ex As Exception

		  ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)

	  End Try


    Return strReturnString
  End Function

  ''' <summary>
  ''' This property returns the number of fields stored to have been defined.
  ''' </summary>
  ''' 
  Public ReadOnly Property lNumberOfFields() As Integer
    Get
      ' This is the count for GetFieldName, whose valid indexes run from 0 to lNumberOfFields - 1.
      Return m_lNumberOfFields
    End Get
  End Property
End Class
