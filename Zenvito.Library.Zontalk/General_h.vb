' Holds project-wide shared definitions. These are structures for serial or modem settings, for
' file or directory selection and for values passed between forms, each with one module-level
' instance. It also declares two Win32 API imports and ASCII control-character codes as Short
' constants. Module members are visible everywhere without qualification, so the instances act as
' shared mutable state that any code can read or overwrite.
Option Strict Off
Option Explicit On
Public Module General_h

    Public Structure COMMS_PARMSTRUCT
        Dim iPortNumber As Short
        Dim lBaudRate As Integer
        Dim strParity As String
        Dim iDatabits As Short
        Dim dStopbit As Double
        Dim iFlowControl As Short
        Dim strResetString As String
        Dim dResetTimeout As Double
        Dim dDialTimeout As Double
        Dim iDialType As Short
        Dim strHangupString As String
        Dim dHangupTimeout As Double
        Dim bSerial As Boolean
        ''' <summary>
        ''' Dim fields in a Structure are already Public, so every field here is equally accessible.
        ''' </summary>
        Public bSave As Boolean
    End Structure
    ''' <summary>
    ''' ANSI import: lpBuffer must be preallocated to nSize characters; the return is the copied
    ''' length, or the needed size if too small, and 0 on failure.
    ''' </summary>
    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    ''' <summary>
    ''' Returns the matching top-level window handle, or 0 when none matches.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Structure INTERFORMSTRUCT
        Public ID1 As Integer
        Public ID2 As Integer
        Public Str1 As String
        Public Str2 As String
        Public Bool As Boolean
    End Structure
    Public gInterFormStruct As INTERFORMSTRUCT


    Public gCommsStruct As COMMS_PARMSTRUCT
    Public Structure FILEDIRSELECTION
        Dim strFileName As String
        Dim strPath As String
        Dim strDlgBoxTitle As String
        Dim iID As Short
    End Structure

    Public SelectFileDir As FILEDIRSELECTION

    Public Const LF As Short = 10
    Public Const CR As Short = 13
    Public Const NUL As Short = 0
    Public Const SOH As Short = 1
    Public Const STX As Short = 2
    Public Const ETX As Short = 3
    Public Const EOT As Short = 4
    Public Const ENQ As Short = 5
    Public Const ACK As Short = 6
    Public Const BEL As Short = 7
    Public Const BS As Short = 8
    Public Const RET As Short = 13
    Public Const DLE As Short = 16
    Public Const FS As Short = 28
    Public Const US As Short = 31
    Public Const NAK As Short = 21
    Public Const XON As Short = 17
    Public Const XOFF As Short = 19
    Public Const ESC As Short = 27
    Public Const RS As Short = 30
    Public Const SYN As Short = 22

End Module
