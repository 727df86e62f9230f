' Keeps a rolling client batch number in an XML file named ClientBatchNumber.xml, serialized from
' a ClientBatchNumber object that holds start, current and maximum values. GetClientBatchNumber
' reads the current value and creates the file at 1 with a maximum of 60000 when it is missing.
' IncrementClientBatchNumber advances the value by one and wraps to the start value past the
' maximum. Both build the path by appending the file name directly to the location passed in, so
' that location must end with a directory separator.
Imports Zenvito.Library.Common
Imports System.Xml.Serialization
Imports System.IO

Public Class PRClientBatchNumber
    Const FILENAME_CLIENTBATCH As String = "ClientBatchNumber.xml"

    ''' <summary>
    ''' Returns 0 when any step throws, because the exception is swallowed before the result is
    ''' assigned.
    ''' </summary>
    Public Function GetClientBatchNumber(ByVal configFile As String) As Long
        Dim xs As XmlSerializer
        xs = New XmlSerializer(GetType(ClientBatchNumber))

        Try
            Dim tr As TextReader
            Dim tw As TextWriter
            Dim cbn As ClientBatchNumber

            Dim oFs As New FileSystem()

            If oFs.DoesFileExist(configFile + FILENAME_CLIENTBATCH) = False Then
                cbn = New ClientBatchNumber
                cbn.StartBatchNo = 1
                cbn.CurrentBatchNo = 1
                cbn.MaxBatchNo = 60000

                tw = File.CreateText(configFile + FILENAME_CLIENTBATCH)
                xs.Serialize(tw, cbn)
                tw.Close()
                GetClientBatchNumber = cbn.CurrentBatchNo
            Else

                tr = File.OpenText(configFile + FILENAME_CLIENTBATCH)
                Using tr
                    cbn = xs.Deserialize(tr)
                    GetClientBatchNumber = cbn.CurrentBatchNo
                End Using
            End If

            cbn = Nothing
            xs = Nothing

        Catch ex As Exception
            'Ignore Error

        End Try
    End Function

    Public Sub IncrementClientBatchNumber(ByVal configFile As String)
        Dim xs As XmlSerializer
        xs = New XmlSerializer(GetType(ClientBatchNumber))

        Dim tr As TextReader
        Dim tw As TextWriter
        Dim cbn As New ClientBatchNumber
        Dim oFs As New FileSystem()
        Try

            ' A missing file is left missing, so nothing is incremented until GetClientBatchNumber
            ' creates the file.
            If oFs.DoesFileExist(configFile + FILENAME_CLIENTBATCH) = True Then
                tr = File.OpenText(configFile + FILENAME_CLIENTBATCH)
                Using tr
                    cbn = xs.Deserialize(tr)
                End Using
                ' Wraps instead of exceeding the maximum: with a start of 1 and a maximum of
                ' 60000, a current value of 60000 becomes 1 and 59999 becomes 60000.
                If cbn.CurrentBatchNo + 1 > cbn.MaxBatchNo Then
                    cbn.CurrentBatchNo = cbn.StartBatchNo
                Else
                    cbn.CurrentBatchNo = cbn.CurrentBatchNo + 1
                End If

                tw = File.CreateText(configFile + FILENAME_CLIENTBATCH)
                Using tw
                    xs.Serialize(tw, cbn)
                End Using
                xs = Nothing
            End If
        Catch ex As Exception
            'Ignore Error
        End Try
    End Sub
End Class
