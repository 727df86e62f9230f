' Keeps up to ten server address and port pairs for a client connection and decides the order in
' which they are handed out. After a switch to a non-primary address, that address stays first for
' a limited number of transactions. InitialiseController fills the slots from PRClientParms and
' reads the enable flag, transaction limit, current fallback address and count from ipfallback.xml
' in the config folder. GetConnectionDetails rotates the list to start at the current fallback
' address while the count is under the limit, SetConnectionDetails records which address was
' actually used, and IncrementFallbackCounter advances the count. The in-memory fields and the XML
' file are updated together, and the other methods work only on state that InitialiseController
' has set.
Imports System.Xml.Serialization
Imports Zenvito.Library.Common
Imports System.IO

''' <summary>
''' One instance carries the address list and fallback state for one set of parameters; calling
''' InitialiseController again replaces all of it.
''' </summary>
Friend Class TPrClientIPController
  ''' <summary>
  ''' Ten address slots in priority order; after InitialiseController's index-0 or forced path, any
  ''' blank slot from the second onward holds a copy of the first address, so only the first slot
  ''' can still be empty.
  ''' </summary>
  Private m_strFirstIP As String = ""
  Private m_strSecondIP As String = ""
  Private m_strThirdIP As String = ""
  Private m_strFourthIP As String = ""
  Private m_strFifthIP As String = ""
  Private m_strSixthIP As String = ""
  Private m_strSeventhIP As String = ""
  Private m_strEighthIP As String = ""
  Private m_strNinthIP As String = ""
  Private m_strTenthIP As String = ""
  ''' <summary>
  ''' Each port pairs with the address slot of the same ordinal and is always moved together with
  ''' it.
  ''' </summary>
  Private m_lFirstPort As Integer
  Private m_lSecondPort As Integer
  Private m_lThirdPort As Integer
  Private m_lFourthPort As Integer
  Private m_lFifthPort As Integer
  Private m_lSixthPort As Integer
  Private m_lSeventhPort As Integer
  Private m_lEighthPort As Integer
  Private m_lNinthPort As Integer
  Private m_lTenthPort As Integer
  ''' <summary>
  ''' Taken from the Enabled element of ipfallback.xml; false when the file is missing or a single
  ''' connection index is chosen, which turns every fallback method into a plain pass-through or
  ''' no-op.
  ''' </summary>
  Private m_bIPFallbackEnabled As Boolean
  ''' <summary>
  ''' Folder of ipfallback.xml; it is joined to the file name by plain string concatenation, so it
  ''' must already end with a path separator.
  ''' </summary>
  Private m_strConfigFileLoc As String = ""
  Private m_strConfigFileName As String = ""
  ''' <summary>
  ''' Address reported by SetConnectionDetails; empty until that method runs, and
  ''' IncrementFallbackCounter treats empty as different from a non-empty first address.
  ''' </summary>
  Private m_strIPAddressInUse As String = ""
  ''' <summary>
  ''' Number of transactions a fallback address stays at the head of the list; GetConnectionDetails
  ''' compares the current count with a strict less-than, so a limit of 0 never rotates.
  ''' </summary>
  Private m_lMaxFallbackTransactions As Integer
  Private m_lCurrentFallbackTransactions As Integer
  ''' <summary>
  ''' The fallback address currently preferred; empty means none, and GetConnectionDetails looks it
  ''' up by string equality among the second to tenth slots.
  ''' </summary>
  Private m_strCurrentFallbackIP As String = ""
  Private Const FILENAME_IPFALLBACK As String = "ipfallback.xml"

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Index 0 or bForceIndex loads all ten slots plus the fallback state; any other index keeps just
  ''' that one address and port in the first slot and turns fallback off. Any exception is logged
  ''' and swallowed, so fields assigned before the failure keep their new values.
  ''' </summary>
  Public Function InitialiseController(ByRef parameters As PRClientParms, strConfigFileLoc As String, strConfigFileName As String, lConnectionIndex As Integer, Optional bForceIndex As Boolean = False) As Integer
    Try
      Dim vXmlSerializer As XmlSerializer
      vXmlSerializer = New XmlSerializer(GetType(TIPFallback))
      Dim vTextReader As TextReader
      Dim vTextWriter As TextWriter
      Dim ipfb As New TIPFallback

      ' A forced index also takes this full path, so its index only picks the fallback address
      ' below; e.g. index 3 forced still loads all ten slots but makes strIPAddress3 the current
      ' fallback.
      If lConnectionIndex = 0 Or bForceIndex = True Then

        m_strFirstIP = parameters.strIPAddress1
        m_strSecondIP = parameters.strIPAddress2
        m_strThirdIP = parameters.strIPAddress3
        m_strFourthIP = parameters.strIPAddress4
        m_strFifthIP = parameters.strIPAddress5
        m_strSixthIP = parameters.strIPAddress6
        m_strSeventhIP = parameters.strIPAddress7
        m_strEighthIP = parameters.strIPAddress8
        m_strNinthIP = parameters.strIPAddress9
        m_strTenthIP = parameters.strIPAddress10
        m_lFirstPort = parameters.lPort1
        m_lSecondPort = parameters.lPort2
        m_lThirdPort = parameters.lPort3
        m_lFourthPort = parameters.lPort4
        m_lFifthPort = parameters.lPort5
        m_lSixthPort = parameters.lPort6
        m_lSeventhPort = parameters.lPort7
        m_lEighthPort = parameters.lPort8
        m_lNinthPort = parameters.lPort9
        m_lTenthPort = parameters.lPort10
        m_strConfigFileLoc = strConfigFileLoc
        m_strConfigFileName = strConfigFileName
        ' Cleared so IncrementFallbackCounter and SetConnectionDetails start with no address
        ' recorded as in use.
        m_strIPAddressInUse = ""

        ' if ip2020 is used IP address and Port can be defined
        ' otherwise these variables are left empty
        If m_strSecondIP = "" Then
          ' Blank slots take the first address and port so every slot holds a target; e.g.
          ' addresses A, B and eight blanks become A, B, A, A, A, A, A, A, A, A, with A's port in
          ' slots three to ten.
          m_strSecondIP = m_strFirstIP
          m_lSecondPort = m_lFirstPort
        End If

        If m_strThirdIP = "" Then
          m_strThirdIP = m_strFirstIP
          m_lThirdPort = m_lFirstPort
        End If

        If m_strFourthIP = "" Then
          m_strFourthIP = m_strFirstIP
          m_lFourthPort = m_lFirstPort
        End If

        If m_strFifthIP = "" Then
          m_strFifthIP = m_strFirstIP
          m_lFifthPort = m_lFirstPort
        End If

        If m_strSixthIP = "" Then
          m_strSixthIP = m_strFirstIP
          m_lSixthPort = m_lFirstPort
        End If

        If m_strSeventhIP = "" Then
          m_strSeventhIP = m_strFirstIP
          m_lSeventhPort = m_lFirstPort
        End If

        If m_strEighthIP = "" Then
          m_strEighthIP = m_strFirstIP
          m_lEighthPort = m_lFirstPort
        End If

        If m_strNinthIP = "" Then
          m_strNinthIP = m_strFirstIP
          m_lNinthPort = m_lFirstPort
        End If

        If m_strTenthIP = "" Then
          m_strTenthIP = m_strFirstIP
          m_lTenthPort = m_lFirstPort
        End If

        ''''' Here we will load the settings from the file
        Dim fs As New FileSystem
        ' check if ipfallback.xml list file exists 
        If fs.DoesFileExist(m_strConfigFileLoc & FILENAME_IPFALLBACK) = True Then
          ' The reader is closed in Finally so a malformed file is not left open when the
          ' exception reaches the outer Catch.
          vTextReader = File.OpenText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
          Try
            ipfb = CType(vXmlSerializer.Deserialize(vTextReader), TIPFallback)
          Finally
            vTextReader.Close()
          End Try

          ' Only the enable flag and limit are taken here; the stored address and count are
          ' applied below when no index is forced.
          m_bIPFallbackEnabled = ipfb.Enabled
          m_lMaxFallbackTransactions = CInt(ipfb.MaxTransactions)
        Else
          ' With no file, fallback stays off; a forced index still reaches File.OpenText below,
          ' which throws for a missing file, so the outer Catch logs it after the fallback address
          ' has been assigned.
          m_bIPFallbackEnabled = False
          m_lMaxFallbackTransactions = 0
        End If

        ''''' when an index is forced, that address becomes the current fallback address
        ''''' otherwise the stored fallback address and transaction count are used

        If bForceIndex = True Then
          ' Clears the stored address and count first, when fallback is enabled, so the forced
          ' address starts from a count of zero.
          ResetFallbackSettings()
          ' Indices 1 to 9 map to their own address; 10 and any other value, including 0 with
          ' bForceIndex, fall to Case Else and pick the tenth. The raw parameter is used, not the
          ' filled slot, so a blank parameter gives an empty fallback address, which
          ' GetConnectionDetails treats as no fallback.
          Select Case lConnectionIndex
            Case 1
              m_strCurrentFallbackIP = parameters.strIPAddress1
            Case 2
              m_strCurrentFallbackIP = parameters.strIPAddress2
            Case 3
              m_strCurrentFallbackIP = parameters.strIPAddress3
            Case 4
              m_strCurrentFallbackIP = parameters.strIPAddress4
            Case 5
              m_strCurrentFallbackIP = parameters.strIPAddress5
            Case 6
              m_strCurrentFallbackIP = parameters.strIPAddress6
            Case 7
              m_strCurrentFallbackIP = parameters.strIPAddress7
            Case 8
              m_strCurrentFallbackIP = parameters.strIPAddress8
            Case 9
              m_strCurrentFallbackIP = parameters.strIPAddress9
            Case Else
              m_strCurrentFallbackIP = parameters.strIPAddress10
          End Select
          ' The file is read again after the reset may have rewritten it, so only IpAddress
          ' changes and the other stored values are written back as they are.
          vTextReader = File.OpenText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
          ipfb = CType(vXmlSerializer.Deserialize(vTextReader), TIPFallback)
          vTextReader.Close()

          ipfb.IpAddress = m_strCurrentFallbackIP

          ' File.CreateText replaces the whole file, so the object written must carry every
          ' element read above.
          vTextWriter = File.CreateText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
          vXmlSerializer.Serialize(vTextWriter, ipfb)
          vTextWriter.Close()
        Else
          ' Resumes a fallback left from a previous run: the stored count and address carry over,
          ' so a partly used transaction allowance continues rather than restarting.
          m_lCurrentFallbackTransactions = CInt(ipfb.CurrentTransactionCount)
          m_strCurrentFallbackIP = ipfb.IpAddress
        End If
      Else
        ' GetConnectionDetails will handle the setup so pass null values
        m_strFirstIP = ""
        m_strSecondIP = ""
        m_strThirdIP = ""
        m_strFourthIP = ""
        m_strFifthIP = ""
        m_strSixthIP = ""
        m_strSeventhIP = ""
        m_strEighthIP = ""
        m_strNinthIP = ""
        m_strTenthIP = ""
        m_lFirstPort = 0
        m_lSecondPort = 0
        m_lThirdPort = 0
        m_lFourthPort = 0
        m_lFifthPort = 0
        m_lSixthPort = 0
        m_lSeventhPort = 0
        m_lEighthPort = 0
        m_lNinthPort = 0
        m_lTenthPort = 0
        m_strIPAddressInUse = ""
        m_strConfigFileLoc = ""
        m_strConfigFileName = ""
        m_bIPFallbackEnabled = False
        m_lMaxFallbackTransactions = 0
        m_lCurrentFallbackTransactions = 0
        m_strCurrentFallbackIP = ""

        ' An index outside 1 to 10 matches no case and leaves the first slot empty, so
        ' GetConnectionDetails then returns ten empty addresses and zero ports.
        Select Case lConnectionIndex
          Case 1
            m_strFirstIP = parameters.strIPAddress1
            m_lFirstPort = parameters.lPort1
          Case 2
            m_strFirstIP = parameters.strIPAddress2
            m_lFirstPort = parameters.lPort2
          Case 3
            m_strFirstIP = parameters.strIPAddress3
            m_lFirstPort = parameters.lPort3
          Case 4
            m_strFirstIP = parameters.strIPAddress4
            m_lFirstPort = parameters.lPort4
          Case 5
            m_strFirstIP = parameters.strIPAddress5
            m_lFirstPort = parameters.lPort5
          Case 6
            m_strFirstIP = parameters.strIPAddress6
            m_lFirstPort = parameters.lPort6
          Case 7
            m_strFirstIP = parameters.strIPAddress7
            m_lFirstPort = parameters.lPort7
          Case 8
            m_strFirstIP = parameters.strIPAddress8
            m_lFirstPort = parameters.lPort8
          Case 9
            m_strFirstIP = parameters.strIPAddress9
            m_lFirstPort = parameters.lPort9
          Case 10
            m_strFirstIP = parameters.strIPAddress10
            m_lFirstPort = parameters.lPort10
        End Select
      End If
    Catch ex As Exception
      Call TPRClientLog.Logit("TPrClientIpController.InitialiseController() Exception caught [" & ex.Message & "]", True)
    End Try
  End Function

  ''' <summary>
  ''' Writes all ten addresses and ports into oConnInfo. While fallback is enabled and the count is
  ''' below the limit, the list is rotated to start at the slot holding the current fallback address
  ''' and wraps round to the first; otherwise the configured order is returned and the fallback
  ''' state is reset. Exceptions are swallowed, which can leave oConnInfo partly filled.
  ''' </summary>
  Public Sub GetConnectionDetails(ByRef oConnInfo As TConnectionInfo)
    Try
      ' Example: limit 5 and count 4 take the rotation; once the count reaches 5 the Else branch
      ' restores the default order and clears the stored address.
      If (m_bIPFallbackEnabled = True And
          m_lCurrentFallbackTransactions < m_lMaxFallbackTransactions) Then
        ' here we load the ipfallback.xml file with this information and store it for managing... throughout POS usage only.  
        ' upon close this resets to default values and stores the default value in the ipfallback.xml file.
        Select Case m_strCurrentFallbackIP
          ' Select Case takes the first matching slot from the second to the tenth, so with
          ' duplicate addresses the earliest slot and its port win; e.g. slots A, B, A, A, ...
          ' with fallback B give B, A, A, ..., A, keeping slot order cyclically after the match.
          Case m_strSecondIP
            oConnInfo.strIPAddress1 = m_strSecondIP
            oConnInfo.strIPAddress2 = m_strThirdIP
            oConnInfo.strIPAddress3 = m_strFourthIP
            oConnInfo.strIPAddress4 = m_strFifthIP
            oConnInfo.strIPAddress5 = m_strSixthIP
            oConnInfo.strIPAddress6 = m_strSeventhIP
            oConnInfo.strIPAddress7 = m_strEighthIP
            oConnInfo.strIPAddress8 = m_strNinthIP
            oConnInfo.strIPAddress9 = m_strTenthIP
            ' The first address goes last, so the primary remains the final entry of the rotated
            ' list.
            oConnInfo.strIPAddress10 = m_strFirstIP

            oConnInfo.lIPPortNo1 = m_lSecondPort
            oConnInfo.lIPPortNo2 = m_lThirdPort
            oConnInfo.lIPPortNo3 = m_lFourthPort
            oConnInfo.lIPPortNo4 = m_lFifthPort
            oConnInfo.lIPPortNo5 = m_lSixthPort
            oConnInfo.lIPPortNo6 = m_lSeventhPort
            oConnInfo.lIPPortNo7 = m_lEighthPort
            oConnInfo.lIPPortNo8 = m_lNinthPort
            oConnInfo.lIPPortNo9 = m_lTenthPort
            oConnInfo.lIPPortNo10 = m_lFirstPort
          Case m_strThirdIP
            oConnInfo.strIPAddress1 = m_strThirdIP
            oConnInfo.strIPAddress2 = m_strFourthIP
            oConnInfo.strIPAddress3 = m_strFifthIP
            oConnInfo.strIPAddress4 = m_strSixthIP
            oConnInfo.strIPAddress5 = m_strSeventhIP
            oConnInfo.strIPAddress6 = m_strEighthIP
            oConnInfo.strIPAddress7 = m_strNinthIP
            oConnInfo.strIPAddress8 = m_strTenthIP
            oConnInfo.strIPAddress9 = m_strFirstIP
            oConnInfo.strIPAddress10 = m_strSecondIP

            oConnInfo.lIPPortNo1 = m_lThirdPort
            oConnInfo.lIPPortNo2 = m_lFourthPort
            oConnInfo.lIPPortNo3 = m_lFifthPort
            oConnInfo.lIPPortNo4 = m_lSixthPort
            oConnInfo.lIPPortNo5 = m_lSeventhPort
            oConnInfo.lIPPortNo6 = m_lEighthPort
            oConnInfo.lIPPortNo7 = m_lNinthPort
            oConnInfo.lIPPortNo8 = m_lTenthPort
            oConnInfo.lIPPortNo9 = m_lFirstPort
            oConnInfo.lIPPortNo10 = m_lSecondPort
          Case m_strFourthIP
            oConnInfo.strIPAddress1 = m_strFourthIP
            oConnInfo.strIPAddress2 = m_strFifthIP
            oConnInfo.strIPAddress3 = m_strSixthIP
            oConnInfo.strIPAddress4 = m_strSeventhIP
            oConnInfo.strIPAddress5 = m_strEighthIP
            oConnInfo.strIPAddress6 = m_strNinthIP
            oConnInfo.strIPAddress7 = m_strTenthIP
            oConnInfo.strIPAddress8 = m_strFirstIP
            oConnInfo.strIPAddress9 = m_strSecondIP
            oConnInfo.strIPAddress10 = m_strThirdIP

            oConnInfo.lIPPortNo1 = m_lFourthPort
            oConnInfo.lIPPortNo2 = m_lFifthPort
            oConnInfo.lIPPortNo3 = m_lSixthPort
            oConnInfo.lIPPortNo4 = m_lSeventhPort
            oConnInfo.lIPPortNo5 = m_lEighthPort
            oConnInfo.lIPPortNo6 = m_lNinthPort
            oConnInfo.lIPPortNo7 = m_lTenthPort
            oConnInfo.lIPPortNo8 = m_lFirstPort
            oConnInfo.lIPPortNo9 = m_lSecondPort
            oConnInfo.lIPPortNo10 = m_lThirdPort
          Case m_strFifthIP
            oConnInfo.strIPAddress1 = m_strFifthIP
            oConnInfo.strIPAddress2 = m_strSixthIP
            oConnInfo.strIPAddress3 = m_strSeventhIP
            oConnInfo.strIPAddress4 = m_strEighthIP
            oConnInfo.strIPAddress5 = m_strNinthIP
            oConnInfo.strIPAddress6 = m_strTenthIP
            oConnInfo.strIPAddress7 = m_strFirstIP
            oConnInfo.strIPAddress8 = m_strSecondIP
            oConnInfo.strIPAddress9 = m_strThirdIP
            oConnInfo.strIPAddress10 = m_strFourthIP

            oConnInfo.lIPPortNo1 = m_lFifthPort
            oConnInfo.lIPPortNo2 = m_lSixthPort
            oConnInfo.lIPPortNo3 = m_lSeventhPort
            oConnInfo.lIPPortNo4 = m_lEighthPort
            oConnInfo.lIPPortNo5 = m_lNinthPort
            oConnInfo.lIPPortNo6 = m_lTenthPort
            oConnInfo.lIPPortNo7 = m_lFirstPort
            oConnInfo.lIPPortNo8 = m_lSecondPort
            oConnInfo.lIPPortNo9 = m_lThirdPort
            oConnInfo.lIPPortNo10 = m_lFourthPort
          Case m_strSixthIP
            oConnInfo.strIPAddress1 = m_strSixthIP
            oConnInfo.strIPAddress2 = m_strSeventhIP
            oConnInfo.strIPAddress3 = m_strEighthIP
            oConnInfo.strIPAddress4 = m_strNinthIP
            oConnInfo.strIPAddress5 = m_strTenthIP
            oConnInfo.strIPAddress6 = m_strFirstIP
            oConnInfo.strIPAddress7 = m_strSecondIP
            oConnInfo.strIPAddress8 = m_strThirdIP
            oConnInfo.strIPAddress9 = m_strFourthIP
            oConnInfo.strIPAddress10 = m_strFifthIP

            oConnInfo.lIPPortNo1 = m_lSixthPort
            oConnInfo.lIPPortNo2 = m_lSeventhPort
            oConnInfo.lIPPortNo3 = m_lEighthPort
            oConnInfo.lIPPortNo4 = m_lNinthPort
            oConnInfo.lIPPortNo5 = m_lTenthPort
            oConnInfo.lIPPortNo6 = m_lFirstPort
            oConnInfo.lIPPortNo7 = m_lSecondPort
            oConnInfo.lIPPortNo8 = m_lThirdPort
            oConnInfo.lIPPortNo9 = m_lFourthPort
            oConnInfo.lIPPortNo10 = m_lFifthPort
          Case m_strSeventhIP
            oConnInfo.strIPAddress1 = m_strSeventhIP
            oConnInfo.strIPAddress2 = m_strEighthIP
            oConnInfo.strIPAddress3 = m_strNinthIP
            oConnInfo.strIPAddress4 = m_strTenthIP
            oConnInfo.strIPAddress5 = m_strFirstIP
            oConnInfo.strIPAddress6 = m_strSecondIP
            oConnInfo.strIPAddress7 = m_strThirdIP
            oConnInfo.strIPAddress8 = m_strFourthIP
            oConnInfo.strIPAddress9 = m_strFifthIP
            oConnInfo.strIPAddress10 = m_strSixthIP

            oConnInfo.lIPPortNo1 = m_lSeventhPort
            oConnInfo.lIPPortNo2 = m_lEighthPort
            oConnInfo.lIPPortNo3 = m_lNinthPort
            oConnInfo.lIPPortNo4 = m_lTenthPort
            oConnInfo.lIPPortNo5 = m_lFirstPort
            oConnInfo.lIPPortNo6 = m_lSecondPort
            oConnInfo.lIPPortNo7 = m_lThirdPort
            oConnInfo.lIPPortNo8 = m_lFourthPort
            oConnInfo.lIPPortNo9 = m_lFifthPort
            oConnInfo.lIPPortNo10 = m_lSixthPort
          Case m_strEighthIP
            oConnInfo.strIPAddress1 = m_strEighthIP
            oConnInfo.strIPAddress2 = m_strNinthIP
            oConnInfo.strIPAddress3 = m_strTenthIP
            oConnInfo.strIPAddress4 = m_strFirstIP
            oConnInfo.strIPAddress5 = m_strSecondIP
            oConnInfo.strIPAddress6 = m_strThirdIP
            oConnInfo.strIPAddress7 = m_strFourthIP
            oConnInfo.strIPAddress8 = m_strFifthIP
            oConnInfo.strIPAddress9 = m_strSixthIP
            oConnInfo.strIPAddress10 = m_strSeventhIP

            oConnInfo.lIPPortNo1 = m_lEighthPort
            oConnInfo.lIPPortNo2 = m_lNinthPort
            oConnInfo.lIPPortNo3 = m_lTenthPort
            oConnInfo.lIPPortNo4 = m_lFirstPort
            oConnInfo.lIPPortNo5 = m_lSecondPort
            oConnInfo.lIPPortNo6 = m_lThirdPort
            oConnInfo.lIPPortNo7 = m_lFourthPort
            oConnInfo.lIPPortNo8 = m_lFifthPort
            oConnInfo.lIPPortNo9 = m_lSixthPort
            oConnInfo.lIPPortNo10 = m_lSeventhPort
          Case m_strNinthIP
            oConnInfo.strIPAddress1 = m_strNinthIP
            oConnInfo.strIPAddress2 = m_strTenthIP
            oConnInfo.strIPAddress3 = m_strFirstIP
            oConnInfo.strIPAddress4 = m_strSecondIP
            oConnInfo.strIPAddress5 = m_strThirdIP
            oConnInfo.strIPAddress6 = m_strFourthIP
            oConnInfo.strIPAddress7 = m_strFifthIP
            oConnInfo.strIPAddress8 = m_strSixthIP
            oConnInfo.strIPAddress9 = m_strSeventhIP
            oConnInfo.strIPAddress10 = m_strEighthIP

            oConnInfo.lIPPortNo1 = m_lNinthPort
            oConnInfo.lIPPortNo2 = m_lTenthPort
            oConnInfo.lIPPortNo3 = m_lFirstPort
            oConnInfo.lIPPortNo4 = m_lSecondPort
            oConnInfo.lIPPortNo5 = m_lThirdPort
            oConnInfo.lIPPortNo6 = m_lFourthPort
            oConnInfo.lIPPortNo7 = m_lFifthPort
            oConnInfo.lIPPortNo8 = m_lSixthPort
            oConnInfo.lIPPortNo9 = m_lSeventhPort
            oConnInfo.lIPPortNo10 = m_lEighthPort
          Case m_strTenthIP
            oConnInfo.strIPAddress1 = m_strTenthIP
            oConnInfo.strIPAddress2 = m_strFirstIP
            oConnInfo.strIPAddress3 = m_strSecondIP
            oConnInfo.strIPAddress4 = m_strThirdIP
            oConnInfo.strIPAddress5 = m_strFourthIP
            oConnInfo.strIPAddress6 = m_strFifthIP
            oConnInfo.strIPAddress7 = m_strSixthIP
            oConnInfo.strIPAddress8 = m_strSeventhIP
            oConnInfo.strIPAddress9 = m_strEighthIP
            oConnInfo.strIPAddress10 = m_strNinthIP

            oConnInfo.lIPPortNo1 = m_lTenthPort
            oConnInfo.lIPPortNo2 = m_lFirstPort
            oConnInfo.lIPPortNo3 = m_lSecondPort
            oConnInfo.lIPPortNo4 = m_lThirdPort
            oConnInfo.lIPPortNo5 = m_lFourthPort
            oConnInfo.lIPPortNo6 = m_lFifthPort
            oConnInfo.lIPPortNo7 = m_lSixthPort
            oConnInfo.lIPPortNo8 = m_lSeventhPort
            oConnInfo.lIPPortNo9 = m_lEighthPort
            oConnInfo.lIPPortNo10 = m_lNinthPort
          Case Else
            ' The current fallback IP is not one of the alternate addresses
            ' so set back to default values
            oConnInfo.strIPAddress1 = m_strFirstIP
            ' An empty current fallback address, as left by ResetFallbackSettings, also lands here
            ' because blank slots were filled with the first address, so while fallback is enabled
            ' each such call rewrites the file again.
            oConnInfo.strIPAddress2 = m_strSecondIP
            oConnInfo.strIPAddress3 = m_strThirdIP
            oConnInfo.strIPAddress4 = m_strFourthIP
            oConnInfo.strIPAddress5 = m_strFifthIP
            oConnInfo.strIPAddress6 = m_strSixthIP
            oConnInfo.strIPAddress7 = m_strSeventhIP
            oConnInfo.strIPAddress8 = m_strEighthIP
            oConnInfo.strIPAddress9 = m_strNinthIP
            oConnInfo.strIPAddress10 = m_strTenthIP
            oConnInfo.lIPPortNo1 = m_lFirstPort
            oConnInfo.lIPPortNo2 = m_lSecondPort
            oConnInfo.lIPPortNo3 = m_lThirdPort
            oConnInfo.lIPPortNo4 = m_lFourthPort
            oConnInfo.lIPPortNo5 = m_lFifthPort
            oConnInfo.lIPPortNo6 = m_lSixthPort
            oConnInfo.lIPPortNo7 = m_lSeventhPort
            oConnInfo.lIPPortNo8 = m_lEighthPort
            oConnInfo.lIPPortNo9 = m_lNinthPort
            oConnInfo.lIPPortNo10 = m_lTenthPort
            ' Reset to default values
            ResetFallbackSettings()
        End Select
      Else
        ' Fallback off or allowance used up: the configured order is returned and
        ' ResetFallbackSettings clears any stored fallback, which does nothing when fallback is
        ' disabled.
        oConnInfo.strIPAddress1 = m_strFirstIP
        oConnInfo.strIPAddress2 = m_strSecondIP
        oConnInfo.strIPAddress3 = m_strThirdIP
        oConnInfo.strIPAddress4 = m_strFourthIP
        oConnInfo.strIPAddress5 = m_strFifthIP
        oConnInfo.strIPAddress6 = m_strSixthIP
        oConnInfo.strIPAddress7 = m_strSeventhIP
        oConnInfo.strIPAddress8 = m_strEighthIP
        oConnInfo.strIPAddress9 = m_strNinthIP
        oConnInfo.strIPAddress10 = m_strTenthIP

        oConnInfo.lIPPortNo1 = m_lFirstPort
        oConnInfo.lIPPortNo2 = m_lSecondPort
        oConnInfo.lIPPortNo3 = m_lThirdPort
        oConnInfo.lIPPortNo4 = m_lFourthPort
        oConnInfo.lIPPortNo5 = m_lFifthPort
        oConnInfo.lIPPortNo6 = m_lSixthPort
        oConnInfo.lIPPortNo7 = m_lSeventhPort
        oConnInfo.lIPPortNo8 = m_lEighthPort
        oConnInfo.lIPPortNo9 = m_lNinthPort
        oConnInfo.lIPPortNo10 = m_lTenthPort
        ' Reset to default values
        ResetFallbackSettings()
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' When fallback is enabled, rewrites ipfallback.xml with the limit kept and the address and
  ''' count cleared, then clears the same values in memory; when disabled it changes nothing. It has
  ''' no Catch of its own, so a write failure goes to the caller; the callers here all wrap it in
  ''' Try.
  ''' </summary>
  Public Sub ResetFallbackSettings()
    Dim vXmlSerializer As XmlSerializer
    vXmlSerializer = New XmlSerializer(GetType(TIPFallback))
    Dim vTextWriter As TextWriter
    Dim ipfb As New TIPFallback

    If m_bIPFallbackEnabled = True Then

      ' Enabled is written as True because this branch only runs when it already is, and the limit
      ' is copied from memory so it survives the rewrite.
      ipfb.Enabled = True
      ipfb.CurrentTransactionCount = 0
      ipfb.IpAddress = ""
      ipfb.MaxTransactions = m_lMaxFallbackTransactions

      vTextWriter = File.CreateText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
      Try
        vXmlSerializer.Serialize(vTextWriter, ipfb)
      Finally
        vTextWriter.Close()
      End Try
      ' Memory is cleared only after the write, so if the write throws the old address and count
      ' stay in effect.
      m_lCurrentFallbackTransactions = 0
      m_strCurrentFallbackIP = ""
    End If
  End Sub

  ''' <summary>
  ''' Adds one to the transaction count of the current fallback and saves it, but only while
  ''' fallback is enabled and the address in use is not the first slot. The stored count is replaced
  ''' by the in-memory count plus one rather than incremented, so memory decides; e.g. memory 2 and
  ''' file 7 give 3 in both. Errors are swallowed.
  ''' </summary>
  Public Sub IncrementFallbackCounter()
    Dim vXmlSerializer As XmlSerializer
    vXmlSerializer = New XmlSerializer(GetType(TIPFallback))
    Dim vTextReader As TextReader
    Dim vTextWriter As TextWriter
    Dim ipfb As New TIPFallback

    Try
      ' Until SetConnectionDetails has run the address in use is empty, which differs from any
      ' non-empty first address, so the count still advances.
      If (m_bIPFallbackEnabled = True And
          m_strIPAddressInUse <> m_strFirstIP) Then

        vTextReader = File.OpenText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
        Try
          ipfb = CType(vXmlSerializer.Deserialize(vTextReader), TIPFallback)
        Finally
          vTextReader.Close()
        End Try

        ' The file is read first so that Enabled, MaxTransactions and IpAddress are written back
        ' unchanged beside the new count.
        vTextWriter = File.CreateText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
        Try
          ' The counter grows in memory before the write; if serialisation fails, memory is one
          ' ahead of the file.
          m_lCurrentFallbackTransactions = m_lCurrentFallbackTransactions + 1
          ipfb.CurrentTransactionCount = m_lCurrentFallbackTransactions
          vXmlSerializer.Serialize(vTextWriter, ipfb)
        Finally
          vTextWriter.Close()
        End Try
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Records the address actually used. A non-first address that differs from the current fallback
  ''' becomes the new fallback with its count at zero, in file and memory; the first address resets
  ''' fallback; repeating the current fallback changes nothing, so its count keeps running. E.g.
  ''' first A, fallback B: using C stores C at 0, using B keeps the count, using A clears it.
  ''' </summary>
  Public Sub SetConnectionDetails(strIPAddress As String)
    Dim vXmlSerializer As XmlSerializer
    vXmlSerializer = New XmlSerializer(GetType(TIPFallback))
    Dim vTextReader As TextReader
    Dim vTextWriter As TextWriter
    Dim ipfb As New TIPFallback

    Try
      m_strIPAddressInUse = strIPAddress
      If (m_bIPFallbackEnabled = True And
          m_strIPAddressInUse <> m_strFirstIP And
          m_strCurrentFallbackIP <> m_strIPAddressInUse) Then
        ' here we load the ipfallback.xml file with this information and store it for managing... throughout POS usage only.  
        ' upon close this resets to default values and stores the default value in the ipfallback.xml file.
        vTextReader = File.OpenText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
        Try
          ipfb = CType(vXmlSerializer.Deserialize(vTextReader), TIPFallback)
        Finally
          vTextReader.Close()
        End Try

        ' Only the address and count change; the enable flag and limit are written back as read.
        vTextWriter = File.CreateText(m_strConfigFileLoc & FILENAME_IPFALLBACK)
        Try
          ipfb.IpAddress = m_strIPAddressInUse
          ipfb.CurrentTransactionCount = 0
          vXmlSerializer.Serialize(vTextWriter, ipfb)
        Finally
          vTextWriter.Close()
        End Try
        ' Memory is updated after the write, so a failed write leaves the previous fallback in
        ' force while the address in use already holds the new one.
        m_lCurrentFallbackTransactions = 0
        m_strCurrentFallbackIP = m_strIPAddressInUse
      ElseIf m_strIPAddressInUse = m_strFirstIP Then
        ' Switch back to main IP
        ResetFallbackSettings()
      End If
    Catch ex As Exception
    End Try
  End Sub

End Class
