' Supplies shared helpers in two classes. VB6Wrapper gives classic VB string and date functions,
' with 1-based positions and some out-of-range cases returning empty strings, by calling .NET
' String methods or the Microsoft.VisualBasic functions. Win32Utils calls user32 to make a window
' topmost and to keep a ListView's horizontal scroll position. A caller saves that position with
' StoreHScrollValue before changing columns, then passes it to RecoverHorizontalScroll, which
' scrolls back while repainting is locked.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class VB6Wrapper

  Public Shared Function Right(inputString As String, extractCharacterCount As Integer) As String
    ' Right("abc", 2) gives "bc", but a count longer than the input gives an empty string, not the
    ' whole input.
    If inputString.Length >= extractCharacterCount Then
      Return inputString.Substring(inputString.Length - extractCharacterCount, extractCharacterCount)
    Else
      Return ""
    End If
  End Function

  Public Shared Function Replace(inputString As String, findString As String, replaceString As String) As String
    Return inputString.Replace(findString, replaceString)
  End Function

  Public Shared Function LCase(inputString As String) As String
    Return inputString.ToLower()
  End Function

  Public Shared Function UCase(inputString As String) As String
    Return inputString.ToUpper()
  End Function

  Public Shared Function Trim(inputString As String) As String
    Return inputString.Trim()
  End Function

  ''' <summary>
  ''' The default count of -1 means everything from the 1-based start to the end.
  ''' </summary>
  Public Shared Function Mid(inputString As String, extractFromPosition As Integer, Optional extractCharacterCount As Integer = -1) As String
    Try
      If extractCharacterCount = -1 Then
        Return inputString.Substring(extractFromPosition - 1)
      End If
      Return inputString.Substring(extractFromPosition - 1, extractCharacterCount)
    Catch ex As ArgumentOutOfRangeException
      If extractFromPosition - 1 >= inputString.Length Then Return ""
      Return inputString.Substring(extractFromPosition - 1)
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function Instr(inputString As String, findString As String) As Integer
    ' IndexOf returns -1 when there is no match, so the result is 0. A match at index 0 gives 1,
    ' and Instr("abc", "c") gives 3.
    Return inputString.IndexOf(findString) + 1
  End Function

  Public Shared Function Instr(lOffset As Integer, inputString As String, findString As String) As Integer
    Try
      ' lOffset is 1-based like the result. An exception, such as an offset past the end, reaches
      ' no Return, so the Integer default 0 comes back, the same as no match.
      Return inputString.IndexOf(findString, lOffset - 1) + 1
    Catch ex As Exception
    End Try
  End Function

  Public Shared Function Len(inputString As String) As Integer
    Return inputString.Length
  End Function

  ''' <summary>
  ''' Both arguments are evaluated by the caller before the choice, unlike an If operator.
  ''' </summary>
  Public Shared Function Iif(result As Boolean, trueObject As String, falseObject As String) As String
    If (result = True) Then
      Return trueObject
    Else
      Return falseObject
    End If
  End Function

  Public Shared Function Iif(result As Boolean, trueObject As Boolean, falseObject As Boolean) As Boolean
    If (result = True) Then
      Return trueObject
    Else
      Return falseObject
    End If
  End Function

  Public Shared Function Iif(result As Boolean, trueObject As Integer, falseObject As Integer) As Integer
    If (result = True) Then
      Return trueObject
    Else
      Return falseObject
    End If
  End Function

  Public Shared Function Left(inputString As String, extractCharacterCount As Integer) As String
    ' Math.Min clamps the count, so Left("abc", 5) returns "abc".
    Return inputString.Substring(0, Math.Min(extractCharacterCount, inputString.Length))
  End Function

  Public Shared Function Chr(asciiCode As Int16) As String
    Return (Convert.ToChar(asciiCode))
  End Function

  Public Shared Function Asc(inputCharacter As String) As Integer
    Dim tmp() As Byte
    ' Encoding.ASCII turns a non-ASCII first character into '?', so such input gives 63.
    tmp = System.Text.Encoding.ASCII.GetBytes(inputCharacter.Substring(0, 1))
    Return tmp(0)
  End Function

  Public Shared Function LTrim(inputString As String) As String
    Return Strings.LTrim(inputString)
  End Function

  Public Shared Function Format(expression As Object, style As String) As String
    Return Strings.Format(expression, style)
  End Function

  Public Shared Function IsNumeric(expression As Object) As Boolean
    Return Information.IsNumeric(expression)
  End Function

  Public Shared Function DateSerial(year As Integer, month As Integer, day As Integer) As Date
    Return DateAndTime.DateSerial(year, month, day)
  End Function

  Public Shared Function Today() As Date
    Return DateAndTime.Today
  End Function

  Public Shared Function Year(dateValue As Date) As Integer
    Return dateValue.Year
  End Function

  Public Shared Function Month(dateValue As Date) As Integer
    Return dateValue.Month
  End Function

End Class

Public Class Win32Utils
  <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
  Private Shared Function SetWindowPos(
    ByVal hwnd As Integer,
    ByVal hWndInsertAfter As Integer,
    ByVal x As Integer,
    ByVal y As Integer,
    ByVal cx As Integer,
    ByVal cy As Integer,
    ByVal wFlags As Integer
  ) As Integer

  End Function
  ''' <summary>
  ''' Together these flags equal 3, so SetWindowPos keeps the current position and size and only
  ''' changes the z-order.
  ''' </summary>
  Private Const SwpNoMove As Short = &H2S
  Private Const SwpNoSize As Short = &H1S
  ''' <summary>
  ''' Passed as hWndInsertAfter, -1 puts the window above every window that is not topmost.
  ''' </summary>
  Private Const HwndTopMost As Short = -1

  Public Shared Sub SetTopMostWindow(ByVal windowHandle As Integer)
    SetWindowPos(windowHandle, HwndTopMost, 0, 0, 0, 0, SwpNoMove Or SwpNoSize)
  End Sub

  <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
  Private Shared Function GetScrollPos(ByVal hWnd As IntPtr,
    ByVal nBar As Integer) As Integer

  End Function

  <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
  Private Shared Function LockWindowUpdate(ByVal Handle As IntPtr) As Boolean

  End Function

  ''' <summary>
  ''' For GetScrollPos, this selects the window's standard horizontal scroll bar.
  ''' </summary>
  Private Const SBS_HORZ As Integer = 0 'Horizontal scroll bar
  Private Const LVM_FIRST As Integer = &H1000
  ''' <summary>
  ''' This message scrolls by wParam pixels horizontally and lParam pixels vertically.
  ''' </summary>
  Private Const LVM_SCROLL As Integer = (LVM_FIRST + 20)

  Public Shared Sub StoreHScrollValue(ByVal listview1 As ListView, ByRef hScrollValue As Integer)
    ' The value goes back through the ByRef parameter for a later RecoverHorizontalScroll call.
    hScrollValue = GetScrollPos(listview1.Handle, SBS_HORZ)
  End Sub

  Public Shared Sub RecoverHorizontalScroll(ByVal listview1 As ListView, ByVal hScrollValue As Integer)
    Dim result As Boolean
    'This call temporarily disables all window updates in that control, stopping
    'it from repainting every single column insertion/column width change.
    LockWindowUpdate(listview1.Handle)

    'Find the difference to the desired column 2 position after auto-size
    Dim nDeltaX As Integer
    ' If 120 was stored and auto-size reset the position to 0, the delta is 120 and the list
    ' scrolls right. A negative delta scrolls left.
    nDeltaX = hScrollValue - GetScrollPos(listview1.Handle, SBS_HORZ)
    'This call scrolls the listview1 horizontally, either left or right.
    result = SendMessage(listview1.Handle, LVM_SCROLL, nDeltaX, 0)
    'Renabled window updates
    LockWindowUpdate(IntPtr.Zero)

  End Sub

  <DllImport("user32.dll")>
  Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As Int32, ByVal lParam As Int32) As Boolean
  End Function

End Class
