Imports System.IO
Imports System.Xml.Serialization
Imports Zenvito.Library.Common

''' <summary>
''' Reads and writes the download profiles of ZontalkClient.xml in a given folder. Profiles are
''' found by their section name (PROFILE_n).
''' </summary>
Public Class ZontalkConfiguration

    Public Const ConfigFileName As String = "ZontalkClient.xml"
    Private Const SectionPrefix As String = "PROFILE_"

    Public Property ZontalkClientProfiles As New ZontalkClientProfiles

    Public ReadOnly Property Profiles As List(Of ZontalkProfile)
        Get
            Return ZontalkClientProfiles.ZontalkProfiles
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return Profiles.Count
        End Get
    End Property

    ''' <summary>
    ''' Loads the profiles of &lt;folder&gt;ZontalkClient.xml; a missing file gives no profiles.
    ''' Returns 0, or 1 when the file can't be read.
    ''' </summary>
    Public Function ReadConfiguration(folder As String) As Integer
        Dim fileName As String = FileSystem.ParsePath(folder) & ConfigFileName
        ZontalkClientProfiles = New ZontalkClientProfiles
        If Not File.Exists(fileName) Then Return 0
        Try
            Using reader As New StreamReader(fileName)
                ZontalkClientProfiles = DirectCast(New XmlSerializer(GetType(ZontalkClientProfiles)).Deserialize(reader), ZontalkClientProfiles)
            End Using
            Return 0
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed reading [", fileName, "] ", ex.Message))
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Writes every profile to &lt;folder&gt;ZontalkClient.xml. Returns 0, or 1 on failure.
    ''' </summary>
    Public Function SaveConfiguration(folder As String) As Integer
        Dim fileName As String = FileSystem.ParsePath(folder) & ConfigFileName
        Try
            Using writer As New StreamWriter(fileName)
                Call New XmlSerializer(GetType(ZontalkClientProfiles)).Serialize(writer, ZontalkClientProfiles)
            End Using
            Return 0
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed writing [", fileName, "] ", ex.Message))
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' The profile at a 0-based position, or Nothing.
    ''' </summary>
    Public Function GetProfileByIndex(index As Integer) As ZontalkProfile
        If index < 0 OrElse index >= ProfileCount Then Return Nothing
        Return Profiles(index)
    End Function

    Public Function GetProfileSection(profileSection As String) As ZontalkProfile
        Return Profiles.FirstOrDefault(Function(x) x.ProfileSection = profileSection)
    End Function

    ''' <summary>
    ''' Puts the profile in place of the one of that section. An empty section adds it under the
    ''' next free PROFILE_n and hands that name back.
    ''' </summary>
    Public Sub UpdateProfileByProfileSection(ByRef profileSection As String, profile As ZontalkProfile)
        Dim index As Integer = -1
        Dim section As String = profileSection
        If Not String.IsNullOrEmpty(section) Then
            index = Profiles.FindIndex(Function(x) x.ProfileSection = section)
        End If
        If index < 0 Then
            If String.IsNullOrEmpty(profileSection) Then
                Dim number As Integer = ProfileCount + 1
                While GetProfileSection(SectionPrefix & number) IsNot Nothing
                    number += 1
                End While
                profileSection = SectionPrefix & number
            End If
            profile.ProfileSection = profileSection
            Profiles.Add(profile)
        Else
            profile.ProfileSection = profileSection
            Profiles(index) = profile
        End If
    End Sub

    Public Sub DeleteProfileByProfileSection(profileSection As String)
        Profiles.RemoveAll(Function(x) x.ProfileSection = profileSection)
    End Sub

    Public Sub SetApplicationForProfile(profileSection As String, applicationName As String)
        Dim profile As ZontalkProfile = GetProfileSection(profileSection)
        If profile IsNot Nothing Then profile.ApplicationName = applicationName
    End Sub

    Public Sub SetZontalkTerminalIdForProfile(profileSection As String, terminalId As String)
        Dim profile As ZontalkProfile = GetProfileSection(profileSection)
        If profile IsNot Nothing Then profile.TerminalId = terminalId
    End Sub

End Class
