Option Explicit On
Option Strict On
Option Infer On

Public Class XmlProtocolParameters
    Inherits ProtocolParameters

#Region "Class Level"

    Private _locationOfSchemas As String = ""
    Private _isOPIImplementation As Boolean = False

#End Region

#Region "Constructors"

    Public Sub New()

        'NOP
        MyBase.New()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter always ensures a trailing separator (FileSystem.ParsePath), so "C:\Schemas" is
    ''' stored as "C:\Schemas\". An empty value stays empty.
    ''' </summary>
    Public Property XSDLocation() As String

        Get
            Return _locationOfSchemas
        End Get
        Set(ByVal value As String)

            'add a dir. separator character at the end if one has not been supplied
            _locationOfSchemas = Common.FileSystem.ParsePath(value)

        End Set
    End Property

    ''' <summary>
    ''' When True, SendPacket prefixes each message with its 4-byte big-endian length.
    ''' </summary>
    Public Property IsOPIImplementation() As Boolean
        Get
            Return _isOPIImplementation
        End Get
        Set
            _isOPIImplementation = Value
        End Set
    End Property

#End Region

End Class
