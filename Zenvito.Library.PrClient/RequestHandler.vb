' Sends an optional request packet over an IProtocol, then reads packets in a loop until one ends
' the exchange, a read fails or times out, or Cancel is set. Each packet read is parsed by
' PayRouterPacket. A delay packet keeps the loop reading unless exitOnDelayPacketRead is set, and
' every other packet type, including error and terminate packets, ends the loop with 0. The loop
' pumps the Windows message queue on each pass, so Cancel can be set from UI handlers while
' HandleRequest is running.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

''' <summary>
''' Manages EMV Requests
''' </summary>
Public Class RequestHandler
    Private _errorInfo As ErrorInfo
    Private _cancel As Boolean = False

    ''' <summary>The results of HandleRequest.</summary>
    Public Enum RequestHandlerReturnCodes
        COMPLETED = 0
        PROCESSING = 1
        TERMINATED = 2
    End Enum

    ''' <summary>
    ''' Handles a request
    ''' </summary>
    ''' <param name="protocol">communication protocol</param>
    ''' <param name="requestPacket">request packet</param>
    ''' <param name="responsePacket">response packet</param>
    ''' <param name="exitOnDelayPacketRead">exit when delay packet is read</param>
    ''' <returns>
    ''' 0 - successful
    ''' 1 - failure
    ''' 2 - cancelled
    ''' </returns>
    Public Function HandleRequest(ByRef protocol As IProtocol, ByVal requestPacket As String, _
           ByRef responsePacket As String, ByVal exitOnDelayPacketRead As Boolean) As Integer

        ' Stays 1 for null inputs, send failures, read failures, read timeouts and packets
        ' PayRouterPacket cannot break out.
        Dim err As Integer = 1 'initialise as failure

        'if request packet is empty then do not send packet only read packets
        If protocol Is Nothing Or requestPacket Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf requestPacket.Length > 0 AndAlso protocol.SendPacket(requestPacket) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                "Error sending packet", 0, _errorInfo, -1)
        Else
            Dim payrouterPacket As New PayRouterPacket
            Dim waitForResponse As Boolean = False

            ' Also ends at once if Cancel was already True before the call, because HandleRequest
            ' never clears _cancel; the request is still sent first.
            Do While Not waitForResponse And Not _cancel
                ' Lets pending UI events run between reads, which is how a Cancel set from the UI
                ' reaches this loop.
                System.Windows.Forms.Application.DoEvents()
                ' Cleared before each read so a failed read cannot leave the previous packet in
                ' the caller's variable.
                responsePacket = ""

                ' Any return code other than 0, 1 or 2 matches no case, and the loop reads again.
                Select Case protocol.ReadPacket(responsePacket)
                    Case 2
                        'log failed coz of read timeout
                        waitForResponse = True
                    Case 1
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                            "Failed reading packet", 0, _errorInfo, -1)
                        waitForResponse = True
                    Case 0

                        ' A packet that reads but cannot be broken out ends the loop with err
                        ' still 1.
                        If payrouterPacket.BreakPacket(responsePacket) <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                                "Failed breaking out packet", 0, _errorInfo, -1)
                            waitForResponse = True
                        Else
                            Select Case payrouterPacket.Type
                                Case PayRouterPacket.PacketType.DelayPacket
                                    ' Leaves waitForResponse False, so the loop reads again for
                                    ' the packet that follows the delay.
                                    If exitOnDelayPacketRead = False Then
                                        'expect authorisation response
                                    Else
                                        waitForResponse = True
                                        err = 0
                                    End If
                                Case PayRouterPacket.PacketType.ErrorPacket
                                    waitForResponse = True
                                    err = 0
                                Case PayRouterPacket.PacketType.TerminatePacket
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                                        "Terminate packet received", 0, _errorInfo, -1)

                                    waitForResponse = True
                                    err = 0

                                Case Else
                                    waitForResponse = True
                                    err = 0

                            End Select
                        End If
                End Select
            Loop
        End If

        ' Cancellation overrides any result from the loop, even 0 from a packet that has already
        ' completed.
        If _cancel = True Then
            err = 2
        End If

        HandleRequest = err
    End Function


    ''' <summary>
    ''' Returns an ErrorInfo from GetCopy on the stored value, or a new ErrorInfo when none is held.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                ErrorInformation = New ErrorInfo
            Else
                ErrorInformation = _errorInfo.GetCopy()
            End If
        End Get
    End Property


    ''' <summary>
    ''' Checked at the top of every loop pass; the caller must reset it to False before handling the
    ''' next request.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Cancel = _cancel
        End Get
        Set(ByVal value As Boolean)
            _cancel = value
        End Set
    End Property
End Class
