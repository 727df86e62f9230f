Option Strict On
Option Explicit On

''' <summary>
''' This class is responsible for building structured SQL strings.
''' </summary>
<ComClass(TSQLBuilder.ClassId, TSQLBuilder.InterfaceId, TSQLBuilder.EventsId)>
Public Class TSQLBuilder
  '
  '*********************************************************************
  'Class: TSQLBuilder
  'Module Name: TSQLBuilder
  'File Name: TSQLBuilder.cls
  'Original Program Name: TSQLBuilder.cls
  'Purpose: This class is responsible for building structured SQL strings.
  '
  '*********************************************************************
  '
  Public Const ClassId As String = "b3c29d17-d163-49fe-b4d9-46c45752e33c"
  Public Const InterfaceId As String = "9f5c853a-d1a7-46cb-b03c-5bda7b8979ca"
  Public Const EventsId As String = "58ac1d13-0fbe-4cdc-ad73-5dffac69cefd"

  ''' <summary>
  ''' One entry per AddField call, kept in call order; varValue is read only for the value element
  ''' types.
  ''' </summary>
  Private Structure SQLBUILDER_FIELDS

    Public lFieldType As SQLBULDER_ELEMENTS        'Will indicate the element type to add (ex:  SELECT, or VALUES, etc.)
    Public varValue As Object        'If the element needs a value, then place it here.

  End Structure

  ''' <summary>
  ''' Only the first m_lNumberOFFields entries are read. After InitSQLString one blank slot exists
  ''' while the count is zero, and BuildSQLString never reaches it.
  ''' </summary>
  Private m_stSQLFields() As SQLBUILDER_FIELDS

  Private m_lNumberOFFields As Integer

  Private Const SQL_STR_SELECT As String = "SELECT "
  Private Const SQL_STR_UPDATE As String = "UPDATE "
  Private Const SQL_STR_DELETE As String = "DELETE "
  Private Const SQL_STR_INSERT As String = "INSERT "
  ''' <summary>
  ''' Keywords that join clauses carry a space on each side, so callers need not add SQL_SPACE
  ''' around them.
  ''' </summary>
  Private Const SQL_STR_FROM As String = " FROM "
  Private Const SQL_STR_WHERE As String = " WHERE "
  ''' <summary>
  ''' COUNT, MAX and UPPER have a leading space but none after, so an SQL_OPENBRACKET that follows
  ''' gives " COUNT(".
  ''' </summary>
  Private Const SQL_STR_COUNT As String = " COUNT"
  Private Const SQL_STR_MAX As String = " MAX"
  Private Const SQL_STR_SPACE As String = " "
  Private Const SQL_STR_QUOTE As String = "'"
  Private Const SQL_STR_COMMA As String = ","
  Private Const SQL_STR_AND As String = " AND "
  Private Const SQL_STR_OR As String = " OR "
  Private Const SQL_STR_OPENBRACKET As String = "("
  Private Const SQL_STR_CLOSEBRACKET As String = ")"
  Private Const SQL_STR_NOTEQUAL As String = "<>"
  Private Const SQL_STR_DOT As String = "."
  Private Const SQL_STR_EQUAL As String = "="
  Private Const SQL_STR_ALL As String = "*"
  Private Const SQL_STR_ORDERBY As String = " ORDER BY "
  Private Const SQL_STR_INNERJOIN As String = " INNER JOIN "
  Private Const SQL_STR_ON As String = " ON "
  Private Const SQL_STR_LESSTHAN As String = "<"
  Private Const SQL_STR_GREATERTHAN As String = ">"
  Private Const SQL_STR_LIKE As String = " LIKE "
  Private Const SQL_STR_INTO As String = "INTO "
  Private Const SQL_STR_VALUES As String = " VALUES "
  Private Const SQL_STR_ISNULL As String = " IS NULL"
  Private Const SQL_STR_UPPER As String = " UPPER"

  ''' <summary>
  ''' Enumeration of the various possible SQL string elements
  ''' </summary>
  Public Enum SQLBULDER_ELEMENTS

    ''' <summary>
    ''' These numbers are the public COM values of the elements; existing ones should keep their
    ''' numbers and new ones go at the end.
    ''' </summary>
    SQL_SELECT = 0            'SE
    SQL_UPDATE = 1            'SQ
    SQL_DELETE = 2            'DL
    SQL_INSERT = 3            'IN
    SQL_FROM = 4              'FR
    SQL_WHERE = 5             'WH
    SQL_COUNT = 6             'CT
    SQL_MAX = 7               'MX
    SQL_SPACE = 8             'SP
    SQL_QUOTE = 9             'QT
    SQL_COMMA = 10            'CM
    SQL_DOT = 11              'DT
    SQL_AND = 12              'AN
    SQL_OR = 13               'OR
    SQL_OPENBRACKET = 14      'OP
    SQL_CLOSEBRACKET = 15     'CP
    SQL_LONGVALUE = 16        'LV
    SQL_INTVALUE = 17         'IV
    SQL_STRINGVALUE = 18      'SV
    SQL_NOTEQUAL = 19         'NE
    SQL_EQUAL = 20            'EQ
    SQL_ALL = 21              'AL
    SQL_ORDERBY = 22          'OB
    SQL_INNERJOIN = 23        'IJ
    SQL_ON = 24               'ON
    SQL_LESSTHAN = 25         'LT
    SQL_GREATERTHAN = 26      'GT
    SQL_LIKE = 27             'LK
    SQL_DOUBLEVALUE = 28      'DV
    SQL_INTO = 29             'IO
    SQL_VALUES = 30           'VS
    SQL_ISNULL = 31           'IS
    SQL_UPPER = 32

  End Enum


  ''' <summary>
  ''' This procedure initializes the developer for building the SQL string.
  ''' </summary>
  ''' 
  Public Sub InitSQLString()

    ' Call this before each new statement; without it the elements of the previous statement stay
    ' in the list and are emitted again.
    m_lNumberOFFields = 0
    ReDim m_stSQLFields(0)

  End Sub

  ''' <summary>
  ''' This procedure adds an element to the SQL string to be built.
  ''' </summary>
  ''' <param name="lFieldType">field type to be added to the SQL string</param>
  ''' <param name="varValue">value to be added if the type is a value type.</param>
  ''' 
  Public Sub AddField(ByVal lFieldType As SQLBULDER_ELEMENTS, Optional ByVal varValue As Object = "")

    ' The upper bound equals the current count, so the array grows by one slot and the new entry
    ' lands at index m_lNumberOFFields.
    ReDim Preserve m_stSQLFields(m_lNumberOFFields)

    m_stSQLFields(m_lNumberOFFields).lFieldType = lFieldType
    m_stSQLFields(m_lNumberOFFields).varValue = varValue
    m_lNumberOFFields = m_lNumberOFFields + 1

  End Sub

  ''' <summary>
  ''' This procedure will build the SQL string based on all the field information prepopulated.
  ''' </summary>
  ''' <returns>built SQL string</returns>
  '''
  Public Function BuildSQLString() As String

    ' Elements are joined in the order added, with no separator beyond the spaces inside the
    ' constants. Example: SELECT, ALL, FROM, STRINGVALUE "T", WHERE, STRINGVALUE "A", EQUAL,
    ' QUOTE, STRINGVALUE "x", QUOTE gives "SELECT * FROM T WHERE A='x'".
    Dim lCounter As Integer
    Dim strSQLString As String
    Dim bInQuotes As Boolean

    strSQLString = ""
    ' Starts outside a literal and each SQL_QUOTE flips it, so quotes must be added in pairs or
    ' every later string value is handled the wrong way.
    bInQuotes = False

    For lCounter = 0 To m_lNumberOFFields - 1

      ' There is no Case Else, so an element value outside the enumeration adds nothing.
      Select Case m_stSQLFields(lCounter).lFieldType
        Case SQLBULDER_ELEMENTS.SQL_SELECT
          strSQLString = strSQLString & SQL_STR_SELECT
        Case SQLBULDER_ELEMENTS.SQL_UPDATE
          strSQLString = strSQLString & SQL_STR_UPDATE
        Case SQLBULDER_ELEMENTS.SQL_DELETE
          strSQLString = strSQLString & SQL_STR_DELETE
        Case SQLBULDER_ELEMENTS.SQL_INSERT
          strSQLString = strSQLString & SQL_STR_INSERT
        Case SQLBULDER_ELEMENTS.SQL_FROM
          strSQLString = strSQLString & SQL_STR_FROM
        Case SQLBULDER_ELEMENTS.SQL_WHERE
          strSQLString = strSQLString & SQL_STR_WHERE
        Case SQLBULDER_ELEMENTS.SQL_COUNT
          strSQLString = strSQLString & SQL_STR_COUNT
        Case SQLBULDER_ELEMENTS.SQL_MAX
          strSQLString = strSQLString & SQL_STR_MAX
        Case SQLBULDER_ELEMENTS.SQL_SPACE
          strSQLString = strSQLString & SQL_STR_SPACE
        Case SQLBULDER_ELEMENTS.SQL_QUOTE
          strSQLString = strSQLString & SQL_STR_QUOTE
          bInQuotes = Not bInQuotes
        Case SQLBULDER_ELEMENTS.SQL_COMMA
          strSQLString = strSQLString & SQL_STR_COMMA
        Case SQLBULDER_ELEMENTS.SQL_AND
          strSQLString = strSQLString & SQL_STR_AND
        Case SQLBULDER_ELEMENTS.SQL_OR
          strSQLString = strSQLString & SQL_STR_OR
        Case SQLBULDER_ELEMENTS.SQL_OPENBRACKET
          strSQLString = strSQLString & SQL_STR_OPENBRACKET
        Case SQLBULDER_ELEMENTS.SQL_CLOSEBRACKET
          strSQLString = strSQLString & SQL_STR_CLOSEBRACKET
        Case SQLBULDER_ELEMENTS.SQL_LONGVALUE
          ' CInt converts to a 32-bit integer and CShort below to a 16-bit one; a value out of
          ' range throws OverflowException, and a fractional value is rounded to even, so 2.5
          ' gives "2".
          strSQLString = strSQLString & CStr(CInt(m_stSQLFields(lCounter).varValue))
        Case SQLBULDER_ELEMENTS.SQL_INTVALUE
          strSQLString = strSQLString & CStr(CShort(m_stSQLFields(lCounter).varValue))
        Case SQLBULDER_ELEMENTS.SQL_STRINGVALUE
          ' Example: O'Brien between two SQL_QUOTE elements becomes 'O''Brien'. Inside quotes the
          ' value must not be Nothing, because Replace is called on it.
          If bInQuotes Then
            'Values inside a quoted literal have their embedded quotes doubled.
            strSQLString = strSQLString & CStr(m_stSQLFields(lCounter).varValue).Replace(SQL_STR_QUOTE, SQL_STR_QUOTE & SQL_STR_QUOTE)
          Else
            ' Outside quotes the text goes in unchanged, which is what identifiers such as table
            ' and column names need; a Nothing value adds nothing.
            strSQLString = strSQLString & CStr(m_stSQLFields(lCounter).varValue)
          End If
        Case SQLBULDER_ELEMENTS.SQL_DOUBLEVALUE
          strSQLString = strSQLString & CDbl(m_stSQLFields(lCounter).varValue).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Case SQLBULDER_ELEMENTS.SQL_NOTEQUAL
          strSQLString = strSQLString & SQL_STR_NOTEQUAL
        Case SQLBULDER_ELEMENTS.SQL_DOT
          strSQLString = strSQLString & SQL_STR_DOT
        Case SQLBULDER_ELEMENTS.SQL_EQUAL
          strSQLString = strSQLString & SQL_STR_EQUAL
        Case SQLBULDER_ELEMENTS.SQL_ALL
          strSQLString = strSQLString & SQL_STR_ALL
        Case SQLBULDER_ELEMENTS.SQL_ORDERBY
          strSQLString = strSQLString & SQL_STR_ORDERBY
        Case SQLBULDER_ELEMENTS.SQL_INNERJOIN
          strSQLString = strSQLString & SQL_STR_INNERJOIN
        Case SQLBULDER_ELEMENTS.SQL_ON
          strSQLString = strSQLString & SQL_STR_ON
        Case SQLBULDER_ELEMENTS.SQL_LESSTHAN
          strSQLString = strSQLString & SQL_STR_LESSTHAN
        Case SQLBULDER_ELEMENTS.SQL_GREATERTHAN
          strSQLString = strSQLString & SQL_STR_GREATERTHAN
        Case SQLBULDER_ELEMENTS.SQL_LIKE
          strSQLString = strSQLString & SQL_STR_LIKE
        Case SQLBULDER_ELEMENTS.SQL_INTO
          strSQLString = strSQLString & SQL_STR_INTO
        Case SQLBULDER_ELEMENTS.SQL_VALUES
          strSQLString = strSQLString & SQL_STR_VALUES
        Case SQLBULDER_ELEMENTS.SQL_ISNULL
          strSQLString = strSQLString & SQL_STR_ISNULL
        Case SQLBULDER_ELEMENTS.SQL_UPPER
          strSQLString = strSQLString & SQL_STR_UPPER
      End Select

    Next lCounter

    ' With no elements added, the result is an empty string.
    Return strSQLString

  End Function


End Class
