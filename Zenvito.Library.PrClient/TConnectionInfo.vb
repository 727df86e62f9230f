''' <summary>
''' Holds serial and TCP settings for one connection: a COM port, plus up to ten IP address and
''' port pairs numbered 1 to 10. The setters store values as given and check nothing.
''' </summary>
Friend Class TConnectionInfo
    ''' <summary>
    ''' Initialised to "" rather than Nothing, so strComPort reads as "" before its setter runs. The
    ''' setter can still store Nothing if it is given Nothing.
    ''' </summary>
    Private m_strComPort As String = ""
    Private m_lBaudRate As Integer
    Private m_lParity As CONNECTIONINFO_SERIALPARITY
    Private m_lDatabits As CONNECTIONINFO_DATABITS
    Private m_lStopbit As CONNECTIONINFO_STOPBIT
    ''' <summary>
    ''' No constructor or initialiser assigns the four serial enum fields, so each one starts at
    ''' member 0 of its enum and keeps that value until its setter runs.
    ''' </summary>
    Private m_lFlowControl As CONNECTIONINFO_FLOWCONTROL
    ''' <summary>
    ''' Each strIPAddressN pairs with lIPPortNoN by number. Unused slots stay "" with port 0.
    ''' </summary>
    Private m_strIPAddress1 As String = "" : Private m_strIPAddress2 As String = ""
    Private m_strIPAddress3 As String = "" : Private m_strIPAddress4 As String = ""
    Private m_strIPAddress5 As String = "" : Private m_strIPAddress6 As String = ""
    Private m_strIPAddress7 As String = "" : Private m_strIPAddress8 As String = ""
    Private m_strIPAddress9 As String = "" : Private m_strIPAddress10 As String = ""
    ''' <summary>
    ''' No property ties a port to its address. Setting lIPPortNo3 without strIPAddress3 leaves slot
    ''' 3 holding a port but an empty address.
    ''' </summary>
    Private m_lIPPortNo1 As Integer : Private m_lIPPortNo2 As Integer
    Private m_lIPPortNo3 As Integer : Private m_lIPPortNo4 As Integer
    Private m_lIPPortNo5 As Integer : Private m_lIPPortNo6 As Integer
    Private m_lIPPortNo7 As Integer : Private m_lIPPortNo8 As Integer
    Private m_lIPPortNo9 As Integer : Private m_lIPPortNo10 As Integer
    ''' <summary>
    ''' Both socket flags start False and change only through their setters. Nothing in the class
    ''' links one flag to the other.
    ''' </summary>
    Private m_bBlockedSocket As Boolean
    Private m_bEncryptedSocket As Boolean
    ''' <summary>
    ''' The attempt counts and the connect and ack timeouts start at 0. No minimum is enforced here,
    ''' so a caller that never sets them reads 0.
    ''' </summary>
    Private m_lConnectionAttempts As Integer
    Private m_lConnectTimeout As Integer
    Private m_lSendAttempts As Integer
    Private m_lReadAttempts As Integer
    ''' <summary>
    ''' Starts False until bDelayPackets is set.
    ''' </summary>
    Private m_bDelayPackets As Boolean
    Private m_lAckTimeout As Integer
    ''' <summary>
    ''' Stored as Long but exposed through an Integer property, so only values within Integer
    ''' range pass through.
    ''' </summary>
    Private m_lMaxReadTimeout As Long
    Private m_bIpToSerial As Boolean

    ''' <summary>
    ''' The values are positions, not bit counts. 8 data bits is 4, and 7 data bits is 3.
    ''' </summary>
    Public Enum CONNECTIONINFO_DATABITS
        ''' <summary>
        ''' An unset field holds 0, so by default the settings read as 4 data bits, even parity,
        ''' 1 stop bit and no flow control.
        ''' </summary>
        CONNECTIONINFO_DB_4DATABITS = 0 : CONNECTIONINFO_DB_5DATABITS = 1
        CONNECTIONINFO_DB_6DATABITS = 2 : CONNECTIONINFO_DB_7DATABITS = 3
        ''' <summary>
        ''' The largest member is 4. Passing a bit count such as 8 straight through a cast stores 8,
        ''' which names no member.
        ''' </summary>
        CONNECTIONINFO_DB_8DATABITS = 4
    End Enum

    ''' <summary>
    ''' Each member names one handshake scheme. The values 0 to 3 are sequential, not bit flags, so
    ''' they cannot be combined with Or.
    ''' </summary>
    Public Enum CONNECTIONINFO_FLOWCONTROL
        CONNECTIONINFO_FC_NONE = 0
        CONNECTIONINFO_FC_RTSCTS = 1
        CONNECTIONINFO_FC_DTRDSR = 2
        CONNECTIONINFO_FC_XONXOFF = 3
    End Enum

    ''' <summary>
    ''' Even parity is 0 and no parity is 2, so an unset parity reads as even.
    ''' </summary>
    Public Enum CONNECTIONINFO_SERIALPARITY
        CONNECTIONINFO_SP_EVEN = 0
        CONNECTIONINFO_SP_ODD = 1
        CONNECTIONINFO_SP_NONE = 2
        ''' <summary>
        ''' Space and mark are 3 and 4, so they follow none rather than sitting beside odd and even.
        ''' </summary>
        CONNECTIONINFO_SP_SPACE = 3
        CONNECTIONINFO_SP_MARK = 4
    End Enum

    Public Enum CONNECTIONINFO_STOPBIT
        CONNECTIONINFO_SB_1STOPBIT = 0
        ''' <summary>
        ''' 1.5 stop bits is stored as 1, so the value is a position, not a count. Only 2 stop bits
        ''' happens to equal its count.
        ''' </summary>
        CONNECTIONINFO_SB_15STOPBITS = 1
        CONNECTIONINFO_SB_2STOPBITS = 2
    End Enum

    ''' <summary>
    ''' The COM port is kept as text and is empty until set.
    ''' </summary>
    Public Property strComPort() As String
        Get
            strComPort = m_strComPort
        End Get
        Set(ByVal Value As String)
            m_strComPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays 0 until set; nothing here supplies a default rate.
    ''' </summary>
    Public Property lBaudRate() As Integer
        Get
            lBaudRate = m_lBaudRate
        End Get
        Set(ByVal Value As Integer)
            m_lBaudRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any CONNECTIONINFO_SERIALPARITY value, including a cast number such as 7 that names
    ''' no member, and returns it unchanged.
    ''' </summary>
    Public Property lParity() As CONNECTIONINFO_SERIALPARITY
        Get
            lParity = m_lParity
        End Get
        Set(ByVal Value As CONNECTIONINFO_SERIALPARITY)
            m_lParity = Value
        End Set
    End Property

    Public Property lDatabits() As CONNECTIONINFO_DATABITS
        Get
            lDatabits = m_lDatabits
        End Get
        Set(ByVal Value As CONNECTIONINFO_DATABITS)
            m_lDatabits = Value
        End Set
    End Property


    ''' <summary>
    ''' The stored value is returned as is. Turning it into an actual stop-bit setting is left to
    ''' whatever reads this property.
    ''' </summary>
    Public Property lStopbit() As CONNECTIONINFO_STOPBIT
        Get
            lStopbit = m_lStopbit
        End Get
        Set(ByVal Value As CONNECTIONINFO_STOPBIT)
            m_lStopbit = Value
        End Set
    End Property

    Public Property lFlowControl() As CONNECTIONINFO_FLOWCONTROL
        Get
            lFlowControl = m_lFlowControl
        End Get
        Set(ByVal Value As CONNECTIONINFO_FLOWCONTROL)
            m_lFlowControl = Value
        End Set
    End Property

    ''' <summary>
    ''' Slot 1 of the ten. Nothing records how many slots are filled, so a reader has to check each
    ''' address for "" itself.
    ''' </summary>
    Public Property strIPAddress1() As String
        Get
            strIPAddress1 = m_strIPAddress1
        End Get
        Set(ByVal Value As String)
            m_strIPAddress1 = Value
        End Set
    End Property

    Public Property strIPAddress2() As String
        Get
            strIPAddress2 = m_strIPAddress2
        End Get
        Set(ByVal Value As String)
            m_strIPAddress2 = Value
        End Set
    End Property

    Public Property strIPAddress3() As String
        Get
            strIPAddress3 = m_strIPAddress3
        End Get
        Set(ByVal Value As String)
            m_strIPAddress3 = Value
        End Set
    End Property

    Public Property strIPAddress4() As String
        Get
            strIPAddress4 = m_strIPAddress4
        End Get
        Set(ByVal Value As String)
            m_strIPAddress4 = Value
        End Set
    End Property

    Public Property strIPAddress5() As String
        Get
            strIPAddress5 = m_strIPAddress5
        End Get
        Set(ByVal Value As String)
            m_strIPAddress5 = Value
        End Set
    End Property

    Public Property strIPAddress6() As String
        Get
            strIPAddress6 = m_strIPAddress6
        End Get
        Set(ByVal Value As String)
            m_strIPAddress6 = Value
        End Set
    End Property

    Public Property strIPAddress7() As String
        Get
            strIPAddress7 = m_strIPAddress7
        End Get
        Set(ByVal Value As String)
            m_strIPAddress7 = Value
        End Set
    End Property

    Public Property strIPAddress8() As String
        Get
            strIPAddress8 = m_strIPAddress8
        End Get
        Set(ByVal Value As String)
            m_strIPAddress8 = Value
        End Set
    End Property

    Public Property strIPAddress9() As String
        Get
            strIPAddress9 = m_strIPAddress9
        End Get
        Set(ByVal Value As String)
            m_strIPAddress9 = Value
        End Set
    End Property

    ''' <summary>
    ''' Slot 10 is the last. There is no indexed accessor, so a caller walking the slots has to name
    ''' each property in turn.
    ''' </summary>
    Public Property strIPAddress10() As String
        Get
            strIPAddress10 = m_strIPAddress10
        End Get
        Set(ByVal Value As String)
            m_strIPAddress10 = Value
        End Set
    End Property

    ''' <summary>
    ''' Port 0 marks an unset slot. The setter keeps negative numbers or values above 65535
    ''' unchanged, because it checks no range.
    ''' </summary>
    Public Property lIPPortNo1() As Integer
        Get
            lIPPortNo1 = m_lIPPortNo1
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo1 = Value
        End Set
    End Property

    Public Property lIPPortNo2() As Integer
        Get
            lIPPortNo2 = m_lIPPortNo2
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo2 = Value
        End Set
    End Property


    Public Property lIPPortNo3() As Integer
        Get
            lIPPortNo3 = m_lIPPortNo3
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo3 = Value
        End Set
    End Property


    Public Property lIPPortNo4() As Integer
        Get
            lIPPortNo4 = m_lIPPortNo4
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo4 = Value
        End Set
    End Property

    Public Property lIPPortNo5() As Integer
        Get
            lIPPortNo5 = m_lIPPortNo5
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo5 = Value
        End Set
    End Property

    Public Property lIPPortNo6() As Integer
        Get
            lIPPortNo6 = m_lIPPortNo6
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo6 = Value
        End Set
    End Property

    Public Property lIPPortNo7() As Integer
        Get
            lIPPortNo7 = m_lIPPortNo7
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo7 = Value
        End Set
    End Property

    Public Property lIPPortNo8() As Integer
        Get
            lIPPortNo8 = m_lIPPortNo8
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo8 = Value
        End Set
    End Property

    Public Property lIPPortNo9() As Integer
        Get
            lIPPortNo9 = m_lIPPortNo9
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo9 = Value
        End Set
    End Property

    ''' <summary>
    ''' Pairs with strIPAddress10. Like every other port, it starts at 0.
    ''' </summary>
    Public Property lIPPortNo10() As Integer
        Get
            lIPPortNo10 = m_lIPPortNo10
        End Get
        Set(ByVal Value As Integer)
            m_lIPPortNo10 = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, so a zero or negative attempt count is kept unchanged.
    ''' </summary>
    Public Property lConnectionAttempts() As Integer
        Get
            lConnectionAttempts = m_lConnectionAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lConnectionAttempts = Value
        End Set
    End Property

    ''' <summary>
    ''' This class fixes no unit for the timeout. The value is passed on exactly as it was set.
    ''' </summary>
    Public Property lConnectTimeout() As Integer
        Get
            lConnectTimeout = m_lConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lConnectTimeout = Value
        End Set
    End Property


    Public Property lSendAttempts() As Integer
        Get
            lSendAttempts = m_lSendAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lSendAttempts = Value
        End Set
    End Property

    Public Property lReadAttempts() As Integer
        Get
            lReadAttempts = m_lReadAttempts
        End Get
        Set(ByVal Value As Integer)
            m_lReadAttempts = Value
        End Set
    End Property

    Public Property bDelayPackets() As Boolean
        Get
            bDelayPackets = m_bDelayPackets
        End Get
        Set(ByVal Value As Boolean)
            m_bDelayPackets = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 like the other timeouts, and any Integer, including a negative one, is kept.
    ''' </summary>
    Public Property lAckTimeout() As Integer
        Get
            lAckTimeout = m_lAckTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lAckTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of bEncryptedSocket. The class allows any combination of the two flags.
    ''' </summary>
    Public Property bBlockedSocket() As Boolean
        Get
            bBlockedSocket = m_bBlockedSocket
        End Get
        Set(ByVal Value As Boolean)
            m_bBlockedSocket = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter narrows the Long field to Integer.
    ''' </summary>
    Public Property lMaxReadTimeout() As Integer
        Get
            ' The field is assigned only by the setter below, which takes an Integer. So the field
            ' never leaves Integer range, and this narrowing cannot overflow.
            lMaxReadTimeout = m_lMaxReadTimeout
        End Get
        Set(ByVal Value As Integer)
            ' Widening from Integer to Long loses nothing, so the value read back always equals
            ' the value set.
            m_lMaxReadTimeout = Value
        End Set
    End Property

    Public Property bIpToSerial() As Boolean
        Get
            ' Uses Return, while the other getters assign to the property name. Both forms give
            ' the same result.
            Return m_bIpToSerial
        End Get
        Set(ByVal value As Boolean)
            m_bIpToSerial = value
        End Set
    End Property

    Public Property bEncryptedSocket() As Boolean
        Get
            ' Starts False and changes only through this setter.
            bEncryptedSocket = m_bEncryptedSocket
        End Get
        Set(ByVal Value As Boolean)
            m_bEncryptedSocket = Value
        End Set
    End Property
End Class
