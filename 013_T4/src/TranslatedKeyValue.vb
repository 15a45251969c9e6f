''' <summary>
''' Pairs an integer value with a resource key. TranslatedKey and ToString look the key up on every
''' call, so displayed text follows the current resources and falls back to the key itself when no
''' translation exists.
''' </summary>
Public Class TranslatedKeyValue
	Private msKey As String
	Private miValue As Integer
	Public Sub New(ByVal pstrKey As String, ByVal piValue As Integer)
		msKey = pstrKey
		miValue = piValue
	End Sub
	Public ReadOnly Property Value As Integer
		Get
			Return miValue
		End Get
	End Property
	Public ReadOnly Property Key As String
		Get
			Return msKey
		End Get
	End Property
	Public ReadOnly Property TranslatedKey As String
		Get
			Return ResourceManager.GetResourceString(msKey)
		End Get
	End Property
	Public Overrides Function ToString() As String
		Return ResourceManager.GetResourceString(msKey)
	End Function
End Class
