''' -----------------------------------------------------------------------------
''' <summary>
''' Used for sorting a list of Exchange names
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class ExchangeComparer
	Implements IComparer

	Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
		Dim loExchangeX As Exchange
		Dim loExchangeY As Exchange

		' Returns 0 for the same reference, which also covers both being Nothing.
		If x Is y Then Return 0
		If TypeOf (x) Is Exchange AndAlso TypeOf (y) Is Exchange Then
			loExchangeX = CType(x, Exchange)
			loExchangeY = CType(y, Exchange)

			' Culture-sensitive String.Compare, under which a Nothing description sorts first.
			Return String.Compare(loExchangeX.Description, loExchangeY.Description)
		Else
			'Non comparable objects, which kind comes first???
			If TypeOf (x) Is Exchange Then Return -1
			' An Exchange sorts before any other kind of object; two non-Exchanges throw.
			If TypeOf (y) Is Exchange Then Return 1
			Throw New Exception("ExchangeComparer::Compare Error - Neither object an exchange.")
		End If
	End Function
End Class
