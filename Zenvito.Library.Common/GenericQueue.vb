''' <summary>
''' Holds bytes in first-in, first-out order in a non-generic queue of boxed Byte values, so whole
''' arrays can be appended and taken back in chunks of any size. AddToQueue appends every byte of an
''' array or none of them. ReadFromQueue takes bytes from the front, either all-or-nothing or as
''' many as are there, and PeekQueue reads the front byte without removing it. Methods that return a
''' status use 0 for success and 1 for failure, and problems are written to ApplicationLog instead
''' of being thrown.
''' </summary>
Public Class GenericQueue
    Private _queue As System.Collections.Queue
    ''' <summary>
    ''' Caps the number of queued bytes checked in AddToQueue; 5242880 is 5 x 1024 x 1024. The
    ''' constructor argument below only sets the initial capacity and does not change this cap.
    ''' </summary>
    Const MaximumQueueSize As Integer = 5242880 '5Mb maximum queue size

    Public Sub New()
        _queue = New Queue
    End Sub

    ''' <summary>
    ''' A zero or negative size falls back to the cap as the initial capacity; either way the queue
    ''' still grows as items are added.
    ''' </summary>
    Public Sub New(maxQueueSize As Integer)

        If maxQueueSize > 0 Then
            _queue = New Queue(maxQueueSize)
        Else
            _queue = New Queue(MaximumQueueSize)
        End If
    End Sub

    Public Function AddToQueue(ByRef bytes() As Byte) As Integer
        Dim returnValue As Integer = 1
        If _queue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Queue object is nothing", 0, New ErrorInfo(), -1)
        Else
            If bytes Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Else
                ' The whole array is refused, not partly queued, if the new total would reach the
                ' cap: with 5242870 bytes queued, adding 10 gives 5242880, which is refused, and 1
                ' is returned.
                If _queue.Count + bytes.Length >= MaximumQueueSize Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Normal_but_Significant_Condition, "Queue size would be exceeded", 0, Nothing, -1)
                Else
                    Dim i As Integer = 0
                    For i = 0 To bytes.Length - 1
                        _queue.Enqueue(bytes(i))
                    Next
                    returnValue = 0
                End If
            End If
        End If

        Return returnValue
    End Function

    Public Function ReadFromQueue(bytesToRead As Integer) As Byte()
        Dim returnBytes() As Byte = Nothing
        Dim index As Integer = 0

        If _queue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Queue object is nothing", 0, New ErrorInfo(), -1)
        Else
            If bytesToRead <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, TextUtils.Concatenate("Invalid bytes to read value (", CStr(bytesToRead), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Else
                If _queue.Count <= 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Queue is empty", 0, New ErrorInfo(), -1)
                Else
                    ' This overload never returns fewer bytes than asked for: a short queue is
                    ' left untouched and Nothing is returned, so callers must check for Nothing or
                    ' compare with GetCount first.
                    If _queue.Count < bytesToRead Then
                        'Not enough bytes to read
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Normal_but_Significant_Condition, TextUtils.Concatenate("Queue does not contain sufficient bytes for read. Queue size=",
                                                                                        CStr(_queue.Count), ", bytes to read=", CStr(bytesToRead), "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
                    Else
                        ReDim returnBytes(bytesToRead - 1)

                        For index = 0 To bytesToRead - 1
                            ' Dequeue returns Object, so CByte unboxes the stored Byte.
                            returnBytes(index) = CByte(_queue.Dequeue)
                        Next
                    End If
                End If
            End If
        End If

        Return returnBytes
    End Function

    Public Function ReadFromQueue(bytesToRead As Integer, ByRef bytesRead As Integer) As Byte()
        Dim returnBytes() As Byte = Nothing
        Dim index As Integer = 0

        ' bytesRead is reset first so that every early exit reports 0 bytes with a Nothing result,
        ' including an empty queue, which this overload does not log.
        bytesRead = 0
        If _queue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Queue object is nothing", 0, New ErrorInfo(), -1)
        Else
            If bytesToRead <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, TextUtils.Concatenate("Invalid bytes to read value (", CStr(bytesToRead), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Else
                If _queue.Count > 0 Then
                    ' A short queue is drained instead of refused: asking for 10 bytes with 3
                    ' queued returns all 3 and sets bytesRead to 3.
                    If _queue.Count < bytesToRead Then
                        bytesToRead = _queue.Count
                        bytesRead = bytesToRead
                    Else
                        bytesRead = bytesToRead
                    End If

                    ReDim returnBytes(bytesToRead - 1)

                    For index = 0 To bytesToRead - 1
                        returnBytes(index) = CByte(_queue.Dequeue)
                    Next
                End If
            End If
        End If

        Return returnBytes
    End Function

    Public Function GetCount() As Integer
        Dim queueSize As Integer = 0

        If _queue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Queue object is nothing", 0, New ErrorInfo(), -1)
        Else
            queueSize = _queue.Count
        End If

        Return queueSize
    End Function

    Public Function PeekQueue(ByRef byteValue As Byte) As Integer
        Dim returnValue As Integer = 1
        ' byteValue is 0 whenever 1 is returned, so a 0 byte only means something when the result
        ' is 0.
        byteValue = 0

        If _queue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Queue object is nothing", 0, New ErrorInfo(), -1)
        Else
            If _queue.Count > 0 Then
                byteValue = CByte(_queue.Peek())
                returnValue = 0
            End If
        End If

        Return returnValue
    End Function
End Class
