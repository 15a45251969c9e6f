Option Explicit On
Option Strict On

Partial Public Class ActiveMarketRequest
	''' <summary>
	''' Creates a request that has not started. The chart data cache follows the application's
	''' settings, and the contract's relations are taken at once when they are already loaded.
	''' </summary>
	Friend Sub New(ByVal poContract As Contract, ByVal pdtTradeDate As Date)
		MaxQueueWaitTime = MAX_QUEUE_WAIT_TIME
		moQueueLock = New Object()
		msRequestID = System.Guid.NewGuid().ToString()
		moContract = poContract
		mdtTradeDate = pdtTradeDate
		menStatus = ChartDataRequestStatus.NotStarted
		moPendingMarketFilters = New ArrayList()
		moMarkets = New Hashtable()
		moPendingChartDataRequests = New Hashtable()
		moResponseQueue = New Queue()
		mbChartDataCacheEnabled = ChartDataCacheManager.GetConfiguredDiskCacheEnabled()
		msChartDataCacheFilename = ChartDataCacheManager.GetConfiguredDiskCache()
		moContractRelations = moContract.Relations
		If moContractRelations.Complete Then
			moContractRelations_ContractRelationListComplete(moContractRelations)
		End If
	End Sub
End Class
