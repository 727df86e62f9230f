' Runs the three-step certificate configuration exchange with PayRouter and records when it last
' succeeded. ProcessCertificateConfigurations first sends a config request. It then passes the
' hardware model, release title, EMV and contactless info and country code from that reply into a
' certificate validation request. Finally it sends a config update carrying the AId the validation
' returned. Each step runs only if the previous one returned 0, and the first failing step's error
' is copied into this object's error info. After a full success, the current UTC time is written
' into the CERTIFICATION section of PrclientConfig.xml.
Imports System.Xml
Imports Zenvito.Library.Common

Public Class PrClientCertificateConfiguration

    Private _errorInfo As New ErrorInfo
    Private _session As PRClientSession
    Private _clientId As String
    Private _merchantId As String

    Private Const CONFIG_FILE As String = "PrclientConfig.xml"

    ''' <summary>
    ''' The merchant and client IDs are used only for the certificate validation request.
    ''' </summary>
    Sub New(ByRef session As PRClientSession, merchantId As String, clientId As String)
        Me._session = session
        Me._merchantId = merchantId
        Me._clientId = clientId
    End Sub

    Public Function ProcessCertificateConfigurations() As Integer
        ' Stays 1 if an exception skips the assignment below, so exceptions also report failure.
        Dim rtnValue As Integer = 1
        Dim success As Integer = 1

        Try
            Dim configRequest As New PrClientConfigRequest(_session)

            If configRequest.ProcessConfigRequest() = 0 Then
                Dim certValidation As New PrClientCertificateValidation(_session)

                If certValidation.ProcessCertificateValidation(_merchantId, _clientId, configRequest.HwModel, configRequest.RelTitle, configRequest.EmvInfo, configRequest.CtlsInfo, configRequest.CountryCode) = 0 Then
                    Dim configUpdate As New PrClientConfigUpdate(_session)

                    If configUpdate.ProcessConfigUpdate(certValidation.AId()) = 0 Then
                        ' The timestamp is written only after all three steps succeeded. A failed
                        ' write is only logged inside UpdateCertificationSection and does not
                        ' change the 0 result.
                        UpdateCertificationSection(DateTimeUtils.DateToUtc(DateTime.Now))
                        success = 0
                    Else
                        Me._errorInfo.ErrorMessage = configUpdate.ErrorInformation.ErrorMessage
                        Me._errorInfo.ErrorNumber = configUpdate.ErrorInformation.ErrorNumber
                        TPRClientLog.Logit("EMV Config update failed", True)
                    End If
                Else
                    Me._errorInfo.ErrorMessage = certValidation.ErrorInformation.ErrorMessage
                    Me._errorInfo.ErrorNumber = certValidation.ErrorInformation.ErrorNumber
                    TPRClientLog.Logit("Certificate Validation request failed", True)
                End If
            Else
                Me._errorInfo.ErrorMessage = configRequest.ErrorInformation.ErrorMessage
                Me._errorInfo.ErrorNumber = configRequest.ErrorInformation.ErrorNumber
                TPRClientLog.Logit("EMV Config request failed", True)
            End If

            rtnValue = success

        Catch ex As Exception
            Me._errorInfo.ErrorMessage = "PrClientCertificateConfiguration.CertificateConfigurations() Failed - " + ex.Message
            Me._errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
        End Try

        Return rtnValue
    End Function

    Private Sub UpdateCertificationSection(ByVal updatedTime As Int64)
        ' A zero timestamp is logged as an error and nothing is written.
        If updatedTime = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Return
        End If

        Dim fs As New FileSystem()
        Dim CONFIG_FILE_PATH As String = ""
        ' The file is loaded through a reader that prohibits DTDs and has no resolver, so it
        ' cannot pull in external entities or DTD content.
        Dim configXmlDocument As XmlDocument = New XmlDocument() With {.XmlResolver = Nothing}

        Dim xmlSettings As XmlReaderSettings = New XmlReaderSettings()
        xmlSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlSettings.XmlResolver = Nothing

        Dim path As String = FileSystem.ParsePath(_session.Parameters().strConfigFileLocation, FileSystem.OS.Windows)
        CONFIG_FILE_PATH = TextUtils.Concatenate(path, CONFIG_FILE, "", "", "", "", "", "", "", "", "", "", "", "", "")

        If Not fs.DoesFileExist(TextUtils.Concatenate(path, CONFIG_FILE, "", "", "", "", "", "", "", "", "", "", "", "", "")) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Configuration file does not exist [", CONFIG_FILE_PATH, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), -1)
            Return
        End If

        Try
            Using xmlReader As XmlReader = XmlReader.Create(CONFIG_FILE_PATH, xmlSettings)
                configXmlDocument.Load(xmlReader)
            End Using

            ' If the PRCLIENTCONFIGURATION, CERTIFICATION or LastUpdateTime element is missing,
            ' SelectSingleNode returns Nothing and the InnerText access throws. That exception is
            ' logged and the file is not saved.
            configXmlDocument.SelectSingleNode("PRCLIENTCONFIGURATION//CERTIFICATION//LastUpdateTime").InnerText = CStr(updatedTime)
            configXmlDocument.Save(CONFIG_FILE_PATH)

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try
    End Sub

    ''' <summary>
    ''' After a failed run, this holds the failing step's number and message, returned through
    ''' GetCopy.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            If Me._errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return Me._errorInfo.GetCopy()
            End If
        End Get
    End Property

End Class
