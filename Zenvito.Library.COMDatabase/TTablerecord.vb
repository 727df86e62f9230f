Option Strict On
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' This class is responsible for holding individual table record information for a 
''' given table record.
''' </summary>
<ComClass(TTableRecord.ClassId, TTableRecord.InterfaceId, TTableRecord.EventsId)>
Public Class TTableRecord
	'
	'*******************************************************************
	'*	Class Name	:	TTableRecord
	'*	File Name		:	TTableRecord.cls
	'*	Date				:	04-02-2002
	'*
	'*	Purpose			:	This class is responsible for holding individual table record information for a 
	'*									given table record.
	'*
	'**********************************************************************************************
	Public Const ClassId As String = "1c45c9d2-291d-478a-8b73-70c0e7c99f25"
	Public Const InterfaceId As String = "18785783-8654-4b1d-a93a-1cd829c256b6"
	Public Const EventsId As String = "8f7f4e57-7ccc-48f6-8f62-68f3d9427774"

	' Class Structure for holding field information.
	Private Structure TABLERECORD_FIELDDATA
		Public strFieldName As String
		Public varValue As Object
		''' <summary>
		''' The sensitivity flag is only stored here; it is returned by GetFieldSensitivity and
		''' carried over by CopyObject.
		''' </summary>
		Public sensitive As Boolean
	End Structure

	'Array to hold field information added to this class.
	Private m_lNumberOfFields As Integer
	''' <summary>
	''' Only the first m_lNumberOfFields entries are in use; slot 0 exists even when the count is
	''' zero and is never searched.
	''' </summary>
	Private m_stFields() As TABLERECORD_FIELDDATA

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
	''' This procedure adds data to the table record object.
	''' </summary>
	''' <param name="strFieldName">field name to set</param>
	''' <param name="varValue">value to set for the given field name</param>
	'''
	Public Sub AddFieldValue(ByVal strFieldName As String, ByVal varValue As Object, Optional ByVal sensitive As Boolean = False)

		'Resize the array to contain the new field.
    ReDim Preserve m_stFields(m_lNumberOfFields)

    'Add the new field information to the array.
    m_stFields(m_lNumberOfFields).strFieldName = strFieldName
    ' Names are not checked for duplicates. The lookups stop at the first match, so a later entry
    ' with the same name is never read or changed.
    m_stFields(m_lNumberOfFields).varValue = varValue
    m_stFields(m_lNumberOfFields).sensitive = sensitive

    m_lNumberOfFields = m_lNumberOfFields + 1


	End Sub

	''' <summary>
	''' This procedure returns the desired field name from the current table record.
	''' </summary>
	''' <param name="strFieldName">desired field name to be retrieved</param>
	'''
  Public Function GetFieldValue(ByVal strFieldName As String) As Object

    Dim lFieldCounter As Integer
    ' An unknown name returns an empty string, so a missing field cannot be told apart from one
    ' stored as "".
    Dim varReturnValue As Object

    'Initialization.
    varReturnValue = ""

    'Loop through the stored field data.
    For lFieldCounter = 0 To m_lNumberOfFields - 1
      'If the desired field is found, return its value.
      If m_stFields(lFieldCounter).strFieldName = strFieldName Then
        varReturnValue = m_stFields(lFieldCounter).varValue
        Exit For
      End If
    Next lFieldCounter

    Return varReturnValue
  End Function

  ''' <summary>
  ''' This procedure returns the desired field sensitivity flag for the current table record.
  ''' </summary>
  ''' <param name="strFieldName">desired field name to be retrieved</param>
  ''' 
  Public Function GetFieldSensitivity(ByVal strFieldName As String) As Boolean

    Dim lFieldCounter As Integer
    ' An unknown name reports False, the same as a field added as not sensitive.
    Dim bReturnValue As Boolean

    'Initialization.
    bReturnValue = False

    'Loop through the stored field data.
    For lFieldCounter = 0 To m_lNumberOfFields - 1
      'If the desired field is found, return its value.
      If m_stFields(lFieldCounter).strFieldName = strFieldName Then
        bReturnValue = m_stFields(lFieldCounter).sensitive
        Exit For
      End If
    Next lFieldCounter

    Return bReturnValue
  End Function

  ''' <summary>
  ''' This procedure sets information for a given field in the table record object.
  ''' </summary>
  ''' <param name="strFieldName">field name to set</param>
  ''' <param name="varValue">value to set to the given field name</param>
  ''' 
  Public Sub SetFieldValue(ByVal strFieldName As String, ByVal varValue As Object)

    ' An unknown name is ignored; this never adds a field, so new fields must go through
    ' AddFieldValue.
    Dim lFieldCounter As Integer

    'Loop through the stored fields.
    For lFieldCounter = 0 To m_lNumberOfFields - 1
      'If the desired field is found, set its value.
      If m_stFields(lFieldCounter).strFieldName = strFieldName Then
        m_stFields(lFieldCounter).varValue = varValue
        Exit For
      End If
    Next lFieldCounter

  End Sub

  ''' <summary>
  ''' This procedure will clear out all information currently set for the table record object.
  ''' </summary>
  '''
  Public Sub InitObject()

    ' Drops all fields, including their sensitivity flags.
    ReDim m_stFields(0)
    m_lNumberOfFields = 0

  End Sub

  ''' <summary>
  ''' This procedure will copy the current object to the passed object.
  ''' </summary>
  ''' <param name="oCopy">object to copy the class's information to</param>
  '''
  Public Sub CopyObject(ByRef oCopy As TTableRecord)

    Dim lFieldCounter As Integer

    ' The target is cleared first, so its own fields are lost and it ends with exactly this
    ' record's fields and flags.
    Try

      'Clear out the target object for use.
      Call oCopy.InitObject()

      'Loop through the stored fields, adding them to the target class.
      For lFieldCounter = 0 To m_lNumberOfFields - 1
        Call oCopy.AddFieldValue(m_stFields(lFieldCounter).strFieldName, m_stFields(lFieldCounter).varValue, m_stFields(lFieldCounter).sensitive)
      Next lFieldCounter

	  Catch ex As Exception

		  ' The exception is logged and not rethrown. A failure part way through leaves the target
		  ' with only the fields copied so far.
		  ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)

	  End Try

  End Sub


End Class
