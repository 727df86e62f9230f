''' --------------------------------------------------------------------------------
''' Class Name:		TLongBitMap
''' 
''' Description:	Supports the long bit map structure which is used to determine
'''                 what additional parameters are being passed in the query
'''                 message
''' 
''' --------------------------------------------------------------------------------
Class TLongBitMap
    ''' <summary>
    ''' One byte per bit for indices 0 to 31, each holding 0 or 1, where index i stands for the bit
    ''' worth 2^i.
    ''' </summary>
    Private m_iBitMap(31) As Byte

    Sub New()

    End Sub

    Sub SetBitMap(ByVal lValue As Integer)

        Try
            Dim iLoop As Integer
            For iLoop = 0 To 31

                ' A nonzero AND marks the bit set, so lValue 5 sets entries 0 and 2 and clears the
                ' rest.
                m_iBitMap(iLoop) = IIf(lValue And CLng(2 ^ iLoop), 1, 0)

            Next
        Catch ex As Exception
        End Try

    End Sub

    Function GetBitMapAsBinaryString() As String


        Try

            Dim strBitMap As String
            strBitMap = ""
            Dim iPosition As Integer

            ' Walks from the top bit down, so value 5 gives 29 zeros followed by "101".
            For iPosition = 31 To 0 Step -1

                strBitMap &= m_iBitMap(iPosition)
            Next

            GetBitMapAsBinaryString = strBitMap

            Exit Function
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Sub SetField(ByVal lFieldNumber As Object, ByRef bTurnOn As Boolean)

        Try

            ' An index outside 0 to 31 throws, and the exception is swallowed, leaving the map
            ' unchanged.
            m_iBitMap(lFieldNumber) = IIf(bTurnOn, 1, 0)
        Catch ex As Exception
        End Try


    End Sub

    Function GetField(ByVal lFieldNumber As Object) As Boolean

        Try

            ' An out-of-range index ends in the catch, so the function returns False.
            GetField = IIf(m_iBitMap(lFieldNumber) = 1, True, False)
        Catch ex As Exception
        End Try

    End Function

    Function GetBitMap() As Integer


        Try

            Dim lReturnValue As Integer = 0
            Dim iPower As Integer
            For iPower = 0 To 31
                ' Shifts each 0 or 1 back into place, reversing SetBitMap; setting entry 31 makes
                ' the result negative.
                lReturnValue = lReturnValue Or (CInt(m_iBitMap(iPower)) << iPower)
            Next

            'Set the return value
            GetBitMap = lReturnValue

            Exit Function
        Catch ex As Exception
        End Try
    End Function

End Class
