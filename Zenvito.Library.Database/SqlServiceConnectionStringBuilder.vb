' Builds and parses a semicolon-separated KEY=value text holding an IP address, port number, read
' timeout, salt, protocol version and database name. ConnectionString writes all six fields in one
' fixed order, and DeconstructConnectionString reads such text back into the same fields, so the
' output of one can be fed to the other. The properties read or set each field directly. Any key
' missing from parsed text leaves that field at its current value, which starts as the default
' declared below.
Imports System.Text
Imports Zenvito.Library.Common

Friend Class SqlServiceConnectionStringBuilder

#Region "Private Variables"

    Private _ipAddress As String = ""
    Private _portNumber As Integer = 0
    ''' <summary>
    ''' Read timeout starts at 30000 milliseconds and keeps that value unless a READTIMEOUT entry is
    ''' parsed or the property is set.
    ''' </summary>
    Private _readTimeout As Integer = 30000
    Private _salt As String = ""
    Private _protocolVersion As Integer = 0
    Private _database As String = ""

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns a string that represents the SqlServiceConnectionStringBuilder.
    ''' </summary>
    ''' <returns></returns>
    Public Function ConnectionString() As String

        ' Every field is written even when empty or zero, e.g. the default salt gives "SALT=;" and
        ' the default port gives "PORTNUMBER=0;", so the text always carries all six keys.
        Dim returnString As New StringBuilder("")

        returnString.Append(Concatenate("IPADDRESS=", _ipAddress, _
                                                ";"))
        returnString.Append(Concatenate("PORTNUMBER=", _portNumber, _
                                                ";"))
        returnString.Append(Concatenate("READTIMEOUT=", _readTimeout, _
                                                ";"))
        returnString.Append(Concatenate("SALT=", _salt, _
                                                ";"))
        returnString.Append(Concatenate("PROTOCOLVERSION=", _protocolVersion, _
                                                ";"))
        returnString.Append(Concatenate("DATABASE=", _database, _
                                                ";"))

        Return returnString.ToString

    End Function

    ''' <summary>
    ''' Breaks-out the connection string into the individual elements
    ''' of this class.
    ''' </summary>
    ''' <param name="connectionString"></param>
    Public Sub DeconstructConnectionString(ByVal connectionString As String)

        ' A null string is logged with a fresh ErrorInfo and leaves every field unchanged.
        If connectionString Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, New Common.ErrorInfo, -1)

            Exit Sub
        End If

        ' All spaces are removed before splitting on ";", so values lose their inner spaces too: a
        ' database entry "DATABASE=My Db" is stored as "MyDb".
        Dim listOfFields() As String = TextUtils.BreakoutListOfFieldValues(connectionString.Replace(" ", ""), ";")

        If listOfFields Is Nothing = False Then
            If listOfFields.Length > 0 Then

                Dim count As Integer

                For count = 0 To listOfFields.Length - 1

                    ' Trim still strips tabs and other whitespace that the earlier space removal
                    ' does not touch.
                    listOfFields(count) = listOfFields(count).Trim

                    ' Keys match case-insensitively through ToUpper and by Contains rather than by
                    ' prefix, and only the first matching branch runs for each entry. If a key
                    ' appears twice, the later entry overwrites the earlier value. Entries
                    ' matching no key are ignored.
                    If listOfFields(count).ToUpper.Contains("IPADDRESS=") Then
                        _ipAddress = GetValueAfterCharacter(listOfFields(count), "=")
                    ElseIf listOfFields(count).ToUpper.Contains("PORTNUMBER=") Then
                        ' Numeric entries go through ConvertToInt, so the integer fields receive
                        ' whatever that helper returns for text that is not a number.
                        _portNumber = ConvertToInt(GetValueAfterCharacter(listOfFields(count), "="))
                    ElseIf listOfFields(count).ToUpper.Contains("READTIMEOUT=") Then
                        _readTimeout = ConvertToInt(GetValueAfterCharacter(listOfFields(count), "="))
                    ElseIf listOfFields(count).ToUpper.Contains("SALT=") Then
                        _salt = GetValueAfterCharacter(listOfFields(count), "=")
                    ElseIf listOfFields(count).ToUpper.Contains("PROTOCOLVERSION=") Then
                        _protocolVersion = ConvertToInt(GetValueAfterCharacter(listOfFields(count), "="))
                    ElseIf listOfFields(count).ToUpper.Contains("DATABASE=") Then
                        _database = GetValueAfterCharacter(listOfFields(count), "=")
                    End If

                Next

            End If
        End If

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets or sets the IP Address.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property IpAddress() As String
        Get
            Return _ipAddress
        End Get
        Set(ByVal value As String)
            ' String setters route the value through ConvertNothingToString before storing it, and
            ' Salt and Database do the same.
            _ipAddress = ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Salt.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property Salt() As String
        Get
            Return _salt
        End Get
        Set(ByVal value As String)
            _salt = ConvertNothingToString(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the port number.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property PortNumber() As Integer
        Get
            Return _portNumber
        End Get
        Set(ByVal value As Integer)
            ' Integer setters store the value without any range check, so a negative port or
            ' timeout is kept and written out as given.
            _portNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the read timeout value in milliseconds.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ReadTimeout() As Integer
        Get
            Return _readTimeout
        End Get
        Set(ByVal value As Integer)
            _readTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the protocol version.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ProtocolVersion() As Integer
        Get
            Return _protocolVersion
        End Get
        Set(ByVal value As Integer)
            _protocolVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the database name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property Database() As String
        Get
            Return _database
        End Get
        Set(ByVal value As String)
            _database = ConvertNothingToString(value)
        End Set
    End Property

#End Region


End Class
