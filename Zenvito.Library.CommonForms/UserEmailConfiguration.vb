' Keeps a list of email addresses for each user in an XML file shaped as root/User[@Id]/Email/Id,
' and mirrors the list in an in-memory array. To save, callers add addresses with AddField
' (InitFields clears them first) and then call SaveConfiguration, which loads or creates the file,
' adds the User node if it is absent and appends only addresses not already stored.
' ReadConfiguration loads the file and refills the array from the user's Id nodes, which
' lNoEmailAddress and GetEmailAddress then expose. DeleteFieldNodes works on the document loaded
' by an earlier call on this instance and does not reload the file. Every XPath query quotes its
' values through XPathLiteral.
Imports System
Imports System.Xml
Imports Zenvito.Library.Common

Public Class UserEmailConfiguration
    Private _errorInfo As ErrorInfo
    Private _xdDoc As New XmlDocument
    ''' <summary>
    ''' Addresses sit at positions 0 to _emailCount-1; the array can be one slot longer than the
    ''' count, as it is after InitFields or after a read that found nothing.
    ''' </summary>
    Private _emailAddress() As String
    Private _emailCount As Integer

    ''' <summary>
    ''' XPath 1.0 has no escape character, so the quote style is chosen per value: ab gives 'ab',
    ''' o'n gives "o'n", and a'b"c becomes concat('a',"'",'b"c'); Nothing is treated as empty.
    ''' </summary>
    Private Function XPathLiteral(ByVal value As String) As String
        If value Is Nothing Then value = ""
        If value.IndexOf("'"c) < 0 Then Return "'" & value & "'"
        If value.IndexOf(""""c) < 0 Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' A missing file is created with an empty root element and written indented, while an existing
    ''' file replaces the in-memory document; any exception, such as malformed XML or an unreachable
    ''' path, is logged and returned as ERR_GENERAL.
    ''' </summary>
    Private Function CreateOrLoadXMLFile(ByVal filePath As String) As Integer
        Dim File As New FileSystem
        Dim l_retVal As Integer

        Try
            l_retVal = ErrorCodes.ERR_GENERAL
            If File.DoesFileExist(filePath) = False Then
                _xdDoc.LoadXml("<root></root>")
                Dim xWrite As New XmlTextWriter(filePath, Nothing)
                xWrite.Formatting = Formatting.Indented
                _xdDoc.Save(xWrite)
                xWrite.Close()
            Else
                _xdDoc.Load(filePath)
            End If
            l_retVal = ErrorCodes.ERR_NONE
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
            l_retVal = ErrorCodes.ERR_GENERAL
        End Try
        Return l_retVal
    End Function

    ''' <summary>
    ''' The path is the location and the name joined as given, so the location must end with its own
    ''' separator. The User node is created first because AddFieldNodes does nothing when it cannot
    ''' find the Email element.
    ''' </summary>
    Public Function SaveConfiguration(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal userid As String) As Integer
        Dim strDirPath As String = String.Empty
        Dim retVal As Integer

        Try
            retVal = ErrorCodes.ERR_GENERAL
            If Me.CreateOrLoadXMLFile(strConfigFileLoc & strConfigFileName) <> ErrorCodes.ERR_NONE Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Error in opening User Email Config File", 0, _errorInfo)
                Return retVal
            Else
                If Me.DoesUserExist(userid) = False Then
                    Me.AddUserNode(userid)
                End If
                Me.AddFieldNodes(userid)
            End If

            ' The document is written back even when no new address was added.
            _xdDoc.Save(strConfigFileLoc & strConfigFileName)
            retVal = ErrorCodes.ERR_NONE
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
            retVal = ErrorCodes.ERR_GENERAL
        End Try
        Return retVal
    End Function

    Public Function DoesUserExist(ByVal strUserId As String) As Boolean
        DoesUserExist = False
        If _xdDoc.SelectSingleNode("/root/User[@Id=" & XPathLiteral(strUserId) & "]") Is Nothing = False Then DoesUserExist = True
    End Function

    Public Function DoesEmailExistForUser(ByVal strUserId As String, _
                                          ByVal emailId As String) As Boolean
        DoesEmailExistForUser = False

        ' text()= compares the whole text of an Id element, so case and any surrounding whitespace
        ' must match exactly.
        If _xdDoc.SelectSingleNode("/root/User[@Id=" & XPathLiteral(strUserId) & "]/Email/Id[text()=" & XPathLiteral(emailId) & "]") Is Nothing = False Then
            DoesEmailExistForUser = True
        End If

    End Function

    ''' <summary>
    ''' Appends a User element with an empty Email child without checking for an existing one;
    ''' SaveConfiguration guards against duplicates with DoesUserExist.
    ''' </summary>
    Public Sub AddUserNode(ByVal strUserId As String)
        Dim xntRoot As XmlElement = _xdDoc.DocumentElement
        Dim xntMid As XmlNode = _xdDoc.CreateNode(XmlNodeType.Element, "User", "")
        Dim xnAttr As XmlAttribute = _xdDoc.CreateAttribute("Id")
        xnAttr.Value = strUserId
        xntMid.Attributes.Append(xnAttr)
        Dim xntChild As XmlNode = _xdDoc.CreateNode(XmlNodeType.Element, "Email", "")
        xntMid.AppendChild(xntChild)
        xntRoot.AppendChild(xntMid)
    End Sub

    ''' <summary>
    ''' This overload returns all of the user's Id nodes through fieldList and gives True only when
    ''' there is at least one.
    ''' </summary>
    Public Function DoesEmailExistForUser(ByVal strUserId As String, _
                                 ByRef fieldList As XmlNodeList) As Boolean
        DoesEmailExistForUser = False

        fieldList = _xdDoc.SelectNodes("/root/User[@Id=" & XPathLiteral(strUserId) & "]/Email/Id")
        If fieldList IsNot Nothing Then
            If fieldList.Count > 0 Then
                DoesEmailExistForUser = True
            End If
        End If
    End Function

    Public Sub AddFieldNodes(ByVal strUserId As String)
        Dim xn As XmlNode
        Dim xnNew As XmlNode
        Dim emailIdCount As Integer
        xn = _xdDoc.SelectSingleNode("/root/User[@Id=" & XPathLiteral(strUserId) & "]/Email")

        If xn Is Nothing = False Then
            ' Each pending address is checked against the document before it is appended, so an
            ' address repeated in the array, or one already saved, is written only once.
            For emailIdCount = 0 To _emailCount - 1 Step 1
                If DoesEmailExistForUser(strUserId, _emailAddress(emailIdCount)) = False Then
                    xnNew = _xdDoc.CreateNode(XmlNodeType.Element, "Id", "")
                    xnNew.InnerText = _emailAddress(emailIdCount)
                    xn.AppendChild(xnNew)
                End If
            Next emailIdCount
        End If
    End Sub


    ''' <summary>
    ''' ReDim Preserve grows the array by exactly one slot per call, so adding n addresses copies
    ''' the array n times.
    ''' </summary>
    Public Sub AddField(ByVal strField As String)
        Try
            ReDim Preserve _emailAddress(_emailCount)
            _emailAddress(_emailCount) = strField
            _emailCount = _emailCount + 1
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves a one-slot array with a count of zero, so addresses from earlier calls are discarded
    ''' before a new save.
    ''' </summary>
    Public Sub InitFields()
        Try
            ReDim _emailAddress(0)
            _emailCount = 0
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
        End Try

    End Sub

    Public ReadOnly Property lNoEmailAddress() As Integer
        Get
            lNoEmailAddress = _emailCount
        End Get
    End Property

    Public Function ReadConfiguration(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, ByVal userId As String) As Integer
        Dim lVal As Integer
        Dim emailIdCount As Integer
        Dim listCount As Integer
        Dim nodeValue As String
        Dim selectedNodes As XmlNodeList

        selectedNodes = Nothing
        Try
            lVal = ErrorCodes.ERR_GENERAL
            ' The count is reset before loading so that a failed or empty read reports zero
            ' addresses instead of those from an earlier call.
            _emailCount = 0
            ReDim Preserve _emailAddress(_emailCount)

            If CreateOrLoadXMLFile(strConfigFileLoc & strConfigFileName) = ErrorCodes.ERR_NONE Then
                If Me.DoesEmailExistForUser(userId, selectedNodes) Then
                    If selectedNodes IsNot Nothing Then
                        listCount = selectedNodes.Count
                        If listCount > 0 Then
                            For emailIdCount = 0 To listCount - 1 Step 1
                                ' InnerXml returns escaped markup, so an address a&b reads back as
                                ' a&amp;b; empty Id elements are skipped.
                                nodeValue = selectedNodes(emailIdCount).InnerXml
                                If (nodeValue <> "") Then
                                    ReDim Preserve _emailAddress(_emailCount)
                                    _emailAddress(_emailCount) = nodeValue
                                    _emailCount = _emailCount + 1
                                End If
                            Next emailIdCount
                        End If
                        ' ERR_NONE is reached only when the user has at least one Id element; a
                        ' user with no addresses, or no User node, returns ERR_GENERAL with a
                        ' count of zero.
                        lVal = ErrorCodes.ERR_NONE
                    End If
                End If
            End If
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
            lVal = ErrorCodes.ERR_GENERAL
        End Try
        Return lVal
    End Function

    ''' <summary>
    ''' An index outside the array is logged and gives an empty string instead of raising an
    ''' exception.
    ''' </summary>
    Public Function GetEmailAddress(ByVal lFieldIdx As Integer) As String
        GetEmailAddress = ""

        Try
            GetEmailAddress = _emailAddress(lFieldIdx)
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
        End Try

    End Function

    Public Function DeleteFieldNodes(ByVal strConfigFileLoc As String, ByVal strConfigFileName As String, _
                                     ByVal userId As String, ByVal emailAddress As String) As Integer
        Dim lVal As Integer
        Dim node As XmlNode

        Try
            lVal = ErrorCodes.ERR_GENERAL

            ' Only the first matching Id is removed, and the file is rewritten even when nothing
            ' matched.
            node = _xdDoc.SelectSingleNode("/root/User[@Id=" & XPathLiteral(userId) & "]/Email/Id[text()=" & XPathLiteral(emailAddress) & "]")
            If (node IsNot Nothing) Then
                node.ParentNode.RemoveChild(node)
            End If

            _xdDoc.Save(strConfigFileLoc & strConfigFileName)

            lVal = ErrorCodes.ERR_NONE
        Catch ex As Exception
            Dim error_info As New ErrorInfo
            ApplicationLog.LogException(ex, 0, error_info)
            lVal = ErrorCodes.ERR_GENERAL
        End Try

        Return lVal
    End Function

End Class
