Namespace T4.Connections
	''' <summary>
	''' Whether a ConnectionSvrList is listening on all, some or none of its servers.
	''' </summary>
	Public Enum ConnectionSvrState
		Stopped = 0
		Listening
		PartiallyListening
		FailedToListen
	End Enum
End Namespace
