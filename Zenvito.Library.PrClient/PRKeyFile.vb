''' <summary>
''' Holds an RSA key string with its expiry date, index and size.
''' </summary>
Public Class PRKeyFile
	Public RsaKey As String = ""
	Public RsaKeyExpiryDate As String = ""
	Public RsaKeyIndex As Int64
	Public RsaKeySize As Int64
End Class
