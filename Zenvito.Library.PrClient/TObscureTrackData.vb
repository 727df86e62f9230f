''' <summary>
''' Instance wrapper that hands track data to the shared ObscureData routine.
''' </summary>
Class TObscureTrackData
    Sub ObscureTrackData(ByVal strInTrackData As String, ByRef strOutTrackData As String)

        strOutTrackData = Zenvito.Library.Common.ObscureData.ObscureTrackData(strInTrackData)

    End Sub

End Class
