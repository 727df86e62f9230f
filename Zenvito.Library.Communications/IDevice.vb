' Declares a transport contract: configuring, connecting and disconnecting, sending bytes, pulling
' incoming data with Receive and then draining it through InputBufferSize and ReadFromInputBuffer,
' flushing buffers, and exposing connection text and error details.
Imports Zenvito.Library.Common

Friend Interface IDevice

    Function Configure() As Integer
    Sub FlushInputBuffer(ByVal flushLogiicalBufferAlso As Boolean)
    Sub FlushOutputBuffer()

    Function Connect() As Integer
    Function Disconnect() As Integer
    Function Send(ByVal outgoingData() As Byte) As Integer
    Function Receive() As Integer
    Function InputBufferSize() As Integer
    Function ReadFromInputBuffer(ByRef inputData() As Byte, ByVal bytesToRead As Integer) As Integer
    Function GetConnectionIdentifier() As String
    Function Connected() As Boolean
    Function GetConnectionString() As String

    ReadOnly Property ErrorInformation() As ErrorInfo

End Interface
