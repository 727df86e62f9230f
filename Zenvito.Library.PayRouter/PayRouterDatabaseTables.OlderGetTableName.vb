'=================================
' PayRouter Database Table Details
'=================================

Partial Public Class PayRouterDatabaseTables
#Region "Table Definitions"
    ''' <summary>
    ''' Holds one table's name; entries in tableAttributes are built once with object initializers
    ''' and are only read afterwards.
    ''' </summary>
    Private Structure tableDef
        Dim tableName As String
    End Structure
#End Region

#Region "Table Attributes"
    ''' <summary>
    ''' Position in this array is the lookup key: GetTableName uses the numeric value of a
    ''' DatabaseTable directly as the index, so entry order must match that enumeration's values,
    ''' with ReceiptField at position 0. Inserting or reordering an entry shifts every later lookup.
    ''' </summary>
    Private Shared tableAttributes() As tableDef = _
        {New tableDef() With {.tableName = "ReceiptField"}, _
         New tableDef() With {.tableName = "CardRanges"}, _
         New tableDef() With {.tableName = "CardClasses"}, _
         New tableDef() With {.tableName = "CardScheme"}, _
         New tableDef() With {.tableName = "Limits"}, _
         New tableDef() With {.tableName = "Currencies"}, _
         New tableDef() With {.tableName = "AcquirerIds"}, _
         New tableDef() With {.tableName = "HostProfiles"}, _
         New tableDef() With {.tableName = "Terminals"}, _
         New tableDef() With {.tableName = "AuthHosts"}, _
         New tableDef() With {.tableName = "Acquirers"}, _
         New tableDef() With {.tableName = "TerminalsManagedPerDevice"}, _
         New tableDef() With {.tableName = "ExtraFields"}, _
         New tableDef() With {.tableName = "SchemeRules"}, _
         New tableDef() With {.tableName = "CardTypes"}, _
         New tableDef() With {.tableName = "Checks"}, _
         New tableDef() With {.tableName = "EMVAIDs"}, _
         New tableDef() With {.tableName = ""}}

    Public Shared Function GetTableName(ByVal tableid As DatabaseTable) As String
        ' There is no range check, so a value outside 0 to 17 raises IndexOutOfRangeException
        ' instead of returning a name.
        Return tableAttributes(tableid).tableName
    End Function
#End Region
End Class 'end PayRouterDatabaseTables class
