Imports Zenvito.Library.Common
Imports System.Xml

''' <summary>
''' Replaces the text of a PayRouter status message by the merchant's own text for its code. The
''' texts come from StatusMessages.xml in the config folder: each child of STATUSMESSAGES holds
''' code=text. Without the file every message keeps the text PayRouter sent.
''' </summary>
Friend Class TStatusMsgConvertor

    Private Const STATUSMSG_FILE As String = "StatusMessages.xml"
    Private Const SM_SECTION As String = "STATUSMESSAGES"

    Private ReadOnly _messages As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Returns 0 when the file is missing or read, 1 after an exception, which is logged.
    ''' </summary>
    Public Function ReadConfiguration(ByVal strConfigFilePath As String) As Long
        Try
            Dim strFilePath As String = FileSystem.ParsePath(strConfigFilePath, FileSystem.OS.Windows) & STATUSMSG_FILE
            _messages.Clear()
            If Not New FileSystem().DoesFileExist(strFilePath) Then
                Return 0
            End If

            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
            Dim xmlDoc As New XmlDocument With {.XmlResolver = Nothing}
            Using reader As XmlReader = XmlReader.Create(strFilePath, settings)
                xmlDoc.Load(reader)
            End Using

            Dim xmlSection As XmlNodeList = xmlDoc.GetElementsByTagName(SM_SECTION)
            If xmlSection.Count > 0 Then
                For Each xmlItem As XmlNode In xmlSection(0).ChildNodes
                    Dim strItem As String = VB6Wrapper.Trim(xmlItem.InnerText)
                    Dim lSeparatorPos As Integer = strItem.IndexOf("="c)
                    If lSeparatorPos > 0 Then
                        _messages(TextUtils.ConvertToInt(strItem.Substring(0, lSeparatorPos).Trim)) = strItem.Substring(lSeparatorPos + 1).Trim
                    End If
                Next
            End If
            Return 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' The merchant's text for the status code, or "" when there is none.
    ''' </summary>
    Public Function LocaliseStatusMsg(ByVal lCode As Integer) As String
        Dim strMessage As String = ""
        If _messages.TryGetValue(lCode, strMessage) Then
            Return strMessage
        End If
        Return ""
    End Function

End Class
