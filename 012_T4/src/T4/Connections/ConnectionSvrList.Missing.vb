Namespace T4.Connections
	Partial Public Class ConnectionSvrConfiguration

		''' <summary>
		''' Lets callers index the list directly, as in poConfig(0).
		''' </summary>
		Default Public ReadOnly Property Server(ByVal index As Integer) As ConnectionServer
			Get
				Return Item(index)
			End Get
		End Property

		Partial Public Class ConnectionServer

			''' <summary>
			''' Lets callers index a server's settings directly, as in poConfig("HostAddress").
			''' </summary>
			Default Public ReadOnly Property Setting(ByVal key As String) As String
				Get
					Return Item(key)
				End Get
			End Property

		End Class

	End Class
End Namespace
