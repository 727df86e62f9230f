''' <summary>
''' Maps numbered configuration sections to bracketed header strings and to per-section field
''' counts, each through a Select Case over the section enumeration. Any value without its own case,
''' including UNKNOWN_SECTION or a number outside 1 to 10, yields the unknown header and 0 fields.
''' Adding a section therefore needs an enumeration member, a name constant and a case in both
''' functions. SearchTable numbers seventeen table kinds from 1 upward, plus NONE, in the same order
''' as PayRouterDatabaseTables' name array, which starts at position 0 instead.
''' </summary>
Public Module SectionManager
    Public Enum section
        GENERAL_SECTION = 1
        CARDRANGE_SECTION = 2
        LIMITS_SECTION = 3
        CURRENCY_SECTION = 4
        ACQUIRER_SECTION = 5
        EXTRAFIELDS_SECTION = 6
        SCHEMERULES_SECTION = 7
        CARDTYPE_SECTION = 8
        EMVAIDS_SECTION = 9
        UNKNOWN_SECTION = 10
    End Enum

    Public Const GENERAL_SECTION_NAME As String = "[GENERAL]"
    Public Const CARDRANGE_SECTION_NAME As String = "[CARDRANGE]"
    Public Const LIMITS_SECTION_NAME As String = "[LIMITS]"
    Public Const CURRENCY_SECTION_NAME As String = "[CURRENCY]"
    Public Const ACQUIRER_SECTION_NAME As String = "[ACQUIRER]"
    Public Const EXTRAFIELDS_SECTION_NAME As String = "[EXTRAFIELDS]"
    Public Const SCHEMERULES_SECTION_NAME As String = "[SCHEMERULES]"
    Public Const CARDTYPE_SECTION_NAME As String = "[CARDTYPE]"
    Public Const EMVAIDS_SECTION_NAME As String = "[EMVAIDS]"
    Public Const UNKNOWN_SECTION_NAME As String = "[UNKNOWN - error has occurred]"

    Public Function sectionName(ByVal sectionNumber As section) As String
        Dim returnName As String
        Select Case sectionNumber
            Case section.GENERAL_SECTION
                returnName = GENERAL_SECTION_NAME
            Case section.CARDRANGE_SECTION
                returnName = CARDRANGE_SECTION_NAME
            Case section.LIMITS_SECTION
                returnName = LIMITS_SECTION_NAME
            Case section.CURRENCY_SECTION
                returnName = CURRENCY_SECTION_NAME
            Case section.ACQUIRER_SECTION
                returnName = ACQUIRER_SECTION_NAME
            Case section.EXTRAFIELDS_SECTION
                returnName = EXTRAFIELDS_SECTION_NAME
            Case section.SCHEMERULES_SECTION
                returnName = SCHEMERULES_SECTION_NAME
            Case section.CARDTYPE_SECTION
                returnName = CARDTYPE_SECTION_NAME
            Case section.EMVAIDS_SECTION
                returnName = EMVAIDS_SECTION_NAME

            Case Else
                returnName = UNKNOWN_SECTION_NAME
        End Select
        Return returnName
    End Function

    Public Function numSectionFields(ByVal sectionNumber As section) As Integer
        Dim returnNumber As Integer
        Select Case sectionNumber
            Case section.GENERAL_SECTION
                returnNumber = 1
            Case section.CARDRANGE_SECTION
                returnNumber = 7
            Case section.LIMITS_SECTION
                returnNumber = 10
            Case section.CURRENCY_SECTION
                returnNumber = 3
            Case section.ACQUIRER_SECTION
                returnNumber = 7
            Case section.EXTRAFIELDS_SECTION
                returnNumber = 4
            Case section.SCHEMERULES_SECTION
                returnNumber = 6
            Case section.CARDTYPE_SECTION
                returnNumber = 6
            Case section.EMVAIDS_SECTION
                returnNumber = 3
            Case Else
                returnNumber = 0
        End Select
        Return returnNumber
    End Function

    Public Enum SearchTable
        RECEIPTFIELD = 1
        CARDRANGES = 2
        CARDCLASSES = 3
        CARDSCHEMES = 4
        LIMITS = 5
        CURRENCIES = 6
        ACQUIRERIDS = 7
        HOSTPROFILES = 8
        TERMINALS = 9
        AUTHHOSTS = 10
        ACQUIRERS = 11
        TERMINALSMANAGEDPERDEV = 12
        EXTRAFIELDS = 13
        SCHEMERULES = 14
        CARDTYPES = 15
        CHECKS = 16
        EMVAIDS = 17
        NONE = 18
    End Enum
End Module
