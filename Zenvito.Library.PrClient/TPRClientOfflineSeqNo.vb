' Keeps a wrapping offline sequence number in OfflineSeqNo.xml, in the folder given by
' strConfigFileLoc. The folder is prefixed as given, with no separator added, so it needs a
' trailing one. InitialiseOfflineSeqNoSettings repairs out-of-range values.
' GetOfflineSequenceNumber reads the current number without changing it, and
' IncrementOfflineSequenceNumber advances it. Each call reads and, where it changes values,
' rewrites the file itself, and swallows any exception, such as one from a missing file.
Option Explicit On
Option Strict Off

Imports Zenvito.Library.Common
Imports System.Xml

Friend Class TPRClientOfflineSeqNo
    ' Declarations
    Private Const FILENAME_SEQNO As String = "OfflineSeqNo.xml"

    Public Sub InitialiseOfflineSeqNoSettings(ByVal strConfigFileLoc As String)
        Dim serialiser As New System.Xml.Serialization.XmlSerializer(GetType(TOfflineSeqNo))
        Dim reader As System.IO.TextReader
        Dim writer As System.IO.TextWriter
        Dim seqNoSettings As New TOfflineSeqNo

        Try

            reader = System.IO.File.OpenText(strConfigFileLoc & FILENAME_SEQNO)
            seqNoSettings = CType(serialiser.Deserialize(reader), TOfflineSeqNo)
            reader.Close()

            ' Clamps the values into 1..9999999. Start and Current fall back to 1. Max becomes
            ' 9999999 if it is below either of them or above that cap. Then a Current outside
            ' Start..Max resets to Start. For example, Start 0, Current 5, Max 3 becomes Start 1,
            ' Current 5, Max 9999999.
            If (seqNoSettings.StartSeqNo <= 0 Or seqNoSettings.StartSeqNo > 9999999) Then seqNoSettings.StartSeqNo = 1
            If (seqNoSettings.CurrentSeqNo <= 0 Or seqNoSettings.CurrentSeqNo > 9999999) Then seqNoSettings.CurrentSeqNo = 1
            If (seqNoSettings.MaxSeqNo < seqNoSettings.StartSeqNo Or seqNoSettings.MaxSeqNo < seqNoSettings.CurrentSeqNo Or seqNoSettings.MaxSeqNo > 9999999) Then seqNoSettings.MaxSeqNo = 9999999
            If (seqNoSettings.CurrentSeqNo < seqNoSettings.StartSeqNo) Or (seqNoSettings.CurrentSeqNo > seqNoSettings.MaxSeqNo) Then seqNoSettings.CurrentSeqNo = seqNoSettings.StartSeqNo

            writer = System.IO.File.CreateText(strConfigFileLoc & FILENAME_SEQNO)
            serialiser.Serialize(writer, seqNoSettings)
            reader.Close()
            writer.Close()
            serialiser = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns 0, the default for Long, when the file cannot be read or parsed.
    ''' </summary>
    Public Function GetOfflineSequenceNumber(ByVal strConfigFileLoc As String) As Long
        Dim serialiser As New System.Xml.Serialization.XmlSerializer(GetType(TOfflineSeqNo))

        Try
            Using reader As System.IO.TextReader = System.IO.File.OpenText(strConfigFileLoc & FILENAME_SEQNO)
                Dim seqNoSettings As TOfflineSeqNo = CType(serialiser.Deserialize(reader), TOfflineSeqNo)
                GetOfflineSequenceNumber = seqNoSettings.CurrentSeqNo
            End Using
            serialiser = Nothing

        Catch ex As Exception

        End Try

    End Function

    Public Sub IncrementOfflineSequenceNumber(ByVal strConfigFileLoc As String)
        Dim serialiser As New System.Xml.Serialization.XmlSerializer(GetType(TOfflineSeqNo))
        Dim reader As System.IO.TextReader
        Dim writer As System.IO.TextWriter
        Dim seqNoSettings As New TOfflineSeqNo

        Try
            reader = System.IO.File.OpenText(strConfigFileLoc & FILENAME_SEQNO)
            Try
                seqNoSettings = CType(serialiser.Deserialize(reader), TOfflineSeqNo)
            Finally
                ' Closes the file before it is recreated for writing, even when deserialising
                ' throws.
                reader.Close()
            End Try

            ' Wraps to StartSeqNo after MaxSeqNo: with Start 1 and Max 9999999, a Current of
            ' 9999999 becomes 1.
            If (seqNoSettings.CurrentSeqNo + 1) > seqNoSettings.MaxSeqNo Then
                seqNoSettings.CurrentSeqNo = seqNoSettings.StartSeqNo
            Else
                seqNoSettings.CurrentSeqNo = (seqNoSettings.CurrentSeqNo + 1)
            End If

            writer = System.IO.File.CreateText(strConfigFileLoc & FILENAME_SEQNO)
            serialiser.Serialize(writer, seqNoSettings)
            writer.Close()
            serialiser = Nothing

        Catch ex As Exception

        End Try

    End Sub

End Class
