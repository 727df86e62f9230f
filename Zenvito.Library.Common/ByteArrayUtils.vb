''' <summary>
''' Joins up to three byte arrays into one, and copies an inclusive index range out of a byte array.
''' Both methods report bad input through ApplicationLog instead of throwing. When they cannot
''' produce a result they return an empty array, declared with upper bound -1.
''' </summary>
Public Class ByteArrayUtils

#Region "Methods"

    ''' <summary>
    '''     Concatenates bytes from multiple byte arrays into 
    '''     one array.
    ''' </summary>
    ''' <param name="array1">first byte array.</param>
    ''' <param name="array2">second byte array.</param>
    ''' <param name="array3">third byte array.</param>
    ''' <returns>concatenated byte array.</returns>
    ''' <remarks></remarks>
    Public Shared Function Concatenate( _
                         ByVal array1() As Byte, _
                         ByVal array2() As Byte, _
                         Optional ByVal array3() As Byte = Nothing) As Byte()

        Dim arrayCount As Integer = 0
        Dim arrayPosition As Integer = 0
        Dim concatenatedArray(-1) As Byte
        Try

            ' ---- get array length
            If (array1 IsNot Nothing) Then arrayCount = arrayCount + array1.Length
            If (array2 IsNot Nothing) Then arrayCount = arrayCount + array2.Length
            If (array3 IsNot Nothing) Then arrayCount = arrayCount + array3.Length

            ' The size comes from the non-null inputs only, so Nothing arguments count as zero
            ' bytes. If every input is Nothing or empty, the bound is -1 and the result is an
            ' empty array.
            ReDim concatenatedArray(0 To arrayCount - 1)

            ' ---- copy the arrays
            If (array1 IsNot Nothing) Then
                array1.CopyTo(concatenatedArray, 0)
                arrayPosition = array1.Length
            End If

            ' arrayPosition marks where the next array starts. A Nothing array2 leaves it at the
            ' end of array1, so {1,2}, Nothing, {3} gives {1,2,3}, with array3 copied at index 2.
            If (array2 IsNot Nothing) Then
                array2.CopyTo(concatenatedArray, arrayPosition)
                arrayPosition = arrayPosition + array2.Length
            End If

            If (array3 IsNot Nothing) Then array3.CopyTo(concatenatedArray, arrayPosition)

        Catch oException As Exception
            ' A failure while copying is logged, and the array as filled so far is returned
            ' instead of the exception being passed on.
            ApplicationLog.LogException(oException, _
                  0, New ErrorInfo, -1)
        End Try

        Return concatenatedArray
    End Function

    ''' <summary>
    '''     Extracts sub-array from a byte array.
    ''' </summary>
    ''' <param name="inputArray">array from which bytes are extracted.</param>
    ''' <param name="startPosition">start positon to extract.</param>
    ''' <param name="endPosition">end positon for extraction.</param>
    ''' <returns>extracted byte array.</returns>
    ''' <remarks></remarks>
    Public Shared Function Extract(ByVal inputArray() As Byte, _
                                   ByVal startPosition As Integer, _
                                   ByVal endPosition As Integer) As Byte()

        Dim extractedArray(-1) As Byte
        Dim i As Integer = 0
        Dim j As Integer = 0

        If (inputArray Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Null value(s) passed", 0, New ErrorInfo, -1)
            Return extractedArray
        End If

        If (inputArray.Length = 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Input array is empty", 0, New ErrorInfo, -1)
            Return extractedArray
        End If

        ' Equal positions pass this check and give a one-byte result; only a start beyond the end
        ' is rejected.
        If (startPosition > endPosition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "StartPosition cannot be greater than or equal to EndPostion", _
                               0, New ErrorInfo, -1)
            Return extractedArray
        End If

        ' endPosition is an index, so it must be at most Length - 1.
        If (inputArray.Length <= endPosition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "End Position is greater than input array length", _
                               0, New ErrorInfo, -1)
            Return extractedArray
        End If

        Try

            ' Both ends are inclusive: start 2 and end 4 on a 6-byte array give 4 - 2 + 1 = 3
            ' bytes, copied from indexes 2, 3 and 4 into 0, 1 and 2.
            ReDim extractedArray(0 To endPosition - startPosition)
            For i = startPosition To endPosition
                extractedArray(j) = inputArray(i)
                j = j + 1
            Next

        Catch oException As Exception
            ApplicationLog.LogException(oException, _
                                        0, _
                                        New ErrorInfo, -1)
        End Try

        Return extractedArray
    End Function

#End Region

End Class
