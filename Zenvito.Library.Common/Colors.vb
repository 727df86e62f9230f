Imports System.Drawing

Public Class Colors

#Region "Methods"

    ''' <summary>
    '''     Converts a color name or code to a color object.
    ''' </summary>
    ''' <param name="colorString">name or code of the color.</param>
    ''' <param name="color">converted color.</param>
    ''' <returns>0 on success, 1 on failure.</returns>
    Public Shared Function GetColorObject(ByVal colorString As String, _
                                          ByRef color As System.Drawing.Color) As Integer

        Dim returnCode As Integer = 1
        Dim converter As ColorConverter

        If (colorString Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnCode
        End If

        Try
            converter = New ColorConverter
            ' color is assigned only after a successful conversion, so on failure the caller's
            ' value is unchanged.
            color = CType(converter.ConvertFromString(colorString), System.Drawing.Color)
            returnCode = 0
        Catch oException As Exception
            ApplicationLog.LogException(oException, _
                                        0, New ErrorInfo, -1)
        End Try

        Return returnCode
    End Function

#End Region

End Class
