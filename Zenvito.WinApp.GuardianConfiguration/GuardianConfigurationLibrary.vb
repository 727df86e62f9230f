Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports Zenvito.Library.Common

''' <summary>
''' What the configuration screens look up on this machine: fonts, printers and the PayRouter
''' locale of a merchant language. The connection and fuel lists are read by 026's
''' GuardianConfigurationFiles.
''' </summary>
Public NotInheritable Class GuardianConfigurationLibrary

    ''' <summary>
    ''' The PrLocaleId that MerchantLanguages.xml (in the program's folder) gives the language
    ''' code, or "" when the code is not listed or the file can't be read.
    ''' </summary>
    Public Shared Function GetPRLocaleId(ByVal languageCode As String) As String
        Try
            For Each language As Language In LocalisationUtils.LoadLanguageCodes(AppDomain.CurrentDomain.BaseDirectory).Languages
                If language.LanguageCode = languageCode Then Return language.PrLocaleId
            Next
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "GetPRLocaleId() Failed - " & ex.Message)
        End Try
        Return ""
    End Function

    Public Shared Function GetInstalledFonts() As String()
        Using fonts As New InstalledFontCollection
            Return fonts.Families.Select(Function(family) family.Name).ToArray()
        End Using
    End Function

    Public Shared Function GetInstalledPrinters() As String()
        Return PrinterSettings.InstalledPrinters.Cast(Of String)().ToArray()
    End Function

End Class
