''' <summary>
''' The number conversions of the packet breakers: hex text, and big-endian bytes held as characters
''' or as a byte array. Inside this part the name is found before the Zenvito.Library.Commandline
''' namespace of part 006.
''' </summary>
Friend NotInheritable Class CommandLine

    Public Shared Function HexStringToLong(hexString As String) As Integer
        Return Convert.ToInt32(hexString, 16)
    End Function

    ''' <summary>
    ''' Each character is one byte, the first the most significant: Chr(1) &amp; Chr(44) gives 300.
    ''' </summary>
    Public Shared Function ByteStringToLong(byteString As String) As Integer
        Dim value As Integer = 0
        For Each character As Char In byteString
            value = value * 256 + Asc(character)
        Next
        Return value
    End Function

    Public Shared Function ByteArrayToLong(bytes As Byte()) As Integer
        Dim value As Integer = 0
        For Each b As Byte In bytes
            value = value * 256 + b
        Next
        Return value
    End Function

End Class
