Option Explicit On

''' <summary>
''' Protocol version "M.m" of PayRouter and Smart Manager packets. Version is an ordinal that
''' counts one per minor step from 3.3 (0): 3.6 is 3, 5.5 is 22, 10.1 is 68. ToString gives the
''' "M.m" text written into every packet header.
''' </summary>
Public Class ProtocolVersion

    ''' <summary>Every version the client can speak; the highest is the newest.</summary>
    Public Enum SupportedVersions
        v3_3 = 0
        v3_4
        v3_5
        v3_6
        v3_7
        v3_8
        v3_9
        v4_0
        v4_1
        v4_2
        v4_3
        v4_4
        v4_5
        v4_6
        v4_7
        v4_8
        v4_9
        v5_0
        v5_1
        v5_2
        v5_3
        v5_4
        v5_5
        v5_6
        v5_7
        v5_8
        v5_9
        v6_0
        v6_1
        v6_2
        v6_3
        v6_4
        v6_5
        v6_6
        v6_7
        v6_8
        v6_9
        v7_0
        v7_1
        v7_2
        v7_3
        v7_4
        v7_5
        v7_6
        v7_7
        v7_8
        v7_9
        v8_0
        v8_1
        v8_2
        v8_3
        v8_4
        v8_5
        v8_6
        v8_7
        v8_8
        v8_9
        v9_0
        v9_1
        v9_2
        v9_3
        v9_4
        v9_5
        v9_6
        v9_7
        v9_8
        v9_9
        v10_0
        v10_1
        ' 024's names for the SQL service versions
        V3 = v3_6
        V4 = v3_7
        V5 = v3_8
        V6 = v3_9
        V7 = v4_0
        V15 = v4_8
    End Enum

    Private _version As SupportedVersions

    Public Sub New(ByVal version As String)
        SetVersion(version)
    End Sub

    Public Sub New(ByVal version As SupportedVersions)
        _version = version
    End Sub

    ''' <summary>Sets the version from its "M.m" text, e.g. "9.6".</summary>
    Public Sub SetVersion(ByVal version As String)
        Dim parts() As String = If(version, "").Trim.Split("."c)
        Dim minor As Integer = If(parts.Length > 1, TextUtils.ConvertToInt(parts(1)), 0)
        _version = CType(TextUtils.ConvertToInt(parts(0)) * 10 + minor - 33, SupportedVersions)
    End Sub

    Public ReadOnly Property Version() As SupportedVersions
        Get
            Return _version
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return CStr((_version + 33) \ 10) & "." & CStr((_version + 33) Mod 10)
    End Function

End Class
