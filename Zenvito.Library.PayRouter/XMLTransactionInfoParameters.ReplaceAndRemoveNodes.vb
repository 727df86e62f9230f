' Edits transaction XML files on disk. One routine swaps a step's CurrentCardReaderStatus element
' for a freshly built one, and the other empties a named root element. The replace routine reads
' documents through _fileXmlDocumentDict, a per-path cache it fills on first load, and saves each
' change back to the same file. The remove routine loads the file fresh instead and evicts that
' path from the cache after saving, so both must use identical path strings for the eviction to
' apply.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Xml
Imports System.IO

Partial Public Class XMLTransactionInfoParameters

    ''' <summary>
    ''' Returns FILE_NOT_FOUND, ERROR_FOUND for a negative index, NODE_MISSING when no child sits at
    ''' that index or its name differs, EXCEPTION for anything thrown, and otherwise PARSE_OK.
    ''' PARSE_OK is also returned when the step has no CurrentCardReaderStatus child, and then
    ''' nothing is written. For example, index 0 selects the first child of Test_results.
    ''' </summary>
    Public Function ReplaceCurrentCardReaderStatusNode(ByVal pathAndFile As String, _
        ByVal transactionStepName As String, _
        ByRef currentCardReaderStatus As PayRouterProcessor.CurrentCardReaderStatus, _
        ByVal childNodeIndex As Integer) As XMLTransactionInfoParameters.PARSEFILETYPE

        Dim existingStatusNode As XmlNode = Nothing
        Dim node As XmlNode
        Dim stepNode As XmlNode
        Dim childElement As XmlElement
        Dim parseOK As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        Dim xmlDocument As XmlDocument

        Try
            If File.Exists(pathAndFile) = True Then
                ' A cached document is reused as is, so changes made to the file on disk after its
                ' first load are not seen here.
                If _fileXmlDocumentDict.ContainsKey(pathAndFile) = True Then
                    xmlDocument = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDocument = New XmlDocument()
                    xmlDocument.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDocument)
                End If

                GetDateStamp()
                node = xmlDocument.SelectSingleNode("Test_results")
                If childNodeIndex >= 0 Then
                    stepNode = node.ChildNodes.Item(childNodeIndex)
                    If IsNothing(stepNode) = True OrElse stepNode.Name <> transactionStepName Then
                        parseOK = PARSEFILETYPE.NODE_MISSING
                    Else
                        If NodeFoundGetit(stepNode, "CurrentCardReaderStatus", existingStatusNode) = True Then
                            node = xmlDocument.CreateNode("element", "CurrentCardReaderStatus", "")

                            childElement = xmlDocument.CreateElement("CurrentCardReaderStatusValue")
                            ' The numeric enum value goes in the Value element and the member name
                            ' in the Text element.
                            childElement.InnerText = CInt(currentCardReaderStatus).ToString
                            node.AppendChild(childElement)

                            childElement = xmlDocument.CreateElement("CurrentCardReaderStatusText")
                            childElement.InnerText = currentCardReaderStatus.ToString
                            node.AppendChild(childElement)

                            ' ReplaceChild keeps the new element at the old one's position among
                            ' the step's children.
                            stepNode.ReplaceChild(node, existingStatusNode)
                            xmlDocument.Save(pathAndFile)
                        End If
                    End If
                Else
                    parseOK = PARSEFILETYPE.ERROR_FOUND
                End If
            Else
                parseOK = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            parseOK = PARSEFILETYPE.EXCEPTION
        End Try

        Return parseOK

    End Function

    ''' <summary>
    ''' Loads the file directly, bypassing the cache, and drops the cached copy once the file is
    ''' saved, so the next Add or Replace loads the file without the removed entries.
    ''' </summary>
    Public Sub RemoveChildNodes(ByVal pathAndFile As String, ByVal rootName As String)
        Dim xmlDocument As XmlDocument
        Dim rootNode As XmlNode

        xmlDocument = New XmlDocument()
        If File.Exists(pathAndFile) = True Then
            xmlDocument.Load(pathAndFile)
            rootNode = xmlDocument.SelectSingleNode(rootName)

            If IsNothing(rootNode) = False Then
                rootNode.RemoveAll()
            End If
            ' The file is saved even when rootName matched nothing.
            xmlDocument.Save(pathAndFile)
            _fileXmlDocumentDict.Remove(pathAndFile)
        End If

    End Sub

End Class
