' Checks a user's credentials against a directory domain over LDAP, returning True only when a
' bind with them succeeds and a one-level search finds at least one entry.
Imports System.DirectoryServices

Public Class LDap
    ''' <summary>
    ''' A Nothing argument gives False after logging, but empty strings are not rejected here. Any
    ''' exception from the search, such as rejected credentials or an unreachable domain, is logged
    ''' and gives False.
    ''' </summary>
    Public Function ValidateUser(domain As String, userName As String, password As String) As Boolean
        Dim validated As Boolean = False
        Dim errInfo As ErrorInfo

        ' parameter validation
        If ((domain Is Nothing) Or (userName Is Nothing) Or (password Is Nothing)) Then
            errInfo = New ErrorInfo
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , errInfo)
        Else
            ' validate against domain

            Dim directoryEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & domain, userName, password, AuthenticationTypes.Secure)
            Dim search As DirectorySearcher = New DirectorySearcher(directoryEntry)

            search.SearchScope = SearchScope.OneLevel

            Try
                Dim results As SearchResult = search.FindOne()
                validated = (results IsNot Nothing)

            Catch exception As Exception
                errInfo = New ErrorInfo
                ApplicationLog.LogException(exception, , errInfo)
                validated = False
            Finally
                ' Runs on both success and failure, so the searcher and the directory connection
                ' are always released.
                search.Dispose()
                directoryEntry.Close()
            End Try
        End If

        Return validated
    End Function
End Class
