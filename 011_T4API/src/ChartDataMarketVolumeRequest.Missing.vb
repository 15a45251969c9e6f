Partial Public Class ChartDataMarketVolumeRequest
	''' <summary>
	''' Creates an idle request for the traded volumes of a contract's markets on one trade date.
	''' A response gap of 30 seconds times out, as in ActiveMarketRequest.
	''' </summary>
	Friend Sub New(ByVal poContract As Contract, ByVal pdtTradeDate As Date)
		MaxQueueWaitTime = 30000
		moQueueLock = New Object()
		msRequestID = System.Guid.NewGuid().ToString()
		moContract = poContract
		mdtTradeDate = pdtTradeDate
		menStatus = ChartDataRequestStatus.Idle
		moPendingChartDataRequests = New Hashtable()
		moResponseQueue = New Queue()
	End Sub
End Class
