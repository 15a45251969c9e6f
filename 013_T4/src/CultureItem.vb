''' <summary>
''' Pairs a CultureInfo with a display name fixed at construction; ToString returns the name, not
''' the culture.
''' </summary>
Public Class CultureItem
	Public Sub New(ByVal poCultureInfo As System.Globalization.CultureInfo, ByVal pstrDisplayName As String)
		CultureInfo = poCultureInfo
		DisplayName = pstrDisplayName
	End Sub

	Public ReadOnly DisplayName As String
	Public ReadOnly CultureInfo As System.Globalization.CultureInfo

	Public Overrides Function ToString() As String
		Return DisplayName
	End Function
End Class
