Imports System.IO
Imports Ionic.Zlib

' Class to support compressing and decompressing the receipt string
' for the TaxFreeReceiptCreator
Public Class TaxfreeReceiptCompression

    ' This is the decompressed receipt string
    Private _decompressedReceipt As String = ""

    ' Method to decompress the receiptString. This method can be used
    ' to check the decompressedReceiptString property or if the
    ' convertFromBase64Only parameter is passed as true the method
    ' checks that a valid uncompressed receipt has been passed to it
    Public Function DecompressReceipt(ByVal receiptString As String, Optional convertFromBase64Only As Boolean = False) As Integer
        ' Returns 0 on success and 1 on failure.
        Dim retVal As Integer = 1

        ' Get the byte array of the string 
        Dim receiptBytes As Byte() = Nothing
        Dim receiptBytesOut As Byte() = New Byte(10000) {}
        Dim decompressedOK As Boolean = False

        Try
            ' Cleared first so that a failed decompression leaves "" rather than the previous
            ' receipt.
            _decompressedReceipt = ""
            receiptBytes = Convert.FromBase64String(receiptString)
            If Not convertFromBase64Only Then
                ' Decompress the string
                If DeCompressBytes(receiptString, receiptBytesOut) = 0 Then
                    decompressedOK = True
                End If
            Else
                ' The string has already been decompressed
                decompressedOK = True
                receiptBytesOut = receiptBytes
            End If

            If decompressedOK Then
                ' Put the decompressed data into a string
                For Each x As Byte In receiptBytesOut
                    _decompressedReceipt += ChrW(x)
                Next
                retVal = 0
            End If
        Catch ex As Exception
        End Try

        Return retVal
    End Function

    ' Function to decompress the stringToDecompress
    ' decompressedBytes is an array of Bytes which is modified within
    ' the method to contain the decompressed data
    Private Function DeCompressBytes(ByVal stringToDecompress As String, ByRef decompressedBytes As Byte()) As Integer
        Dim RetVal As Integer = 1

        Try
            Dim sourceBuffer As Byte() = Convert.FromBase64String(stringToDecompress)
            ' Output is capped at this buffer. Reads repeat until the stream ends or 12001 bytes
            ' are filled, and the array is trimmed to the count read.
            Dim DestinationBuffer As Byte() = New Byte(12000) {}
            Dim totalRead As Integer = 0
            Dim bytesRead As Integer

            ' Decompress the data
            Using memorySource As MemoryStream = New MemoryStream(sourceBuffer)
                memorySource.Position = 0
                ' ZlibStream expects zlib-wrapped data with its two-byte header, not raw deflate
                ' or gzip.
                Using decompressionStream As Stream = New ZlibStream(memorySource, CompressionMode.Decompress)
                    Do
                        bytesRead = decompressionStream.Read(DestinationBuffer, totalRead, DestinationBuffer.Length - totalRead)
                        totalRead += bytesRead
                    Loop While bytesRead > 0 AndAlso totalRead < DestinationBuffer.Length
                End Using
            End Using

            ' decompressedBytes is replaced only on success. On failure the caller's array is left as it
            ' was.
            Array.Resize(DestinationBuffer, totalRead)
            decompressedBytes = DestinationBuffer
            RetVal = 0

        Catch ex As Exception
            RetVal = 1
        End Try
        Return RetVal
    End Function

    ' Property to return the decompressed receipt string
    Public ReadOnly Property DecompressedReceiptString() As String
        Get
            Return _decompressedReceipt
        End Get
    End Property

End Class
