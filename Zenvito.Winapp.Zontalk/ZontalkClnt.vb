Imports System.Configuration
Imports System.IO
Imports Zenvito.Library.Common
Imports Zenvito.Library.Zontalk

Public Module ZontalkClnt
    Public goConfig As TZontalkClientConfig             ' Default client configuration
    Public goProfile As ZontalkProfile                  ' Holds a profile of upload / download settings
    Public goComms As TZontalkProtocol                  ' The object for dealing with uploading and downloading files
    Public gbCommsCancel As Boolean                     ' Indicates if comms has been cancelled by the user
    Public glProfileId As Integer                       ' The profile index in use
    Public gbProfileSaved As Boolean                    ' Used by the select profile dialog to tell the calling dialog it was updated (or not)

    Private Declare Function SleepEx Lib "kernel32" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    ' Main entry point
    Public Sub Main()
        ' Any failure during setup or lookup loading is logged, and Main returns without showing
        ' the form.
        Try

            ' Set up main objects
            goConfig = New TZontalkClientConfig
            goComms = New TZontalkProtocol(goConfig)
            goProfile = New ZontalkProfile              ' Initialise a profile object - will be reused

            ' Open main form
            Dim profileLookups = New ZontalkClientProfileLookups()
            ' Path.Combine throws if either app setting is missing, which ends startup here.
            Dim lookupfile = Path.Combine(ConfigurationManager.AppSettings("configfileLocation"), ConfigurationManager.AppSettings("LookupFileName"))
            ' When the file is absent, the form still opens with an empty lookups object.
            If Not String.IsNullOrEmpty(lookupfile) AndAlso File.Exists(lookupfile) Then
                Dim stream = File.ReadAllText(lookupfile)
                profileLookups = profileLookups.DeserializeObject(stream)
            End If

            Dim frm As New ZontalkClient(profileLookups)
            ' Blocks until the form closes, after which Main returns.
            frm.ShowDialog()

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, ex.ToString)
        End Try
    End Sub
End Module
