Class TIniFileReadWrite
    Private m_strErrorMessage As String
    Private m_lFileHandle As Long
    Private m_oFile As Zenvito.Library.Common.FileSystem


    ' The return values of this class: OK is the 0 that FileSystem returns on success.
    Enum TransType
        OK = 0
        OK_WITH_WARNING = 1
    End Enum

    Enum RECORDTYPE
        INIFILE_RECTYPE_SECTION
        INIFILE_RECTYPE_COMMENT
        INIFILE_RECTYPE_BLANKLINE
        INIFILE_RECTYPE_FIELD
        INIFILE_RECTYPE_EOF
        INIFILE_RECTYPE_ERROR
    End Enum

    Sub New()
        'Initialise variables
        m_strErrorMessage = ""
    End Sub

    ''' <summary>
    ''' Returns OK only once the file opens; otherwise OK_WITH_WARNING, with the reason left in
    ''' strErrorMessage.
    ''' </summary>
    Function InitialiseFile(ByVal strLocation As String, ByVal strFileName As String, ByVal bReadOnly As Boolean) As Long

        'Set default return value
        InitialiseFile = TransType.OK_WITH_WARNING

        Try

            Dim lReturnValue As Long = TransType.OK

            'Create a file-system object
            m_oFile = New Zenvito.Library.Common.FileSystem

            'Open the file in read-only or read-write depending on passed flag
            'and check that it worked
            If strLocation.Substring(strLocation.Length() - 1) <> "\" Then
                strLocation += "\"
            End If

            m_lFileHandle = m_oFile.OpenFile(strLocation & strFileName, IIf(bReadOnly, Zenvito.Library.Common.FileSystem.OpenFileMode.OPEN_READ_ONLY, Zenvito.Library.Common.FileSystem.OpenFileMode.OPEN_READ_WRITE))
            If m_lFileHandle <= 0 Then
                m_strErrorMessage = "Failed opening file [" & strLocation & strFileName & "] - " & m_oFile.ErrorInformation.ErrorMessage
                Exit Function
            End If

            'Set return value to indicate success
            lReturnValue = TransType.OK

            'Specify success or failure to calling function
            InitialiseFile = lReturnValue

        Catch ex As Exception
            m_strErrorMessage = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Any exception is swallowed, so this can be called even when InitialiseFile failed or was
    ''' never called.
    ''' </summary>
    Sub CloseFile()

        Try
            m_oFile.CloseFile(CInt(m_lFileHandle))
        Catch ex As Exception
        End Try
    End Sub


    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Only the out parameters that match the record type are set. strSection keeps its last value
    ''' across field lines, so the caller can track the current section.
    ''' </summary>
    Function ReadRecord(ByRef strSection As [String], ByRef strFieldName As [String], ByRef strFieldValue As [String]) As RECORDTYPE


        Try

            'Set default return value
            ReadRecord = RECORDTYPE.INIFILE_RECTYPE_ERROR

            'Check for end of file
            If m_oFile.IsEndOfFile(CInt(m_lFileHandle)) = True Then
                ReadRecord = RECORDTYPE.INIFILE_RECTYPE_EOF
                Exit Function
            End If


            'Read the record from the file
            Dim strRecord As [String] = ""

            If m_oFile.ReadLineFromFile(CInt(m_lFileHandle), strRecord) <> TransType.OK Then
                m_strErrorMessage = m_oFile.ErrorInformation.ErrorMessage
                Exit Function
            End If


            'Trim the record
            strRecord = strRecord.Trim()


            'Check which type of record we have
            If strRecord = "" Then
                'Record is blank
                ReadRecord = RECORDTYPE.INIFILE_RECTYPE_BLANKLINE

            ElseIf strRecord(0) = ";" Then
                'Record is a comment
                ReadRecord = RECORDTYPE.INIFILE_RECTYPE_COMMENT

            ElseIf strRecord(0) = "[" And strRecord(strRecord.Length() - 1) = "]" Then
                'Record is a section heading
                strSection = strRecord.Substring(1, strRecord.Length() - 2)
                ReadRecord = RECORDTYPE.INIFILE_RECTYPE_SECTION

            ElseIf strRecord.Contains("=") Then
                'Record is a field definition
                Dim lEqualsPosition As Long = strRecord.IndexOf("=")

                'Check the position of the equals
                If lEqualsPosition > 0 Then
                    'Equals is not the first character on the line
                    strFieldName = strRecord.Substring(0, lEqualsPosition)
                    strFieldValue = strRecord.Substring(lEqualsPosition + 1)
                    ReadRecord = RECORDTYPE.INIFILE_RECTYPE_FIELD
                Else
                    'Equals is the first char, indicated an missing field name, which is an error
                    ReadRecord = RECORDTYPE.INIFILE_RECTYPE_ERROR
                End If
            Else
                'Unrecognised record type
                ReadRecord = RECORDTYPE.INIFILE_RECTYPE_ERROR

            End If


        Catch ex As Exception
            m_strErrorMessage = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns OK_WITH_WARNING when the write fails, with the reason in strErrorMessage.
    ''' </summary>
    Function WriteRecord(ByVal strRecord As [String]) As Long


        Try

            'Set default return value
            WriteRecord = TransType.OK_WITH_WARNING

            'Write the record to the file
            If m_oFile.WriteLineToFile(CInt(m_lFileHandle), strRecord) <> TransType.OK Then
                m_strErrorMessage = m_oFile.ErrorInformation.ErrorMessage
                Exit Function
            End If

            'Set return value to indicate success
            WriteRecord = TransType.OK


        Catch ex As Exception
            m_strErrorMessage = ex.Message
        End Try
    End Function

End Class
