' Parses a status message packet, a CSV record whose first field is a message and second a numeric
' code, into read-only properties. BreakOutPacket returns 0 on success or 1 on failure, and leaves
' the failure reason in lErrorCode and strErrorMessage for the caller to read.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Friend Class TPRClientStatusMsgPkt

    Private m_lErrorCode As Integer
    Private m_strErrorMessage As String = ""
    Private m_strStatusMessage As String = ""
    Private m_lStatusCode As Integer

    Private Const FLD_COUNT As Short = 2
    Private Const FLD_ID_MESSAGE As Short = 0
    Private Const FLD_ID_CODE As Short = 1

    Public Function BreakOutPacket(ByVal strPacket As String) As Integer
        'Break out the status message from the supplied packet
        Dim strFields(0) As String
        Dim sFldCnt As Short

        Try
            ' Results are cleared first so that a failed parse never exposes values left over from
            ' an earlier packet.
            m_strStatusMessage = ""
            m_lStatusCode = 0

            'Parse the fields from the payload
            Dim oCSVRecord As New CSVRecord

            oCSVRecord.BreakOutFields(strFields, sFldCnt, strPacket)

            ' Fewer than two fields is rejected, but any extra fields are ignored.
            If sFldCnt < FLD_COUNT Then
                BreakOutPacket = 1
                m_lErrorCode = ERRNO_PRSTATUSMSG_INVALIDNOFIELDS
                m_strErrorMessage = "Invalid number of fields in status message packet"
                Exit Function
            End If

            m_strStatusMessage = strFields(FLD_ID_MESSAGE)
            ' If the code field is not numeric, CInt throws and the Catch returns 1, but the
            ' message field stays set.
            m_lStatusCode = CInt(strFields(FLD_ID_CODE))
            BreakOutPacket = 0
        Catch ex As Exception
            m_strErrorMessage = "TPRClientStatusMsgPkt.BreakOutPacket() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPacket = 1
        End Try

    End Function

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property
    Public ReadOnly Property strStatusMessage() As String
        Get
            strStatusMessage = m_strStatusMessage
        End Get
    End Property
    Public ReadOnly Property lStatusCode() As Integer
        Get
            lStatusCode = m_lStatusCode
        End Get
    End Property

End Class
