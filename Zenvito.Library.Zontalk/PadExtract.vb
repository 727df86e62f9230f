' Fixed-width field helpers. PadString fits a string to an exact length, either by cutting it or
' by padding it with spaces or zeros on one side. ExtractData copies characters from a packet
' until it meets a terminator or reaches a length limit. StripPadding removes padding of the kind
' named by a PADDING value, so passing StripPadding the same PADDING that PadString used recovers
' the text. All three methods return an empty string when a runtime error is raised.
Imports Zenvito.Library.Common

Public Class PadExtract

#Region "Member Declarations"

  ''' <summary>
  ''' LJ values keep the text first and append the padding; RJ values put the padding before the
  ''' text. ZERO values pad with "0" and SPC values pad with spaces.
  ''' </summary>
  Public Enum PADDING As Integer
    LJ_ZERO
    LJ_SPC
    RJ_ZERO
    RJ_SPC
  End Enum

#End Region

#Region "Public Methods"

  Public Function PadString(ByVal strbuf As String, ByRef iPad As PADDING, ByRef lMaxLen As Integer) As String
    '-----------------------------------------------------
    'Purpose : Parses out the element from the string
    'Inputs  : Buffer
    'Outputs : 
    '-----------------------------------------------------
    Dim lPos As Integer
    Dim strPad As String


    Const FUNCTION_NAME As String = "PadExtract::PadString"

    On Error GoTo ErrorHandler

    ' Input at or over the limit is cut to its first lMaxLen characters. For example, "123456"
    ' with lMaxLen 4 gives "1234", and a limit of 0 gives "".
    If Len(strbuf) >= lMaxLen Then
      PadString = Mid(strbuf, 1, lMaxLen)
      Exit Function
    End If

    strPad = ""
    ' Builds lMaxLen - Len(strbuf) pad characters. For example, "42" with lMaxLen 5 and RJ_ZERO
    ' builds "000" and returns "00042".
    For lPos = 1 To (lMaxLen - Len(strbuf))
      strPad = strPad & IIf(iPad = PADDING.LJ_SPC Or iPad = PADDING.RJ_SPC, " ", "0")
    Next

    If iPad = PADDING.LJ_SPC Or iPad = PADDING.LJ_ZERO Then
      PadString = strbuf & strPad
    Else : PadString = strPad & strbuf
    End If
    Exit Function

  ErrorHandler:
    PadString = ""
    Exit Function
  End Function

  Public Function ExtractData(ByVal strPacket As String, ByVal lStart As Integer, ByVal iCh As Short, ByVal lMaxLen As Integer) As String
    '-----------------------------------------------------
    'Purpose : Parses out the element from the string
    'Inputs  : Buffer
    'Outputs : 
    '-----------------------------------------------------
    Dim lEnd As Boolean
    Dim iValue As Short
    Dim lPos As Integer
    Dim strBuffer As String

    Const FUNCTION_NAME As String = "PadExtract::ExtractData"

    On Error GoTo ErrorHandler

    strBuffer = ""
    lEnd = False
    lPos = 1
    ' lStart is 1-based. At most lMaxLen positions are read, and the terminator counts toward that
    ' limit but is not copied. For example, "AB|C" with "|" as iCh returns "AB".
    Do While Not lEnd And lPos <= lMaxLen
      ' Reading past the end of the packet makes Asc fail on the empty Mid result, so the handler
      ' discards the characters collected so far and returns "".
      iValue = Asc(Mid(strPacket, lStart, 1))
      If (iValue = iCh) Then  'Terminating Character
        lEnd = True
      Else
        strBuffer = strBuffer & Chr(iValue)
      End If
      lStart = lStart + 1
      lPos = lPos + 1
    Loop

    ExtractData = strBuffer
    Exit Function

  ErrorHandler:
    ExtractData = ""
    Exit Function
  End Function

  Public Function StripPadding(ByRef iPad As PADDING, ByVal strbuf As String) As String
    '-----------------------------------------------------
    'Purpose : Parses out the element from the string
    'Inputs  : Buffer
    'Outputs : 
    '-----------------------------------------------------
    Dim lPos As Integer
    Dim lEnd As Boolean

    Const FUNCTION_NAME As String = "PadExtract::StripPadding"

    On Error GoTo ErrorHandler

    ' RTrim and LTrim also remove spaces that belonged to the original text.
    Select Case iPad
      Case PADDING.LJ_SPC
        StripPadding = RTrim(strbuf)
      Case PADDING.RJ_SPC
        StripPadding = LTrim(strbuf)
      Case PADDING.LJ_ZERO
        lEnd = False
        lPos = Len(strbuf)
        ' Scans back past trailing "0"s, and lPos ends one before the first non-zero character.
        ' For example, "120" gives "12". An all-zero input such as "000" ends with lPos 0 and
        ' keeps a single "0".
        Do While lPos >= 1 And Not lEnd
          If Mid(strbuf, lPos, 1) <> "0" Then
            lEnd = True
          End If
          lPos = lPos - 1
        Loop
        StripPadding = Mid(strbuf, 1, lPos + 1)

      Case PADDING.RJ_ZERO
        lEnd = False
        lPos = 1
        ' Scans forward past leading "0"s. For example, "00042" stops with lPos 5 and gives "42",
        ' while "000" keeps "0". An empty input makes Mid start at 0, which raises an error, so ""
        ' is returned.
        Do While lPos <= Len(strbuf) And Not lEnd
          If Mid(strbuf, lPos, 1) <> "0" Then
            lEnd = True
          End If
          lPos = lPos + 1
        Loop
        StripPadding = Mid(strbuf, lPos - 1)

      Case Else
        StripPadding = ""
    End Select

    Exit Function

  ErrorHandler:
    StripPadding = ""
    Exit Function
  End Function

#End Region

End Class
