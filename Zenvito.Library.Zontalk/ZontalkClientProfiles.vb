''' <summary>
''' The root of ZontalkClient.xml: the list of download profiles.
''' </summary>
<Serializable()>
Public Class ZontalkClientProfiles

    Public Property ZontalkProfiles As New List(Of ZontalkProfile)

End Class
