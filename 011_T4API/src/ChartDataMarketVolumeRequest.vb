' Fetches per-market traded volume for one contract and trade date, blocking the calling thread
' until the answer arrives. ProcessRequest subscribes to the shared ContractDataResponse event,
' sends the request, records its ID as pending, then waits on moQueueLock.
' MarketData_ContractDataResponse runs on another thread; it queues only the responses whose ID is
' pending and pulses the lock. ProcessMessage clears the pending ID and builds Data from the
' response. Whatever the outcome, the handler is removed, the elapsed time is recorded and
' ChartDataComplete is raised.
Imports T4.Messages

Partial Public Class ChartDataMarketVolumeRequest
	' Events
	Public Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As ChartDataMarketVolumeRequest)
	''' <summary>
	''' Read-only pair of a market ID and the TTV value reported for it; it can only be created
	''' inside this assembly, here by ProcessMessage.
	''' </summary>
	Public Class MarketTTV
		Public ReadOnly MarketID As String
		Public ReadOnly TTV As Integer
		Friend Sub New(psMarketId As String, piTTv As Integer)
			MarketID = psMarketId
			TTV = piTTv
		End Sub
	End Class
	' Instance vars
	Private ReadOnly MaxQueueWaitTime As Integer
	Private ReadOnly msRequestID As String
	Private ReadOnly moContract As Contract
	Private ReadOnly mdtTradeDate As Date
	' Outputs
	Private menStatus As ChartDataRequestStatus
	Private msFailMessage As String
	Private miProcessTimeMS As Decimal
	Private moPendingChartDataRequests As Hashtable
	Private moResponseQueue As Queue
	Private ReadOnly moQueueLock As Object
	Private marrData() As MarketTTV
	' Events
	Public Event ChartDataComplete As ChartDataCompleteEventHandler
	''' <summary>
	''' Attaches the callback before any processing, so it hears ChartDataComplete on success and on
	''' failure.
	''' </summary>
	Friend Sub New(ByVal poContract As Contract, ByVal pdtTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
		Me.New(poContract, pdtTradeDate)
		AddHandler Me.ChartDataComplete, poCallback
	End Sub
	ReadOnly Property Status() As ChartDataRequestStatus
		Get
			Return menStatus
		End Get
	End Property
	ReadOnly Property Contract() As Contract
		Get
			Return moContract
		End Get
	End Property
	ReadOnly Property RequestID() As String
		Get
			Return msRequestID
		End Get
	End Property
	ReadOnly Property StatusMessage() As String
		Get
			Return msFailMessage
		End Get
	End Property
	ReadOnly Property TradeDate() As Date
		Get
			Return mdtTradeDate
		End Get
	End Property
	ReadOnly Property TotalProcessTime() As Decimal
		Get
			Return miProcessTimeMS
		End Get
	End Property
	ReadOnly Property Data() As MarketTTV()
		Get
			Return marrData
		End Get
	End Property
	''' <summary>
	''' Matches the WaitCallback signature so the request can be queued on a worker thread; the
	''' state argument is ignored.
	''' </summary>
	Friend Sub ProcessRequest(ByVal poState As Object)
		Me.ProcessRequest()
	End Sub
	Friend Sub ProcessRequest()
		' Make sure only called once
		If menStatus <> ChartDataRequestStatus.Idle Then
			' A repeated call is only traced and returns before the Try, so ChartDataComplete is
			' not raised a second time.
			Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", msRequestID, menStatus)
			Exit Sub
		End If
		Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Processing request, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, mdtTradeDate)
		' Set state
		menStatus = ChartDataRequestStatus.Processing
		' Let's get the start time
		Dim oTimer As New PerformanceTimer(True)
		' Setup event handler
		AddHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
		Dim sRequestID As String
		Dim bRet As Boolean
		Try
			' Sending and recording the pending ID happen under moQueueLock, so a response that
			' arrives at once blocks in the handler until Monitor.Wait releases the lock, and it
			' is not lost.
			SyncLock moQueueLock
				' Request data
				sRequestID = moContract.Host.MarketData.RequestMarketTradeVolumeData(moContract.ExchangeID, moContract.ContractID, mdtTradeDate)
				' In Visual Basic, Nothing also equals String.Empty, so a missing ID counts as a
				' send failure; Exit Try leaves the lock and still runs Finally.
				If sRequestID = String.Empty Then
					' Fatal error
					menStatus = ChartDataRequestStatus.Failed
					msFailMessage = "Failed to send request to server."
					Exit Try
				Else
					' Add to list of pending request
					moPendingChartDataRequests.Add(sRequestID, sRequestID)
				End If
				Do While menStatus = ChartDataRequestStatus.Processing
					Dim oMsg As MsgChartContractData
					' Wait for responses
					If menStatus <> ChartDataRequestStatus.Processing Then
						Exit Do
					End If
					' Wait releases the lock while it sleeps and takes it back before returning;
					' False means MaxQueueWaitTime passed without a pulse. After a timeout,
					' messages already queued are still processed; if none are queued and the ID
					' is still pending, the request fails.
					If Not Threading.Monitor.Wait(moQueueLock, Me.MaxQueueWaitTime) Then
						If moResponseQueue.Count = 0 Then
							If moPendingChartDataRequests.Count > 0 Then
								' Timed out
								Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Request TIMEOUT.", msRequestID)
								menStatus = ChartDataRequestStatus.Failed
								msFailMessage = "Request timed out waiting for a response from the server."
								Exit Try
							Else
								' No pending requests, this is done
								Exit Do
							End If
						End If
					End If
					' Update status
					Do While moResponseQueue.Count > 0
						' A False result ends the drain, and because the status is then Failed,
						' the outer loop ends as well.
						oMsg = CType(moResponseQueue.Dequeue, MsgChartContractData)
						bRet = Me.ProcessMessage(oMsg)
						If bRet = False Then
							' Error
							menStatus = ChartDataRequestStatus.Failed
							msFailMessage = "Request failed at the server."
							Exit Do
						End If
					Loop
					' Determine if we are finished
					If menStatus = ChartDataRequestStatus.Processing AndAlso moPendingChartDataRequests.Count = 0 Then
						' All done and successful
						menStatus = ChartDataRequestStatus.CompletedSuccess
						' Only one ID is ever made pending, so the first matching response that
						' succeeds empties the list and ends the request here.
						Exit Do
					End If
				Loop
				' Check if failed
				If menStatus = ChartDataRequestStatus.Processing Then
					' Failure
					menStatus = ChartDataRequestStatus.Failed
					' This is reached when the loop exits while still Processing, for example
					' after a timeout with nothing pending and nothing queued. Any message set
					' earlier is kept.
					If String.IsNullOrEmpty(msFailMessage) Then
						msFailMessage = "Request failed."
					End If
				End If
			End SyncLock
		Catch ex As Exception
			' Any exception, including one thrown by the send call, fails the request; the Finally
			' block still reports completion.
			Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Error during processing: {1}", msRequestID, ex)
			menStatus = ChartDataRequestStatus.Failed
			msFailMessage = "Request failed."
		Finally
			' Remove event handler
			RemoveHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
			' Let's get the process time
			miProcessTimeMS = oTimer.StopMilliseconds()
			Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessRequest(, {0}), Process Time: {1:N0}ms, Trade Date: {2:MM/dd/yyyy}, ContractID: {3}", msRequestID, miProcessTimeMS, mdtTradeDate, moContract.ContractID)
			' Raised after the handler is removed, on the thread that ran ProcessRequest.
			RaiseEvent ChartDataComplete(Me)
		End Try
	End Sub
	''' <summary>
	''' Removes the response's ID from the pending list before checking its status, so a failed
	''' response still counts as answered. Returns False for Failed, NoPermission, any other status
	''' that is not Success, or a trade date that differs from the one requested. On success it
	''' replaces Data with a new array of the markets in response order; an empty Markets list gives
	''' an empty array.
	''' </summary>
	Private Function ProcessMessage(ByVal poMsg As MsgChartContractData) As Boolean
		' Remove from pending request list
		If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
			moPendingChartDataRequests.Remove(poMsg.RequestID)
		End If
		' Check fail
		If poMsg.Status = ChartRequestStatus.Failed Then
			Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request {1} failed.", msRequestID, poMsg.RequestID)
			menStatus = ChartDataRequestStatus.Failed
			Return False
		ElseIf poMsg.Status = ChartRequestStatus.NoPermission Then
			Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.", msRequestID, poMsg.RequestID)
			menStatus = ChartDataRequestStatus.Failed
			msFailMessage = "No Permission."
			Return False
		ElseIf poMsg.Status <> ChartRequestStatus.Success Then
			Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request failed, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, poMsg.TradeDate)
			Return False
		End If
		' Display
		Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data received, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, poMsg.TradeDate)
		' Make sure tradedate match
		If mdtTradeDate <> poMsg.TradeDate Then
			Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Recieved contract data response for the wrong trade date. TradeDate Requested: {1:MM/dd/yyyy}, TradeDate Recieved: {2:MM/dd/yyyy}", msRequestID, mdtTradeDate, poMsg.TradeDate)
			Return False
		End If
		' We are good to process
		Dim lstC As New List(Of MarketTTV)
		For Each oMkt As MsgChartContractData.MarketData In poMsg.Markets
			lstC.Add(New MarketTTV(oMkt.MarketID, oMkt.TTV))
		Next
		' Put data into arrays
		marrData = lstC.ToArray
		Return True
	End Function
	Private Sub MarketData_ContractDataResponse(ByVal poMsg As MsgChartContractData)
		' This event is defined in MarketData.
		' Marketdata is designed to route all responses to this event handler for all requests. If the requestID matches what we are looking 
		'	for, than it is ours and we can process it.
		SyncLock moQueueLock
			' Check to see if this message belongs to this request
			If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
				' Add message to the response queue and signal the request thread
				moResponseQueue.Enqueue(poMsg)
				' Wakes ProcessRequest out of Monitor.Wait; that thread resumes only after this
				' handler leaves the SyncLock.
				Threading.Monitor.PulseAll(moQueueLock)
			End If
		End SyncLock
	End Sub
End Class
