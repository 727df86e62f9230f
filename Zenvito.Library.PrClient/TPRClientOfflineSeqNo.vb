Option Explicit On
Option Strict Off

Imports Zenvito.Library.Common
Imports System.Xml

''' <summary>
''' Keeps offline sequence numbers in OfflineSeqNo.xml. Each call reads the file afresh, and any
''' error is swallowed.
''' </summary>
Friend Class TPRClientOfflineSeqNo
    ' Declarations
    Private Const FILENAME_SEQNO As String = "OfflineSeqNo.xml"

    ''' <summary>
    ''' Brings the stored values into range and writes them back. Start and current go to
    ''' 1..9999999, max to at least both and at most 9999999, and current is kept within start..max.
    ''' Example: Start 0, Current 12000000, Max 0 gives 1, 1, 9999999. Start 10, Current 5, Max 100
    ''' gives Current 10.
    ''' </summary>
    Public Sub InitialiseOfflineSeqNoSettings(ByVal strConfigFileLoc As String)
        Dim serialiser As New System.Xml.Serialization.XmlSerializer(GetType(TOfflineSeqNo))
        Dim reader As System.IO.TextReader
        Dim writer As System.IO.TextWriter
        Dim logSettings As New TOfflineSeqNo

        Try

            ' The folder is joined straight to the file name, so strConfigFileLoc needs its own
            ' trailing separator.
            reader = System.IO.File.OpenText(strConfigFileLoc & FILENAME_SEQNO)
            logSettings = CType(serialiser.Deserialize(reader), TOfflineSeqNo)
            reader.Close()

            If (logSettings.StartSeqNo <= 0 Or logSettings.StartSeqNo > 9999999) Then logSettings.StartSeqNo = 1
            If (logSettings.CurrentSeqNo <= 0 Or logSettings.CurrentSeqNo > 9999999) Then logSettings.CurrentSeqNo = 1
            If (logSettings.MaxSeqNo < logSettings.StartSeqNo Or logSettings.MaxSeqNo < logSettings.CurrentSeqNo Or logSettings.MaxSeqNo > 9999999) Then logSettings.MaxSeqNo = 9999999
            If (logSettings.CurrentSeqNo < logSettings.StartSeqNo) Or (logSettings.CurrentSeqNo > logSettings.MaxSeqNo) Then logSettings.CurrentSeqNo = logSettings.StartSeqNo

            writer = System.IO.File.CreateText(strConfigFileLoc & FILENAME_SEQNO)
            serialiser.Serialize(writer, logSettings)
            reader.Close()
            writer.Close()
            serialiser = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 when the file cannot be read, because no value is assigned on that path.
    ''' </summary>
    Public Function GetOfflineSequenceNumber(ByVal strConfigFileLoc As String) As Long
        Dim serialiser As New System.Xml.Serialization.XmlSerializer(GetType(TOfflineSeqNo))

        Try
            Using reader As System.IO.TextReader = System.IO.File.OpenText(strConfigFileLoc & FILENAME_SEQNO)
                Dim logSettings As TOfflineSeqNo = CType(serialiser.Deserialize(reader), TOfflineSeqNo)
                GetOfflineSequenceNumber = logSettings.CurrentSeqNo
            End Using
            serialiser = Nothing

        Catch ex As Exception

        End Try

    End Function

    Public Sub IncrementOfflineSequenceNumber(ByVal strConfigFileLoc As String)
        Dim serialiser As New System.Xml.Serialization.XmlSerializer(GetType(TOfflineSeqNo))
        Dim reader As System.IO.TextReader
        Dim writer As System.IO.TextWriter
        Dim logSettings As New TOfflineSeqNo

        Try
            reader = System.IO.File.OpenText(strConfigFileLoc & FILENAME_SEQNO)
            Try
                logSettings = CType(serialiser.Deserialize(reader), TOfflineSeqNo)
            Finally
                reader.Close()
            End Try

            ' Wraps back to StartSeqNo past MaxSeqNo. Example: Start 1, Max 9999999, Current
            ' 9999999 gives 1.
            If (logSettings.CurrentSeqNo + 1) > logSettings.MaxSeqNo Then
                logSettings.CurrentSeqNo = logSettings.StartSeqNo
            Else
                logSettings.CurrentSeqNo = (logSettings.CurrentSeqNo + 1)
            End If

            writer = System.IO.File.CreateText(strConfigFileLoc & FILENAME_SEQNO)
            serialiser.Serialize(writer, logSettings)
            writer.Close()
            serialiser = Nothing

        Catch ex As Exception

        End Try

    End Sub

End Class
