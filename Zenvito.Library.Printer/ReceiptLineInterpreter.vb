' Turns one receipt line written with markup tags into a queue of LineAction objects and strips
' those tags from the caller's string through ByRef. InterpretLine checks the tags in a fixed
' order and appends one action per tag found. It then reverses the whole list, so the last tag
' checked is read first. Callers pull actions with GetNextAction until it returns Nothing. They
' call ResetLastAction before the next line; otherwise actions from earlier lines stay in the list
' and are reordered again by each later reversal.
Option Strict On
Option Explicit On

Imports Zenvito.Library.Common

Public Class ReceiptLineInterpreter
#Region " Member Varaibles "
    ''' <summary>
    ''' Actions for the line being printed, in the order GetNextAction hands them out.
    ''' </summary>
    Private _nextAction As System.Collections.Generic.List(Of LineAction) = New List(Of LineAction)
    ''' <summary>
    ''' Index of the next action GetNextAction returns.
    ''' </summary>
    Private _lastAction As Integer
    ''' <summary>
    ''' Receives logging details when a Nothing line is passed.
    ''' </summary>
    Private _errorInfo As ErrorInfo = New ErrorInfo
#End Region

    ''' <summary>
    ''' Returns 1 on every path, including Nothing input and a caught exception, so failures show
    ''' only in the log.
    ''' </summary>
    Public Function InterpretLine(ByRef receiptLine As String) As Integer
        Const FUNCTION_RETURN_FAILURE = 0
        Const FUNCTION_RETURN_SUCCESS = 1

        Dim Action As LineAction = Nothing
        Dim IsTag As Boolean

        Try

            If receiptLine Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", FUNCTION_RETURN_FAILURE, _errorInfo)
            Else

                ' A whitespace-only line queues a BlankLine action; the tag checks below still run
                ' but find nothing.
                If receiptLine.Trim = "" Then
                    Action = New LineAction
                    Action.BlankLine = True
                    _nextAction.Add(Action)
                End If

                If receiptLine.Contains("<CENTER>") Then
                    receiptLine = receiptLine.Replace("<CENTER>", "")
                    receiptLine = receiptLine.Replace("</CENTER>", "")

                    Action = New LineAction
                    Action.Centre = True
                    _nextAction.Add(Action)
                End If

                If receiptLine.Contains("<C>") Then
                    receiptLine = receiptLine.Replace("<C>", "")
                    receiptLine = receiptLine.Replace("</C>", "")

                    Action = New LineAction
                    Action.Centre = True
                    _nextAction.Add(Action)
                End If

                ' Queues Centre before Inverse; after the final reversal the Inverse action is
                ' read first. For example, "<I>TOTAL</I>" gives [Centre, Inverse], which is then
                ' read as Inverse, Centre.
                If receiptLine.Contains("<INVERSE>") Then
                    Action = New LineAction
                    Action.Centre = True
                    _nextAction.Add(Action)

                    receiptLine = receiptLine.Replace("<INVERSE>", "")
                    receiptLine = receiptLine.Replace("</INVERSE>", "")

                    Action = New LineAction
                    Action.Inverse = True
                    _nextAction.Add(Action)
                End If

                If receiptLine.Contains("<I>") Then
                    Action = New LineAction
                    Action.Centre = True
                    _nextAction.Add(Action)

                    receiptLine = receiptLine.Replace("<I>", "")
                    receiptLine = receiptLine.Replace("</I>", "")

                    Action = New LineAction
                    Action.Inverse = True
                    _nextAction.Add(Action)
                End If

                ' Example: "<B>TOTAL 5.00</B>" loses "<B>" and becomes "TOTAL 5.00</B>". Its first
                ' ">" is at position 14, equal to its length, so IsTag stays False. Removing
                ' "</B>" leaves 10 characters and a Bold action is queued.
                If receiptLine.Contains("<BOLD>") OrElse receiptLine.Contains("<B>") Then
                    Action = New LineAction

                    ' Leading spaces are trimmed only when the line does not start with a tag;
                    ' trailing spaces are always trimmed, so the closing tag can sit at the very
                    ' end.
                    If Not receiptLine.IndexOf("<") = 0 Then
                        receiptLine = receiptLine.TrimStart()
                    End If

                    receiptLine = receiptLine.TrimEnd()

                    If receiptLine.Contains("<BOLD>") Then
                        receiptLine = receiptLine.Replace("<BOLD>", "")
                    ElseIf receiptLine.Contains("<B>") Then
                        ' Only one opening form is removed; <BOLD> takes precedence when both
                        ' appear.
                        receiptLine = receiptLine.Replace("<B>", "")
                    End If

                    If receiptLine.Length > 1 Then
                        Action.Bold = True
                    End If

                    ' InStr is 1-based and returns 0 when no ">" exists, so IsTag becomes True
                    ' unless the first ">" is the last character. For example, "<B>TOTAL" with no
                    ' closing tag has its tag stripped but queues no Bold action.
                    If Not (InStr(receiptLine, ">") = receiptLine.Length) Then
                        IsTag = True
                    End If

                    If receiptLine.Contains("</BOLD>") Then
                        receiptLine = receiptLine.Replace("</BOLD>", "")
                    ElseIf receiptLine.Contains("</B>") Then
                        receiptLine = receiptLine.Replace("</B>", "")
                    End If

                    ' The action is queued only here, so the Bold set earlier matters only when
                    ' this test also passes.
                    If receiptLine.Length > 1 AndAlso IsTag = False Then
                        Action.Bold = True
                        _nextAction.Add(Action)
                    End If
                End If

                ' Works like the bold block without the IsTag test. "<T>X</T>" reduces to "X",
                ' which is one character long, so no Tall action is queued.
                If receiptLine.Contains("<TALL>") OrElse receiptLine.Contains("<T>") Then
                    Action = New LineAction

                    If Not receiptLine.IndexOf("<") = 0 Then
                        receiptLine = receiptLine.TrimStart()
                    End If

                    receiptLine = receiptLine.TrimEnd()

                    If receiptLine.Contains("<TALL>") Then
                        receiptLine = receiptLine.Replace("<TALL>", "")
                    ElseIf receiptLine.Contains("<T>") Then
                        receiptLine = receiptLine.Replace("<T>", "")
                    End If

                    If receiptLine.Length > 1 Then
                        Action.Tall = True
                    End If

                    If receiptLine.Contains("</TALL>") Then
                        receiptLine = receiptLine.Replace("</TALL>", "")
                    ElseIf receiptLine.Contains("</T>") Then
                        receiptLine = receiptLine.Replace("</T>", "")
                    End If

                    If receiptLine.Length > 1 Then
                        Action.Tall = True
                        _nextAction.Add(Action)
                    End If
                End If


                If receiptLine.Contains("<INTENCITY>") Then
                    receiptLine = receiptLine.Replace("<INTENCITY>", "")
                    receiptLine = receiptLine.Replace("</INTENCITY>", "")

                    Action = New LineAction
                    Action.Intencity = True
                    _nextAction.Add(Action)
                End If

                If receiptLine.Contains("<BC>") Then
                    receiptLine = receiptLine.Replace("<BC>", "")
                    receiptLine = receiptLine.Replace("</BC>", "")

                    Action = New LineAction
                    Action.Barcode1 = True
                    _nextAction.Add(Action)
                End If

                If receiptLine.Contains("<BC2>") Then
                    receiptLine = receiptLine.Replace("<BC2>", "")
                    receiptLine = receiptLine.Replace("</BC2>", "")

                    Action = New LineAction
                    Action.Barcode2 = True
                    _nextAction.Add(Action)
                End If

                If receiptLine.Contains("<IMG>") Then
                    receiptLine = receiptLine.Replace("<IMG>", "")
                    receiptLine = receiptLine.Replace("</IMG>", "")

                    Action = New LineAction
                    Action.Image = True
                    _nextAction.Add(Action)
                End If

                ' <TearOff> has no closing tag, so only the opening tag is removed before the
                ' CutPaper action is queued.
                If receiptLine.Contains("<TearOff>") Then
                    receiptLine = receiptLine.Replace("<TearOff>", "")

                    Action = New LineAction
                    Action.CutPaper = True
                    _nextAction.Add(Action)
                End If

                ' Shop-copy markers are removed from the text without queuing any action.
                If receiptLine.Contains("<ShopCopy>") Then
                    receiptLine = receiptLine.Replace("<ShopCopy>", "")
                End If

                If receiptLine.Contains("</ShopCopy>") Then
                    receiptLine = receiptLine.Replace("</ShopCopy>", "")
                End If

                If receiptLine.Contains("<EXTEND>") Then
                    receiptLine = receiptLine.Replace("<EXTEND>", "")
                    receiptLine = receiptLine.Replace("</EXTEND>", "")

                    Action = New LineAction
                    Action.ExtendField = True
                    _nextAction.Add(Action)
                End If

                ' Reverses only when more than one action exists. The reversal covers every action
                ' still in the list, including any left from earlier lines.
                If _nextAction.Count > 1 Then
                    _nextAction.Reverse()
                End If

            End If

        Catch ex As Exception

        End Try

        Return FUNCTION_RETURN_SUCCESS
    End Function

    ''' <summary>
    ''' Returns the action at the read position, or Nothing once the position passes the end. The
    ''' position advances on every call, so further calls keep returning Nothing until
    ''' ResetLastAction.
    ''' </summary>
    Public Function GetNextAction() As LineAction
        Dim Action As LineAction = Nothing

        If _nextAction IsNot Nothing AndAlso _nextAction.Count > _lastAction AndAlso _nextAction(_lastAction) IsNot Nothing Then
            Action = _nextAction(_lastAction)
        End If

        _lastAction += 1

        Return Action
    End Function

    ''' <summary>
    ''' Replaces the list with an empty one and rewinds the read position; always returns 0.
    ''' </summary>
    Public Function ResetLastAction() As Integer
        _lastAction = 0
        _nextAction = Nothing
        _nextAction = New List(Of LineAction)

        Return 0
    End Function
End Class
