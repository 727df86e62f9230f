''' <summary>
''' Settings holder for a serial or IP connection. For serial it stores port, baud rate, parity,
''' data bits, stop bits and flow control. For IP it stores up to three addresses with ports. It
''' also stores attempt counts, timeouts and several switches. Each property reads or writes its
''' backing field directly, with no validation, conversion or link between fields.
''' </summary>
Public Class TConnectionInfo

#Region "Member Declarations"

  ''' <summary>
  ''' Members take the values 0 to 4 in declaration order, so an unset parity reads as
  ''' CONNECTIONINFO_SP_EVEN.
  ''' </summary>
  Public Enum CONNECTIONINFO_SERIALPARITY
    CONNECTIONINFO_SP_EVEN
    CONNECTIONINFO_SP_ODD
    CONNECTIONINFO_SP_NONE
    CONNECTIONINFO_SP_SPACE
    CONNECTIONINFO_SP_MARK
  End Enum

  ''' <summary>
  ''' The values are positions, not bit counts: CONNECTIONINFO_DB_4DATABITS is 0 and
  ''' CONNECTIONINFO_DB_8DATABITS is 4. Map these members by name, not by number.
  ''' </summary>
  Public Enum CONNECTIONINFO_DATABITS
    CONNECTIONINFO_DB_4DATABITS
    CONNECTIONINFO_DB_5DATABITS
    CONNECTIONINFO_DB_6DATABITS
    CONNECTIONINFO_DB_7DATABITS
    CONNECTIONINFO_DB_8DATABITS
  End Enum

  ''' <summary>
  ''' CONNECTIONINFO_SB_15STOPBITS has value 1, and an unset stop-bit field reads as
  ''' CONNECTIONINFO_SB_1STOPBIT.
  ''' </summary>
  Public Enum CONNECTIONINFO_STOPBIT
    CONNECTIONINFO_SB_1STOPBIT
    CONNECTIONINFO_SB_15STOPBITS
    CONNECTIONINFO_SB_2STOPBITS
  End Enum

  ''' <summary>
  ''' An unset flow-control field is 0, which is CONNECTIONINFO_FC_NONE.
  ''' </summary>
  Public Enum CONNECTIONINFO_FLOWCONTROL
    CONNECTIONINFO_FC_NONE
    CONNECTIONINFO_FC_RTSCTS
    CONNECTIONINFO_FC_DTRDSR
    CONNECTIONINFO_FC_XONXOFF
  End Enum

  ''' <summary>
  ''' String fields start as Nothing, not as empty strings, until they are set.
  ''' </summary>
  Private m_strComPort As String
  Private m_lBaudRate As Integer
  Private m_lParity As CONNECTIONINFO_SERIALPARITY
  Private m_lDatabits As CONNECTIONINFO_DATABITS
  Private m_lStopbit As CONNECTIONINFO_STOPBIT
  Private m_lFlowControl As CONNECTIONINFO_FLOWCONTROL
  ''' <summary>
  ''' The three address and port pairs are stored independently. Nothing here ties an address to its
  ''' port or requires any pair to be set.
  ''' </summary>
  Private m_strIPAddress1 As String
  Private m_strIPAddress2 As String
  Private m_strIPAddress3 As String
  Private m_lIPPortNo1 As Integer
  Private m_lIPPortNo2 As Integer
  Private m_lIPPortNo3 As Integer
  ''' <summary>
  ''' Boolean fields start False.
  ''' </summary>
  Private m_bBlockedSocket As Boolean
  ''' <summary>
  ''' Counts and timeouts start at 0 and are stored exactly as given, so zero or negative values
  ''' pass through to whatever reads them.
  ''' </summary>
  Private m_lConnectionAttempts As Integer
  Private m_lConnectTimeout As Integer
  Private m_lSendAttempts As Integer
  Private m_lReadAttempts As Integer
  Private m_bDelayPackets As Boolean
  Private m_lAckTimeout As Integer
  Private m_lMaxReadTimeout As Integer
  Private m_bIpToSerial As Boolean


#End Region

  ''' <summary>
  ''' Both the getter and the setter copy the value through unchanged, like every other property in
  ''' this class.
  ''' </summary>
  Public Property strComPort() As String
    Get
      strComPort = m_strComPort
    End Get

    Set(ByVal strNewValue As String)
      m_strComPort = strNewValue
    End Set

  End Property

  Public Property lBaudRate() As Integer
    Get
      lBaudRate = m_lBaudRate
    End Get

    Set(ByVal lNewValue As Integer)
      m_lBaudRate = lNewValue
    End Set

  End Property

  ''' <summary>
  ''' The setter accepts any integer value cast to the enum type, including values outside the
  ''' listed members.
  ''' </summary>
  Public Property lParity() As CONNECTIONINFO_SERIALPARITY
    Get
      lParity = m_lParity
    End Get

    Set(ByVal lNewValue As CONNECTIONINFO_SERIALPARITY)
      m_lParity = lNewValue
    End Set

  End Property

  Public Property lDatabits() As CONNECTIONINFO_DATABITS
    Get
      lDatabits = m_lDatabits
    End Get

    Set(ByVal lNewValue As CONNECTIONINFO_DATABITS)
      m_lDatabits = lNewValue
    End Set

  End Property

  Public Property lStopbit() As CONNECTIONINFO_STOPBIT
    Get
      lStopbit = m_lStopbit
    End Get

    Set(ByVal lNewValue As CONNECTIONINFO_STOPBIT)
      m_lStopbit = lNewValue
    End Set

  End Property

  Public Property lFlowControl() As CONNECTIONINFO_FLOWCONTROL
    Get
      lFlowControl = m_lFlowControl
    End Get

    Set(ByVal lNewValue As CONNECTIONINFO_FLOWCONTROL)
      m_lFlowControl = lNewValue
    End Set

  End Property

  Public Property strIPAddress1() As String
    Get
      strIPAddress1 = m_strIPAddress1
    End Get

    Set(ByVal strNewValue As String)
      m_strIPAddress1 = strNewValue
    End Set

  End Property

  Public Property strIPAddress2() As String
    Get
      strIPAddress2 = m_strIPAddress2
    End Get

    Set(ByVal strNewValue As String)
      m_strIPAddress2 = strNewValue
    End Set

  End Property

  Public Property strIPAddress3() As String
    Get
      strIPAddress3 = m_strIPAddress3
    End Get

    Set(ByVal strNewValue As String)
      m_strIPAddress3 = strNewValue
    End Set

  End Property

  Public Property lIPPortNo1() As Integer
    Get
      lIPPortNo1 = m_lIPPortNo1
    End Get

    Set(ByVal lNewValue As Integer)
      m_lIPPortNo1 = lNewValue
    End Set

  End Property

  Public Property lIPPortNo2() As Integer
    Get
      lIPPortNo2 = m_lIPPortNo2
    End Get

    Set(ByVal lNewValue As Integer)
      m_lIPPortNo2 = lNewValue
    End Set

  End Property

  Public Property lIPPortNo3() As Integer
    Get
      lIPPortNo3 = m_lIPPortNo3
    End Get

    Set(ByVal lNewValue As Integer)
      m_lIPPortNo3 = lNewValue
    End Set

  End Property

  Public Property lConnectionAttempts() As Integer
    Get
      lConnectionAttempts = m_lConnectionAttempts
    End Get

    Set(ByVal lNewValue As Integer)
      m_lConnectionAttempts = lNewValue
    End Set

  End Property

  Public Property lConnectTimeout() As Integer
    Get
      lConnectTimeout = m_lConnectTimeout
    End Get

    Set(ByVal lNewValue As Integer)
      m_lConnectTimeout = lNewValue
    End Set

  End Property

  Public Property lSendAttempts() As Integer
    Get
      lSendAttempts = m_lSendAttempts
    End Get

    Set(ByVal lNewValue As Integer)
      m_lSendAttempts = lNewValue
    End Set

  End Property

  Public Property lReadAttempts() As Integer
    Get
      lReadAttempts = m_lReadAttempts
    End Get

    Set(ByVal lNewValue As Integer)
      m_lReadAttempts = lNewValue
    End Set

  End Property

  Public Property bDelayPackets() As Boolean
    Get
      bDelayPackets = m_bDelayPackets
    End Get

    Set(ByVal lNewValue As Boolean)
      m_bDelayPackets = lNewValue
    End Set

  End Property

  Public Property lAckTimeout() As Integer
    Get
      lAckTimeout = m_lAckTimeout
    End Get

    Set(ByVal lNewValue As Integer)
      m_lAckTimeout = lNewValue
    End Set

  End Property

  Public Property bBlockedSocket() As Boolean
    Get
      bBlockedSocket = m_bBlockedSocket
    End Get

    Set(ByVal lNewValue As Boolean)
      m_bBlockedSocket = lNewValue
    End Set

  End Property

  Public Property lMaxReadTimeout() As Integer
    Get
      lMaxReadTimeout = m_lMaxReadTimeout
    End Get

    Set(ByVal lNewValue As Integer)
      m_lMaxReadTimeout = lNewValue
    End Set

  End Property

  ''' <summary>
  ''' Setting this switch does not change any of the serial or IP fields.
  ''' </summary>
  Public Property bIpToSerial() As Boolean
    Get
      bIpToSerial = m_bIpToSerial
    End Get

    Set(ByVal bNewValue As Boolean)
      m_bIpToSerial = bNewValue
    End Set

  End Property

End Class
