Option Explicit On
Option Strict On

#Region "ActiveMarketRequest"
''' <summary>
''' A request to load chart data
''' </summary>
''' <remarks></remarks>
Partial Public Class ActiveMarketRequest
	Private Const MAX_QUEUE_WAIT_TIME As Integer = 30000
	Private ReadOnly MaxQueueWaitTime As Integer

#Region " Responses "
	''' <summary>
	''' A request to load chart data is complete.
	''' </summary>
	''' <param name="poRequest">The request that has completed.</param>
	''' <remarks></remarks>
	Public Event ChartDataComplete(ByVal poRequest As ActiveMarketRequest)
#End Region

#Region " Members "
	' Parameters
	Private msRequestID As String
	Private moContract As Contract
	Private mdtTradeDate As Date

	' State
	Private menStatus As ChartDataRequestStatus
	Private msFailMessage As String
	Private miProcessTimeMS As Decimal

	' Tracking
	''' <summary>
	''' The list of contract relations for the associated contract.
	''' </summary>
	''' <remarks></remarks>
	Private WithEvents moContractRelations As ContractRelationList

	''' <summary>
	''' The list of market filters that have not completed.
	''' </summary>
	''' <remarks></remarks>
	Private moPendingMarketFilters As ArrayList

	''' <summary>
	''' Key: Market ID
	''' Value: Market
	''' </summary>
	''' <remarks></remarks>
	Private moMarkets As Hashtable

	''' <summary>
	''' The collection of server requests that are outstanding.
	''' Key: RequestID
	''' Value: RequestID
	''' </summary>
	''' <remarks></remarks>
	Private moPendingChartDataRequests As Hashtable

	''' <summary>
	''' The queue of messages received from the server.
	''' </summary>
	''' <remarks></remarks>
	Private moResponseQueue As Queue

	''' <summary>
	''' The synchronization lock for the object.
	''' </summary>
	''' <remarks></remarks>
	Private ReadOnly moQueueLock As Object

	'Cache
	Private mbChartDataCacheEnabled As Boolean
	Private msChartDataCacheFilename As String

	'Outputs
	Private mActiveMarketID As String
	Private mActiveMarketTTV As Integer

#End Region

#Region " Construction "
	''' <summary>
	''' Creates a request with a callback
	''' </summary>
	''' <param name="poContract"></param>
	''' <param name="pdtTradeDate"></param>
	''' <param name="poCallback"></param>
	''' <remarks></remarks>
	Friend Sub New(ByVal poContract As Contract, ByVal pdtTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
		Me.New(poContract, pdtTradeDate)
		' The callback is attached before processing can start, so it always sees the
		' completion event.
		AddHandler ChartDataComplete, poCallback
	End Sub
#End Region

#Region " Properties "
	''' <summary>
	''' The status of the request.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property Status() As ChartDataRequestStatus
		Get
			Return menStatus
		End Get
	End Property

	''' <summary>
	''' The associated contract.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property Contract() As Contract
		Get
			Return moContract
		End Get
	End Property

	''' <summary>
	''' The id of the request.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property RequestID() As String
		Get
			Return msRequestID
		End Get
	End Property

	''' <summary>
	''' A string explain the state of the request.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property StatusMessage() As String
		Get
			Return msFailMessage
		End Get
	End Property

	''' <summary>
	''' The trade date specific date for the request.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property TradeDate() As Date
		Get
			Return mdtTradeDate
		End Get
	End Property

	''' <summary>
	''' Returns the active market.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property Market() As Market
		Get
			' Until the request succeeds, no market is exposed.
			If menStatus <> ChartDataRequestStatus.Success Then
				Return Nothing
			End If

			If moMarkets.ContainsKey(mActiveMarketID) Then
				Return DirectCast(moMarkets(mActiveMarketID), Market)
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' The duration of the full request thus far.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property TotalProcessTime() As Decimal
		Get
			Return miProcessTimeMS
		End Get
	End Property
#End Region

#Region " Processing "
	''' <summary>
	''' Processes the setup in async mode.
	''' </summary>
	''' <param name="state">Not used.</param>
	''' <remarks></remarks>
	Friend Sub ProcessRequest( ByVal state As Object )
		' Do the work
		Me.ProcessRequest()
	End Sub

	''' <summary>
	''' Loads the chart data.
	''' </summary>
	''' <remarks></remarks>
	Friend Sub ProcessRequest()
		' A request runs only once, so a second call is logged and ignored.
		If menStatus <> ChartDataRequestStatus.NotStarted Then
			' Logging
			Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", msRequestID, menStatus)

			' Discontinue processing
			Exit Sub
		End If

		' Logging
		Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Processing request, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, mdtTradeDate)

		' Set the state, so that we don't fire until we have everything 
		menStatus = ChartDataRequestStatus.Processing

		' Time the perf of the call.
		Dim poPerfTimer As New PerformanceTimer( True )

		'Wait for markets
		SyncLock moQueueLock
			' PulseAll fires after every filter completion, not only the last one, so the
			' whole condition is checked again after each wakeup.
			While moContractRelations.Complete = False OrElse moPendingMarketFilters.Count > 0
				Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Waiting for markets to load.", msRequestID)
				' Waiting gives up the lock so the filter completion handlers can take it.
				Threading.Monitor.Wait(moQueueLock)
			End While
		End SyncLock

		' Logging
		Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Markets loaded, proceeding with request.", msRequestID)

		' capture incoming chart data messages.
		AddHandler moContract.Host.MarketData.ContractDataResponse, New MarketData.ContractDataResponseEventHandler( AddressOf MarketData_ContractDataResponse )

		Try
			Dim oNow As Date = Date.Now
			' This truncates to midnight, so any earlier date counts as historical. For
			' example, 14:30 today becomes 00:00 today, and a TradeDate of today is not less
			' than that, so it skips the cache.
			oNow = New Date(oNow.Year, oNow.Month, oNow.Day, 0, 0, 0, 0)

			If (mdtTradeDate < oNow) AndAlso (mbChartDataCacheEnabled = True) Then
				' This is historical data, so check the cache to determine if we need to go to the server. Current trade data is not cached.
				Dim oCacheMgr As New ChartDataCacheManager(moContract.Host, msChartDataCacheFilename, ChartDataCacheManager.CacheMode.Enabled)

				Dim oMarkets As ICollection = oCacheMgr.RetrieveActiveMarketData(moContract.ExchangeID, moContract.ContractID, ChartDataType.ActiveMarket, mdtTradeDate, mdtTradeDate)

				If oMarkets.Count > 0 Then
					If oMarkets.Count > 1 Then
						'Logging
						Tracing.WarnTrace("ActiveMarketRequest.ProcessRequest(), Cache reutrned more than one active market record. This is abnormal! Trade Date: {0:MM/dd/yyyy}, ContractID: {1}", mdtTradeDate, moContract.ContractID)
					End If

					' If the cache returns more than one record, the last one enumerated wins.
					For Each oMkt As ChartDataCacheManager.ActiveMarket In oMarkets
						mActiveMarketID = oMkt.MarketID
					Next

					' Logging
					Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), Active market recieved from cache. Trade Date: {0:MM/dd/yyyy}, ContractID: {1}, MarketID: {2}", mdtTradeDate, moContract.ContractID, mActiveMarketID)

					' The the cache contained the active market value
					menStatus = ChartDataRequestStatus.Success
					' Exit Sub inside Try still runs Finally, so the handler is removed and
					' ChartDataComplete is raised with Success.
					Exit Sub
				End If

			End If

			' Process the response until complete.
			' Monitor provides concurrency here, making sure that multithreaded scenarios work properly.
			Dim sPendingRequestID As String
			' The lock is held while each request is sent and its ID registered. The response
			' handler needs the same lock, so a reply that arrives at once waits until its ID
			' is in moPendingChartDataRequests instead of being dropped as unknown.
			SyncLock moQueueLock

				'Determine parent requestID
				sPendingRequestID = Contract.Host.MarketData.RequestMarketTradeVolumeData(Contract.ExchangeID, Contract.ContractID, mdtTradeDate)
				If sPendingRequestID = String.Empty Then
					menStatus = ChartDataRequestStatus.Failure
					msFailMessage = "Failed to send request to server."
					Exit Sub
				Else
					' Hashtable.Add throws on a duplicate ID. The Catch below turns that into
					' Failure with "Request failed."
					moPendingChartDataRequests.Add(sPendingRequestID, sPendingRequestID)
				End If

				'Determine requestID for back contracts
				'When querying back contracts the only the end date is asserted
				'This relates to active market calls for discontinued contracts.
				For Each oContractRelation As ContractRelation In moContractRelations
					' This uses the same relation test as the market loading, plus the rule
					' that the trade date must fall between StartDate and EndDate, both
					' inclusive.
					If Contract.ContractType = oContractRelation.ContractType AndAlso oContractRelation.Priority = 0 AndAlso mdtTradeDate >= oContractRelation.StartDate AndAlso mdtTradeDate <= oContractRelation.EndDate Then

						'Request market trade volume data
						sPendingRequestID = Contract.Host.MarketData.RequestMarketTradeVolumeData(oContractRelation.ExchangeID, oContractRelation.ContractID, mdtTradeDate)
						If sPendingRequestID = String.Empty Then
							menStatus = ChartDataRequestStatus.Failure
							msFailMessage = "Failed to send request to server."
							Exit Sub
						Else
							moPendingChartDataRequests.Add(sPendingRequestID, sPendingRequestID)
						End If

					End If
				Next


				While menStatus = ChartDataRequestStatus.Processing

					' Wait for a response up to the maximum wait time.
					Dim blnFound As Boolean = Threading.Monitor.Wait(moQueueLock, Me.MaxQueueWaitTime)

					' Check for a timeout.
					If blnFound = False Then
						' After a timeout, any queued messages are still processed. If nothing
						' is queued and nothing is pending, the loop ends with the status
						' still Processing, and the check after the loop turns that into
						' Failure.
						If moResponseQueue.Count = 0 Then
							If moPendingChartDataRequests.Count > 0 Then
								Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), Request TIMEOUT.")
								' Cut it off if it's taking too long.
								menStatus = ChartDataRequestStatus.Failure
								msFailMessage = "Request timed out waiting for a response from the server."
								Exit Sub
							Else
								Exit While
							End If
						End If
					End If

					While moResponseQueue.Count > 0
						Dim sg As T4.Messages.MsgChartContractData = DirectCast(moResponseQueue.Dequeue(), T4.Messages.MsgChartContractData)
						' Process the next message in the queue.
						If Me.ProcessMessage(sg) = False Then
							menStatus = ChartDataRequestStatus.Failure
							msFailMessage = "Request failed at the server."
							' This only leaves the inner loop. The outer loop then checks the
							' pending count and the status.
							Exit While
						End If
					End While

					If menStatus = ChartDataRequestStatus.Processing AndAlso moPendingChartDataRequests.Count = 0 Then
						menStatus = ChartDataRequestStatus.Success
						Exit While
					End If

				End While

				If menStatus = ChartDataRequestStatus.Processing Then
					menStatus = ChartDataRequestStatus.Failure
					' A specific message set earlier is kept.
					If String.IsNullOrEmpty(msFailMessage) Then msFailMessage = "Request failed."
				End If

			End SyncLock

			' The cache is written outside the lock and for any successful trade date.
			If (menStatus = ChartDataRequestStatus.Success) AndAlso (mbChartDataCacheEnabled = True) Then
				Dim oCacheMgr As New ChartDataCacheManager(moContract.Host, msChartDataCacheFilename, ChartDataCacheManager.CacheMode.Enabled)
				oCacheMgr.CacheActiveMarketData(New ChartDataCacheManager.ActiveMarket() {New ChartDataCacheManager.ActiveMarket(mdtTradeDate, moContract.ExchangeID, moContract.ContractID, mActiveMarketID, -1)})
			End If
		Catch ex As System.Exception
			' Logging
			Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), Error during processing: {0}", ex.ToString)

			' Terminate on failure.
			menStatus = ChartDataRequestStatus.Failure
			msFailMessage = "Request failed."

		Finally
			' Release the events.
			RemoveHandler moContract.Host.MarketData.ContractDataResponse, New MarketData.ContractDataResponseEventHandler( AddressOf MarketData_ContractDataResponse )

			' The time covers the wait for markets and any cache lookup, because Finally runs
			' on every exit.
			miProcessTimeMS = poPerfTimer.StopMilliseconds

			' Logging
			Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), Process Time: {0:N0}ms, Trade Date: {1:MM/dd/yyyy}, ContractID: {2}", miProcessTimeMS, mdtTradeDate, moContract.ContractID)

			' Let everyone know we're done.
			RaiseEvent ChartDataComplete(Me)
		End Try
	End Sub

	''' <summary>
	''' Processes an individual message.
	''' </summary>
	''' <param name="poMsg">The message to process.</param>
	''' <remarks></remarks>
	Private Function ProcessMessage(ByVal poMsg As T4.Messages.MsgChartContractData) As Boolean
		' Remove a pending item.
		If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
			' The ID is removed before the status is checked, so a failed reply still clears
			' its pending entry.
			moPendingChartDataRequests.Remove(poMsg.RequestID)
		End If

		If poMsg.Status = ChartRequestStatus.Failure Then
			' Logging
			Tracing.ErrorTrace("ActiveMarketRequest.ProcessMessage(), {0}, Contract data request {1} failed.", msRequestID, poMsg.RequestID)

			' Terminate on failure.
			menStatus = ChartDataRequestStatus.Failure
			Return False
		ElseIf poMsg.Status = ChartRequestStatus.NoPermission Then
			' Logging
			Tracing.ErrorTrace("ActiveMarketRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.", msRequestID, poMsg.RequestID)

			' Terminate on failure.
			menStatus = ChartDataRequestStatus.Failure
			msFailMessage = "No Permission."
			Return False
		ElseIf poMsg.Status <> ChartRequestStatus.Success Then
			' Logging
			Tracing.ErrorTrace("ActiveMarketRequest.ProcessContractDataMessage(), Contract data failure received for TradeDate: {0:MM/dd/yyyy}", poMsg.TradeDate)
			Return False
		End If

		' Logging
		Tracing.InfoTrace("ActiveMarketRequest.ProcessContractDataMessage(), Contract data received for TradeDate: {0:MM/dd/yyyy}", poMsg.TradeDate)

		'Check data message
		If mdtTradeDate <> poMsg.TradeDate Then
			' Logging
			Tracing.InfoTrace("ActiveMarketRequest.ProcessContractDataMessage(), Recieved contract data response for the wrong trade date. TradeDate Requested: {0:MM/dd/yyyy}, TradeDate Recieved: {1:MM/dd/yyyy}", mdtTradeDate, poMsg.TradeDate)
			' A reply for a different trade date makes the whole request fail, not just this
			' message.
			Return False
		End If

		Dim oContractDataRecord As T4.Messages.MsgChartContractData.MarketData

		For Each oContractDataRecord In poMsg.Markets
			' The highest TTV across every response wins, because mActiveMarketTTV carries
			' over between messages. Zero TTV is ignored, and on a tie the first market seen
			' is kept. For example, M1 at 500 and then M2 at 800 gives M2.
			If oContractDataRecord.TTV > 0 Then
				If mActiveMarketTTV = 0 OrElse oContractDataRecord.TTV > mActiveMarketTTV Then
					' A market is chosen only if one of the filters has loaded it. Otherwise
					' the Market property could not return it.
					If moMarkets.Contains(oContractDataRecord.MarketID) Then
						mActiveMarketID = oContractDataRecord.MarketID
						mActiveMarketTTV = oContractDataRecord.TTV
					End If
				End If
			End If
		Next

		Return True
	End Function
#End Region

#Region " Event Handlers "
	''' <summary>
	''' Contract relations are loaded.
	''' </summary>
	''' <param name="poList"></param>
	''' <remarks></remarks>
	Private Sub moContractRelations_ContractRelationListComplete(ByVal poList As ContractRelationList) Handles moContractRelations.ContractRelationListComplete
		' Logging
		Tracing.InfoTrace("ActiveMarketRequest.moContractRelations_ContractRelationListComplete(), Contract relations loaded. {0} related contracts.", poList.Count)

		SyncLock moQueueLock
			For Each oContractRelation As ContractRelation In poList

				' Only priority 0 relations with the same contract type as the request's
				' contract are loaded.
				If moContract.ContractType = oContractRelation.ContractType AndAlso oContractRelation.Priority = 0 Then
					' Create the filter for valid markets
					Dim oNonExpiredActiveMarketFilter As MarketList

					' RemoteTime is the server's clock. The non-expired filter is only created
					' for relations that have not ended, while the expired filter is always
					' created.
					If oContractRelation.EndDate >= moContract.Host.RemoteTime() Then
						oNonExpiredActiveMarketFilter = moContract.Host.MarketData.CreateMarketFilter(oContractRelation.ExchangeID, oContractRelation.ContractID, 0, ContractType.Any, StrategyType.None)
						AddHandler oNonExpiredActiveMarketFilter.MarketListComplete, AddressOf MarketFilter_MarketListComplete
						moPendingMarketFilters.Add(oNonExpiredActiveMarketFilter)

						' A filter can already be complete when it is created, and then the
						' completion event may never fire, so the handler is called directly.
						' The filter must be in moPendingMarketFilters first, or the handler
						' would reject it. If the event also fires later, the handler ignores
						' that second call.
						If oNonExpiredActiveMarketFilter.Complete Then
							MarketFilter_MarketListComplete(oNonExpiredActiveMarketFilter)
						End If
					End If

					' Create the filter for expired markets
					Dim oExpiredMarketFilter As MarketList = moContract.Host.MarketData.CreateExpiredMarketFilter(oContractRelation.ExchangeID, oContractRelation.ContractID, 0, ContractType.Any, StrategyType.None)
					AddHandler oExpiredMarketFilter.MarketListComplete, AddressOf MarketFilter_MarketListComplete
					moPendingMarketFilters.Add(oExpiredMarketFilter)

					If oExpiredMarketFilter.Complete Then
						MarketFilter_MarketListComplete(oExpiredMarketFilter)
					End If

				End If

			Next

			' The relation list is complete.
			Threading.Monitor.PulseAll(moQueueLock)
		End SyncLock
	End Sub

	''' <summary>
	''' Handles loaded markets from market filters.
	''' </summary>
	''' <param name="poMarketList"></param>
	''' <remarks>When this fires, add the markets to the proper contracts.</remarks>
	Private Sub MarketFilter_MarketListComplete(ByVal poMarketList As MarketList)
		SyncLock moQueueLock
			' Only process the first message from each filter.
			If moPendingMarketFilters.Contains(poMarketList) = False Then
				' Logging
				Tracing.ErrorTrace("ActiveMarketRequest.MarketFilter_MarketListComplete(), Unexpected Markets recieved for Exchg: {0}, Contract: {1}.", poMarketList.ExchangeID, poMarketList.ContractID)
				' Take no action.
				Exit Sub
			End If

			' Removing the filter here makes any later completion of the same filter fall into
			' the rejection branch above.
			moPendingMarketFilters.Remove( poMarketList )

			For Each oMarket As Market In poMarketList
				' The indexer overwrites a market already loaded by another filter, where Add
				' would throw.
				moMarkets(oMarket.MarketID) = oMarket
			Next

			' Logging
			Tracing.InfoTrace("ActiveMarketRequest.MarketFilter_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded. {3} filters pending.", poMarketList.ExchangeID, poMarketList.ContractID, poMarketList.Count, moPendingMarketFilters.Count)

			' A unit of async work is complete.
			Threading.Monitor.PulseAll(moQueueLock)
		End SyncLock
	End Sub

	''' <summary>
	''' Handles incoming messages from the server.
	''' </summary>
	''' <param name="poMsg"></param>
	''' <remarks></remarks>
	Private Sub MarketData_ContractDataResponse(ByVal poMsg As T4.Messages.MsgChartContractData)
		SyncLock moQueueLock
			' Responses on the shared MarketData for IDs this request did not send are
			' dropped.
			Dim blnEnqueue As Boolean = moPendingChartDataRequests.ContainsKey(poMsg.RequestID)
			' Only enqueue the message if it is the one the request is waiting for.
			If blnEnqueue = True Then
				moResponseQueue.Enqueue(poMsg)
				' A unit of async work is complete.
				Threading.Monitor.PulseAll(moQueueLock)
			End If
		End SyncLock
	End Sub
#End Region
End Class
#End Region
