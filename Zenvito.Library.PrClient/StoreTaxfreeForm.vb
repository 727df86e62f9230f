' Saves taxfree form text in lasttaxfreeform.csv inside a given folder, prefixed with the local
' time as a 14-character yyyyMMddHHmmss stamp. GetTaxfreeForm reads it back only if the stamp is
' at most 24 hours old. Both methods return 0 on success and 1 otherwise, logging each failure.
' The text read back is available through TaxfreeForm.
Imports Zenvito.Library.Common

Public Class StoreTaxfreeForm

    Private _errorInfo As ErrorInfo
    Private _taxfreeForm As String = ""
    ''' <summary>
    ''' Store and GetTaxfreeForm build the same path from this name, so they always refer to the
    ''' same file.
    ''' </summary>
    Private TaxfreeFilename As String = "lasttaxfreeform.csv"

    Function Store(ByVal storeLocation As String, ByVal taxfreeFormText As String) As Integer

        Store = 1

        If storeLocation Is Nothing Or taxfreeFormText Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Exit Function
        End If

        Dim fsys As New FileSystem
        Dim fhand As Integer = 0

        'Create a file containing the data necessary for the taxfree form which will be used when the PT Live
        'application is reopened after a quit.

        'Open file
        storeLocation = FileSystem.ParsePath(storeLocation, FileSystem.OS.Windows)
        fhand = fsys.OpenFile(TextUtils.Concatenate(storeLocation, TaxfreeFilename, "", "", "", "", "", "", "", "", "", "", "", "", ""), FileSystem.OpenFileMode.Create)
        ' OpenFile signals failure with a handle of 0 or less; nothing is written and no close is
        ' needed.
        If fhand <= 0 Then
            TPRClientLog.LogErrorCodeAndMsg(0, TextUtils.Concatenate("Failed opening [", storeLocation, TaxfreeFilename, "]", "", "", "", "", "", "", "", "", "", "", ""))
            Exit Function
        End If

        'Write taxfree form to file
        If fsys.WriteLineToFile(fhand, TextUtils.Concatenate(System.DateTime.Now.ToString("yyyyMMddHHmmss"), taxfreeFormText, "", "", "", "", "", "", "", "", "", "", "", "", "")) <> 0 Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Failed writing taxfree form to file")
        Else
            ' Success requires the write to return 0. The line holds the stamp followed directly
            ' by the form text with no separator, which is how GetTaxfreeForm splits it.
            Store = 0
        End If

        ' Closed whether or not the write succeeded.
        fsys.CloseFile(fhand)

    End Function

    Function GetTaxfreeForm(ByVal storeLocation As String) As Integer

        GetTaxfreeForm = 1

        If storeLocation Is Nothing Or TaxfreeForm Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Exit Function
        End If

        Dim fsys As New FileSystem
        Dim fhand As Integer = 0
        Dim tfData As String = ""

        ' Cleared first so any failure leaves TaxfreeForm empty rather than holding an older form.
        _taxfreeForm = ""

        'Open file
        storeLocation = FileSystem.ParsePath(storeLocation, FileSystem.OS.Windows)
        fhand = fsys.OpenFile(TextUtils.Concatenate(storeLocation, TaxfreeFilename, "", "", "", "", "", "", "", "", "", "", "", "", ""), FileSystem.OpenFileMode.OpenExisting)
        If fhand <= 0 Then
            TPRClientLog.LogErrorCodeAndMsg(0, TextUtils.Concatenate("Failed opening [", storeLocation, TaxfreeFilename, "]", "", "", "", "", "", "", "", "", "", "", ""))
            Exit Function
        End If

        'Read first line
        If fsys.ReadLineFromFile(fhand, tfData) <> 0 Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Failed reading taxfree form from file")
        Else
            'Check length
            If tfData.Length > 14 Then

                'Check taxfree form is less than 24 hours old
                Dim dtNow As DateTime = System.DateTime.Now
                ' Both times become seconds and their difference is compared with 86400 (24 × 60 ×
                ' 60). A stamp 3600 seconds old passes, one exactly 86400 seconds old still
                ' passes, and a stamp in the future gives a negative difference and also passes.
                ' Everything after the 14-character stamp becomes the form.
                If DateTimeUtils.DateTimeToUTC(dtNow, dtNow.ToString("HHmmss")) - DateTimeUtils.YYYYMMDDhhmmsstoUTC(tfData.Substring(0, 14), False) <= 86400 Then
                    'Use this value in taxfree process
                    _taxfreeForm = tfData.Substring(14)

                    GetTaxfreeForm = 0
                Else
                    TPRClientLog.LogErrorCodeAndMsg(0, "Last taxffee form is not within the last 24 hours.")
                End If
            Else
                ' The line must be longer than 14 characters, so at least one character of form
                ' text follows the stamp.
                TPRClientLog.LogErrorCodeAndMsg(0, "Length of saved taxfre form is not greater that min (14 chars)")
            End If
        End If

        ' Closed on every path once the open has succeeded.
        fsys.CloseFile(fhand)

    End Function

    ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                ErrorInformation = New ErrorInfo
            Else
                ErrorInformation = _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Holds a value only after GetTaxfreeForm returned 0; otherwise it is "".
    ''' </summary>
    ReadOnly Property TaxfreeForm() As String
        Get
            TaxfreeForm = _taxfreeForm
        End Get
    End Property

End Class
