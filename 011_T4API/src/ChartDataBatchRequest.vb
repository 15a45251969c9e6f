' Collects chart data for one contract (plus its related contracts) or for one market over a range
' of trade dates, combining days already in the disk cache with batched server requests for the
' rest. The constructors record the request and, if a disk cache is configured, create a cache
' manager; the contract constructors also load contract relations and start market filters, whose
' completion handlers fill moMarkets and pulse moQueueLock. ProcessRequest runs once: it waits for
' those lists, sends server requests for the uncovered dates, merges cached days, then sleeps on
' the monitor while MarketData_ChartDataBatchResponse queues replies for ProcessMessage to merge
' by trade date. Every shared list and the status are guarded by moQueueLock. ChartDataComplete is
' raised when processing ends, and Data then builds the sorted result.
Imports T4.Messages

Friend Class ChartDataBatchRequest
    Implements IChartDataRequest

    ''' <summary>
    ''' Orders batch entries by ascending TradeDate so Data can sort the entries it pulls out of the
    ''' dictionary, whose enumeration order is not date order.
    ''' </summary>
    Public Class MarketDataComparer
        Implements IComparer(Of MsgChartDataBatch.MarketData)

        Function Compare(ByVal oMktData1 As MsgChartDataBatch.MarketData, ByVal oMktData2 As MsgChartDataBatch.MarketData) As Integer _
        Implements IComparer(Of MsgChartDataBatch.MarketData).Compare

            ' Ties return 0, but entries taken from moMarketDataHash never share a TradeDate
            ' because that dictionary is keyed by it.
            Return oMktData1.TradeDate.CompareTo(oMktData2.TradeDate)

        End Function

    End Class

    ''' <summary>
    ''' One contract to query, with the dates it is active; ComputeServerRequestDateRange clips the
    ''' requested dates to ActiveDates before anything is sent to the server.
    ''' </summary>
    Public Class ContractSpec
        Public ReadOnly ContractID As String
        Public ReadOnly ExchangeID As String
        Public ReadOnly ActiveDates As DateRange

        Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date)
            ExchangeID = psExchangeID
            ContractID = psContractID
            ActiveDates = New DateRange(pdtStartDate, pdtEndDate)
        End Sub
    End Class

    ''' <summary>
    ''' Applies to each single Monitor.Wait in ProcessRequest, not to the whole request: every pulse
    ''' starts a new wait, so a request that keeps receiving responses can run longer than this.
    ''' </summary>
    Private ReadOnly MaxQueueWaitTime As Integer = 55000 '55 seconds, throw request timeout (for now) at 55000

    Private moMarket As Market
    Private moContract As Contract
    Private moMarketData As MarketData
    Private menDataType As ChartDataType
    Private moRequestedDates As DateRange
    ''' <summary>
    ''' Starts empty and is widened with Expanded as cached ranges and server responses are
    ''' accounted for.
    ''' </summary>
    Private moProcessedDates As DateRange = DateRange.Empty
    Private mdtSessionStartTime As DateTime
    Private mdtSessionEndTime As DateTime
    Private msRequestID As String
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.None
    Private msFailMessage As String = String.Empty
    ''' <summary>
    ''' Set once, in the Finally block of ProcessRequest, from the timer started before any waiting.
    ''' </summary>
    Private miRequestProcessTimeMS As Decimal = 0

    ''' <summary>
    ''' Holds one entry per trade date, merged from cache and server; when a date arrives twice the
    ''' entry with the larger TTV is kept, and on equal TTV the existing one stays.
    ''' </summary>
    Private moMarketDataHash As New Dictionary(Of DateTime, MsgChartDataBatch.MarketData)
    ''' <summary>
    ''' Only the contract constructors assign this; for market requests it stays Nothing, which is
    ''' what makes ProcessRequest skip waiting for relations and market lists.
    ''' </summary>
    Private WithEvents moContractRelations As ContractRelationList

    ''' <summary>
    ''' The first entry is always the contract or market the request was built for, with unlimited
    ''' dates; related contracts are appended by the relations handler.
    ''' </summary>
    Private moRequestContracts As New List(Of ContractSpec)

    ''' <summary>
    ''' MarketList filters still loading; ProcessRequest will not send anything while this list is
    ''' non-empty.
    ''' </summary>
    Private moPendingMarketFilters As New ArrayList()
    ''' <summary>
    ''' MarketID to Market, fed by the market constructor or by completed filters, and read by
    ''' GetMarket when deciding which returned days may be cached.
    ''' </summary>
    Private moMarkets As New Hashtable()

    ''' <summary>
    ''' Outstanding server requests keyed by the ID RequestChartDataBatch returned; the request is
    ''' complete exactly when this becomes empty.
    ''' </summary>
    Private moPendingChartDataRequests As New Dictionary(Of String, ServerBatchRequest)
    ''' <summary>
    ''' Responses arrive on the event thread and are only enqueued there; ProcessRequest's thread
    ''' dequeues and processes them.
    ''' </summary>
    Private moResponseQueue As New Queue()

    ''' <summary>
    ''' Serves both as the lock for all shared state above and as the monitor object for Wait and
    ''' PulseAll.
    ''' </summary>
    Private ReadOnly moQueueLock As Object = New Object()

    Private moLocalCache As ChartDataCacheManager
    ''' <summary>
    ''' Built lazily by Data on first access after completion, then reused.
    ''' </summary>
    Private moMarketBarData As MarketChartData = Nothing

    ''' <summary>
    ''' Contract request: the contract itself plus any related contracts whose dates overlap the
    ''' request.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As DateTime, _
                   ByVal pdtEndTime As DateTime)

        ' A fresh GUID per request identifies it in trace output and through RequestID.
        msRequestID = System.Guid.NewGuid().ToString()

        moContract = poContract
        moMarketData = poContract.Host.MarketData
        menDataType = penDataType
        ' MinValue to MaxValue means the contract's own dates are never clipped in
        ' ComputeServerRequestDateRange.
        moRequestContracts.Add(New ContractSpec(moContract.ExchangeID, moContract.ContractID, Date.MinValue, Date.MaxValue))

        moRequestedDates = New DateRange(pdtStartDate, pdtEndDate)
        mdtSessionStartTime = pdtStartTime
        mdtSessionEndTime = pdtEndTime


        ' A reversed range is only logged; construction and later processing go on with it.
        If moRequestedDates.IsNormal = False Then
            Tracing.ErrorTrace(
                "ChartDataBatchRequest.New(), Invalid date range: Request end date preceeds request start date. Contract: {0}, DataType: {1}, Dates: {2}",
                poContract.ContractID,
                penDataType,
                moRequestedDates)
        End If

        ' Without a configured disk cache, moLocalCache stays Nothing and every cache read and
        ' write in ProcessRequest and ProcessMessage is skipped.
        If (ChartDataCacheManager.GetConfiguredDiskCacheEnabled()) Then
            moLocalCache = New ChartDataCacheManager(moContract.Host, ChartDataCacheManager.GetConfiguredDiskCache(), ChartDataCacheManager.CacheMode.Enabled)
        Else
            moLocalCache = Nothing
        End If

        ' Holding the lock while handlers are attached and filters registered makes completion
        ' handlers on other threads wait until the lists are consistent; handlers called directly
        ' on this thread re-enter the same lock without blocking.
        SyncLock moQueueLock

            ' Assigning the WithEvents field hooks the relations handler; it is then also called
            ' directly so relations that are already present are processed without waiting for the
            ' event.
            moContractRelations = moContract.Relations
            moContractRelations_ContractRelationListComplete(moContractRelations)

            Dim oMktFilter As MarketList
            ' The filter is added to moPendingMarketFilters before its Complete flag is checked,
            ' because the completion handler ignores any list it cannot find there.
            oMktFilter = moContract.Host.MarketData.CreateMarketFilter(moContract.ExchangeID, moContract.ContractID, 0, ContractType.Any, StrategyType.None)
            AddHandler oMktFilter.MarketListComplete, AddressOf MarketFilter_MarketListComplete

            moPendingMarketFilters.Add(oMktFilter)
            ' A filter that has already finished loading is handled at once so it does not stay in
            ' the pending list.
            If (oMktFilter.Complete) Then
                MarketFilter_MarketListComplete(oMktFilter)
            End If

            Dim oExpiredMktFilter As MarketList
            ' A second filter for the contract's expired markets, so markets that are no longer
            ' live are also present in moMarkets.
            oExpiredMktFilter = moContract.Host.MarketData.CreateExpiredMarketFilter(moContract.ExchangeID, moContract.ContractID, 0, ContractType.Any, StrategyType.None)
            AddHandler oExpiredMktFilter.MarketListComplete, AddressOf MarketFilter_MarketListComplete

            moPendingMarketFilters.Add(oExpiredMktFilter)
            If (oExpiredMktFilter.Complete) Then
                MarketFilter_MarketListComplete(oExpiredMktFilter)
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Passing MinValue for both session times turns session filtering off in ProcessRequest.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date)

        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, DateTime.MinValue, DateTime.MinValue)
    End Sub

    ''' <summary>
    ''' The callback is attached after the full constructor chain has run, and before ProcessRequest
    ''' can raise ChartDataComplete.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As DateTime, _
                   ByVal pdtEndTime As DateTime, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)

        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime)

        AddHandler ChartDataComplete, poCallback
    End Sub

    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, DateTime.MinValue, DateTime.MinValue, poCallback)
    End Sub

    ''' <summary>
    ''' Market request: no relations and no filters, only this market is registered, so
    ''' ProcessRequest does not wait before sending.
    ''' </summary>
    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As DateTime, _
                   ByVal pdtEndTime As DateTime)

        msRequestID = System.Guid.NewGuid().ToString()

        moMarket = poMarket
        moMarketData = moMarket.Host.MarketData
        menDataType = penDataType
        moRequestContracts.Add(New ContractSpec(moMarket.ExchangeID, moMarket.ContractID, Date.MinValue, Date.MaxValue))

        moRequestedDates = New DateRange(pdtStartDate, pdtEndDate)
        mdtSessionStartTime = pdtStartTime
        mdtSessionEndTime = pdtEndTime

        mdtSessionStartTime = pdtStartTime
        mdtSessionStartTime = pdtStartTime

        If moRequestedDates.IsNormal = False Then
            Tracing.ErrorTrace(
                "ChartDataBatchRequest(), Invalid date range: Request end date preceeds request start date. Market: {0}, DataType: {1}, Dates: {2}",
                moMarket.MarketID,
                penDataType,
                moRequestedDates)
        End If

        If (ChartDataCacheManager.GetConfiguredDiskCacheEnabled()) Then
            moLocalCache = New ChartDataCacheManager(moMarket.Host, ChartDataCacheManager.GetConfiguredDiskCache(), ChartDataCacheManager.CacheMode.Enabled)
        Else
            moLocalCache = Nothing
        End If

        ' Registered so GetMarket can find it when ProcessMessage decides which returned days to
        ' cache.
        moMarkets(moMarket.MarketID) = moMarket

    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date)

        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, DateTime.MinValue, DateTime.MinValue)
    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As DateTime, _
                   ByVal pdtEndTime As DateTime, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)

        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime)

        AddHandler ChartDataComplete, poCallback
    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, DateTime.MinValue, DateTime.MinValue, poCallback)
    End Sub

    ''' <summary>
    ''' Raised from the Finally block of the first ProcessRequest call, whatever the final status,
    ''' on the thread running ProcessRequest and after moQueueLock has been released.
    ''' </summary>
    Public Event ChartDataComplete As IChartDataRequest.ChartDataCompleteEventHandler Implements IChartDataRequest.ChartDataComplete

    Public ReadOnly Property Status As ChartDataRequestStatus Implements IChartDataRequest.Status
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property
    Public ReadOnly Property RequestedDataType As ChartDataType Implements IChartDataRequest.RequestedDataType
        Get
            Return menDataType
        End Get
    End Property
    Public ReadOnly Property RequestID As String Implements IChartDataRequest.RequestID
        Get
            Return msRequestID
        End Get
    End Property
    Public ReadOnly Property StatusMessage As String Implements IChartDataRequest.StatusMessage
        Get
            Return msFailMessage
        End Get
    End Property
    Public ReadOnly Property TradeDatesRequested As DateRange Implements IChartDataRequest.TradeDatesRequested
        Get
            Return moRequestedDates
        End Get
    End Property
    Public ReadOnly Property TradeDatesProcessed As DateRange Implements IChartDataRequest.TradeDatesProcessed
        Get
            Return moProcessedDates
        End Get
    End Property

    Public ReadOnly Property RequestedStartTime As Date Implements IChartDataRequest.RequestedStartTime
        Get
            Return mdtSessionStartTime
        End Get
    End Property

    Public ReadOnly Property RequestedEndTime As Date Implements IChartDataRequest.RequestedEndTime
        Get
            Return mdtSessionEndTime
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing until the status is Complete, so a failed or unfinished request exposes no
    ''' data.
    ''' </summary>
    Public ReadOnly Property Data As MarketChartData Implements IChartDataRequest.Data
        Get

            If (menStatus <> ChartDataRequestStatus.Complete) Then
                Return Nothing
            End If

            If (moMarketBarData Is Nothing) Then

                Dim olData As New List(Of MsgChartDataBatch.MarketData)
                ' Values are copied into a list and sorted because the dictionary does not
                ' enumerate in trade date order.
                For Each oMkt As MsgChartDataBatch.MarketData In moMarketDataHash.Values
                    olData.Add(oMkt)
                Next

                olData.Sort(New MarketDataComparer())
                moMarketBarData = New MarketChartData(olData.ToArray(), menDataType)
            End If


            Return moMarketBarData
        End Get
    End Property

    ''' <summary>
    ''' Counts distinct trade dates collected from cache and server, not the number of days in
    ''' TradeDatesProcessed.
    ''' </summary>
    Public ReadOnly Property TradeDaysProcessed As Integer Implements IChartDataRequest.TradeDaysProcessed
        Get
            Return moMarketDataHash.Count
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime As Decimal Implements IChartDataRequest.TotalProcessTime
        Get
            Return miRequestProcessTimeMS
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for IDs that were never registered, which in ProcessMessage prevents those
    ''' days from being cached.
    ''' </summary>
    Public Function GetMarket(ByVal psMarketID As String) As Market Implements IChartDataRequest.GetMarket

        If (moMarkets.ContainsKey(psMarketID)) Then
            Return CType(moMarkets(psMarketID), Market)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Takes a single Object so it fits thread pool style callbacks; the state argument is ignored.
    ''' </summary>
    Friend Sub ProcessRequest(ByVal state As Object)
        ProcessRequest()
    End Sub

    ''' <summary>
    ''' Blocks the calling thread until the request completes, fails or times out, then raises
    ''' ChartDataComplete.
    ''' </summary>
    Friend Sub ProcessRequest()

        ' A second call only logs and returns; it sits before the Try, so it does not raise
        ' ChartDataComplete again.
        If (menStatus <> ChartDataRequestStatus.None) Then

            Tracing.ErrorTrace(
                "ChartDataBatchRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}",
                msRequestID,
                menStatus)

            Return
        End If

        menStatus = ChartDataRequestStatus.Processing

        '
        'Session Filter (data type specific)
        '
        Dim mbSessionFilters As Boolean
        ' Filtering is off when the start time is MinValue or equals the end time. For example,
        ' 08:30 to 15:15 yields "08:30 to 15:15"; MinValue yields "None". The flag only shapes
        ' this log text; the raw times still go to the cache and server.
        Select Case mdtSessionStartTime
            Case Date.MinValue, mdtSessionEndTime
                mbSessionFilters = False

            Case Else
                mbSessionFilters = True
        End Select

        Dim msSessionFilter As String
        If (mbSessionFilters) Then
            msSessionFilter = String.Format("{0:HH:mm} to {1:HH:mm}", mdtSessionStartTime, mdtSessionEndTime)
        Else
            msSessionFilter = String.Format("None")
        End If

        If (moMarket IsNot Nothing) Then
            Tracing.InfoTrace(
                "ChartDataBatchRequest.ProcessRequest(), {0}, Processing 'Market' request: MarketID: {1}, DataType: {2}, Dates: {3}, Session: {4} ...",
                msRequestID,
                moMarket.MarketID,
                menDataType,
                moRequestedDates,
                msSessionFilter)
        Else
            Tracing.InfoTrace(
                "ChartDataBatchRequest.ProcessRequest(), {0}, Processing 'Contract' request: ContractID: {1}, DataType: {2}, Dates: {3}, Session: {4} ...",
                msRequestID,
                moContract.ContractID,
                menDataType,
                moRequestedDates,
                msSessionFilter)
        End If

        Dim oTimer As New PerformanceTimer(True)

        ' Monitor.Wait releases the lock so the relations and filter handlers can run; each of
        ' their PulseAll calls wakes this loop to check both conditions again. There is no timeout
        ' on this wait.
        If (moContractRelations IsNot Nothing) Then
            SyncLock moQueueLock

                Do While ((moContractRelations.Complete = False) OrElse (moPendingMarketFilters.Count > 0))
                    Tracing.InfoTrace(
                        "ChartDataBatchRequest.ProcessRequest(), {0}, Waiting for markets to load.",
                        msRequestID)
                    Threading.Monitor.Wait(moQueueLock)
                Loop

            End SyncLock

            Tracing.InfoTrace(
                    "ChartDataBatchRequest.ProcessRequest(), {0}, Markets loaded, proceeding with request.",
                    msRequestID)
        End If

        ' Register for response messages before we send our requests.
        AddHandler moMarketData.ChartDataBatchResponse, AddressOf MarketData_ChartDataBatchResponse

        ' Contract requests pass an empty MarketID to both the cache and the server.
        Dim msMarketID As String = String.Empty
        If (moMarket IsNot Nothing) Then
            msMarketID = moMarket.MarketID
        End If

        Try

            Dim olCachedRanges As New List(Of DateRange)

            SyncLock moQueueLock

                For Each oContractSpec As ContractSpec In moRequestContracts

                    'Check for cached data.
                    Dim olContractCachedRanges As New List(Of DateRange)
                    If Not moLocalCache Is Nothing Then
                        ' Cached ranges are used per contract to shrink its server requests, and
                        ' also collected across contracts to update the processed dates later.
                        olContractCachedRanges = moLocalCache.RetrieveBatchDateRanges(oContractSpec.ExchangeID, oContractSpec.ContractID, msMarketID, menDataType, mdtSessionStartTime, mdtSessionEndTime, moRequestedDates)
                        olCachedRanges.AddRange(olContractCachedRanges)
                    End If

                    'Compute server reqest dates.
                    Dim olServerRequestRange As List(Of DateRange) = ComputeServerRequestDateRange(olContractCachedRanges, oContractSpec.ActiveDates, moRequestedDates)

                    'Get data from server.
                    For Each oDateRange As DateRange In olServerRequestRange

                        ' Each uncovered piece of the date range becomes its own server request,
                        ' tracked separately.
                        Dim strRequestID As String = moMarketData.RequestChartDataBatch(oContractSpec.ExchangeID, oContractSpec.ContractID, msMarketID, menDataType, oDateRange.StartDate, oDateRange.EndDate, mdtSessionStartTime, mdtSessionEndTime)
                        ' An empty ID means the request was not sent. Returning here still runs
                        ' the Finally block, so the handler is removed and ChartDataComplete is
                        ' raised with status Failed.
                        If (String.IsNullOrEmpty(strRequestID)) Then
                            Tracing.ErrorTrace(
                                "ChartDataBatchRequest.ProcessRequest(), {0}, Failed to send request to server.")
                            menStatus = ChartDataRequestStatus.Failed
                            msFailMessage = "Failed to send request to server."
                            Return
                        End If

                        ' The stored date range is compared in ProcessMessage with the dates the
                        ' server actually returned.
                        moPendingChartDataRequests.Add(strRequestID, New ServerBatchRequest(strRequestID, oDateRange))
                    Next

                Next

                'Get data from cache.
                If Not moLocalCache Is Nothing Then

                    For Each ContractSpec As ContractSpec In moRequestContracts

                        ' Cached days are merged only after all server requests are out, so the
                        ' server can be working while the cache is read.
                        Dim olData As List(Of MsgChartDataBatch.MarketData) = moLocalCache.RetrieveBatchData(ContractSpec.ExchangeID, ContractSpec.ContractID, msMarketID, menDataType, mdtSessionStartTime, mdtSessionEndTime, moRequestedDates)
                        Dim oMktData As MsgChartDataBatch.MarketData = Nothing

                        For Each oData As MsgChartDataBatch.MarketData In olData
                            oMktData = Nothing
                            If moMarketDataHash.TryGetValue(oData.TradeDate, oMktData) Then
                                ' Same merge rule as for server data: the entry with the larger
                                ' TTV wins.
                                If (oMktData.TTV < oData.TTV) Then
                                    moMarketDataHash(oData.TradeDate) = oData
                                End If
                            Else
                                moMarketDataHash.Add(oData.TradeDate, oData)
                            End If
                        Next
                    Next


                    'Update processed dates.
                    For Each oDateRange As DateRange In olCachedRanges
                        ' Only the part of each cached range that lies inside the requested dates
                        ' counts as processed.
                        moProcessedDates = moProcessedDates.Expanded(DateRange.Intersection(moRequestedDates, oDateRange))
                    Next

                End If

                'Check status, if cached data completed the request, then we are done.
                If (moPendingChartDataRequests.Count = 0) Then
                    menStatus = ChartDataRequestStatus.Complete
                End If

                ' Process responses until we receive a failed message, disconnect, 
                ' our request completes or the request times out.
                Do While (menStatus = ChartDataRequestStatus.Processing)

                    ' Release the lock and try to aquire it again when we are pulsed or after the wait timeout.
                    Dim bPulsed As Boolean = Threading.Monitor.Wait(moQueueLock, MaxQueueWaitTime)

                    If (bPulsed = False) Then

                        'We waited the timeout period and no pulse was recived.

                        'We may have buffered a response message while we were waiting to reaquire the queue lock, 
                        ' check to see if we have any pending messages before failing the request.
                        If (moResponseQueue.Count = 0) Then

                            If (moPendingChartDataRequests.Count = 0) Then
                                'No responses, but no pending requests... we are done.
                                Exit Do
                            Else

                                Tracing.ErrorTrace(
                                    "ChartDataBatchRequest.ProcessRequest(), {0}, Request TIMEOUT.",
                                    msRequestID)

                                menStatus = ChartDataRequestStatus.Failed
                                msFailMessage = "Request timed out waiting for a response from the server."
                                Return
                            End If
                        End If

                    End If

                    ' Process any pending responses in the response queue.
                    Dim oMsg As MsgChartDataBatch
                    Do While (moResponseQueue.Count > 0)

                        ' Only MsgChartDataBatch objects are ever enqueued, by
                        ' MarketData_ChartDataBatchResponse.
                        oMsg = CType(moResponseQueue.Dequeue(), MsgChartDataBatch)

                        ProcessMessage(oMsg)

                        ' On failure draining stops, and any messages still queued are never
                        ' processed.
                        If (menStatus = ChartDataRequestStatus.Failed) Then
                            Exit Do
                        End If
                    Loop

                    ' Checked after every drain, so follow-up requests added by ProcessMessage
                    ' keep the loop going until they are answered too.
                    If (moPendingChartDataRequests.Count = 0) Then
                        menStatus = ChartDataRequestStatus.Complete
                        Exit Do
                    End If
                Loop

                'Updates Status - in case the loop failed.
                If (menStatus = ChartDataRequestStatus.Processing) Then
                    menStatus = ChartDataRequestStatus.Failed
                    If String.IsNullOrEmpty(msFailMessage) Then
                        msFailMessage = "Request failed."
                    End If

                End If

                ' Leaving the SyncLock releases moQueueLock before the Finally block runs.
                Return

            End SyncLock

        Catch ex As Exception
            Tracing.ErrorTrace(
                "ChartDataBatchRequest.ProcessRequest(), {0}, Error during processing: {1}",
                msRequestID,
                ex)

            ' Any exception, including one from the cache manager or a handler, ends the request
            ' as Failed.
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "Request failed."

        Finally

            ' Don't let any new responses come in.
            RemoveHandler moMarketData.ChartDataBatchResponse, AddressOf MarketData_ChartDataBatchResponse

            miRequestProcessTimeMS = oTimer.StopMilliseconds()

            Tracing.InfoTrace(
                "ChartDataBatchRequest.ProcessRequest(), {0}, Request complete. Status: {1}, Process Time: {2:N0}ms",
                msRequestID,
                menStatus,
                miRequestProcessTimeMS)

            ' Subscribers run on this thread without moQueueLock held, so they can read Status and
            ' Data without blocking.
            RaiseEvent ChartDataComplete(Me)

        End Try

    End Sub

    ''' <summary>
    ''' Called only from ProcessRequest with moQueueLock held. Checks run in this order: server
    ''' failure, missing permission, unknown request ID, incomplete date coverage; only then is the
    ''' data merged and possibly cached.
    ''' </summary>
    Private Sub ProcessMessage(ByVal poMsg As MsgChartDataBatch)

        ' Check for server level failure (data request failed on the server).
        If (poMsg.Status = ChartRequestStatus.Failed) Then
            Tracing.ErrorTrace(
                "ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request {1} failed.",
                msRequestID,
                poMsg.RequestID)

            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "Request failed."
            Return
        End If

        If (poMsg.Status = ChartRequestStatus.NoPermission) Then
            Tracing.ErrorTrace(
                "ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request {1} failed - No Permission.",
                msRequestID,
                poMsg.RequestID)

            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "No Permission."
            Return
        End If

        '
        ' Look up the PendingChartDataRequest associated with this Response.
        '
        Dim oPendingChartDataRequest As ServerBatchRequest = Nothing
        ' A response whose ID is not pending fails the whole request; the event handler normally
        ' keeps such messages out of the queue.
        If (moPendingChartDataRequests.TryGetValue(poMsg.RequestID, oPendingChartDataRequest) = False) Then
            Tracing.ErrorTrace(
                "ChartDataBatchRequest.ProcessMessage(), {0}, Unable to locate request details for server response {1}.",
                msRequestID,
                poMsg.RequestID)

            menStatus = ChartDataRequestStatus.Failed
            Return
        End If

        ' Are we missing data at the beginning of the range?
        If ((poMsg.Status <> ChartRequestStatus.DataLimitExceeded AndAlso
             oPendingChartDataRequest.RequestDates.Equals(New DateRange(poMsg.TradeDateStart, poMsg.TradeDateEnd)) = False)) Then

            ' Current data period does not match the dates we requested, so we are missing data.
            Tracing.InfoTrace(
                "ChartDataBatchRequest.ProcessContractDataMessage(), {0}, Chart data received for TradeDates: {1:MM/dd/yyyy} to {2:MM/dd/yyyy}, Requested: {3}",
                msRequestID,
                poMsg.TradeDateStart,
                poMsg.TradeDateEnd,
                oPendingChartDataRequest.RequestDates)


            ' Example: requested 1 to 31 March, received 10 to 31 March gives a missing range of 1
            ' to 9 March. Received 1 to 25 March gives 1 March to 28 February, which is not
            ' normal, so the request fails below.
            Dim oMissingDateRange As New DateRange(oPendingChartDataRequest.RequestDates.StartDate, poMsg.TradeDateStart.AddDays(-1))

            If (oMissingDateRange.IsNormal) Then
                Dim strRequestID As String

                ' The follow-up copies the exchange, contract, market and data type from the
                ' response, so it targets the same contract as the original request.
                strRequestID = moMarketData.RequestChartDataBatch(poMsg.ExchangeID, poMsg.ContractID, poMsg.MarketID, poMsg.DataType, oMissingDateRange.StartDate, oMissingDateRange.EndDate, mdtSessionStartTime, mdtSessionEndTime)
                If (String.IsNullOrEmpty(strRequestID)) Then
                    Tracing.ErrorTrace(
                        "ChartDataBatchRequest.ProcessMessage(), {0}, Failed to send request to server.")
                    menStatus = ChartDataRequestStatus.Failed
                    Return
                End If

                ' The follow-up is added before the original is removed, so the pending count
                ' never reaches zero in between.
                moPendingChartDataRequests.Add(strRequestID, New ServerBatchRequest(strRequestID, oMissingDateRange))

            Else
                Tracing.ErrorTrace(
                   "ChartDataBatchRequest.ProcessMessage(), Unable to request additional data.")
                menStatus = ChartDataRequestStatus.Failed
                Return

            End If

        Else
            Tracing.InfoTrace(
                "ChartDataBatchRequest.ProcessMessage(), {0}, Chart data received for TradeDates: {1:MM/dd/yyyy} to {2:MM/dd/yyyy}, NoCache: {3}",
                msRequestID,
                poMsg.TradeDateStart,
                poMsg.TradeDateEnd,
                (CType(poMsg.Flags, ChartRequestFlags) And ChartRequestFlags.NoDiskCache) = ChartRequestFlags.NoDiskCache)
        End If

        ' Remove the request from our pending list.
        moPendingChartDataRequests.Remove(poMsg.RequestID)

        ' If we exceeded the data limits no sense continuing to process the request.
        If (poMsg.Status = ChartRequestStatus.DataLimitExceeded) Then
            Tracing.InfoTrace(
                "ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request exceeds allowable data limits.",
                msRequestID)

            Return
        End If

        ' If we made it here we have received a valid response, add the data to our collection.
        moProcessedDates = moProcessedDates.Expanded(New DateRange(poMsg.TradeDateStart, poMsg.TradeDateEnd))

        ' Nothing is written to disk when the server set NoDiskCache or no cache manager exists.
        If ((CType(poMsg.Flags, ChartRequestFlags) And ChartRequestFlags.NoDiskCache) <> ChartRequestFlags.NoDiskCache) AndAlso (moLocalCache IsNot Nothing) Then

            Dim oCacheDateRange As DateRange = DateRange.Empty
            Dim olCacheData As New List(Of MsgChartDataBatch.MarketData)

            For Each oMarketData As MsgChartDataBatch.MarketData In poMsg.BatchData

                ' Only days earlier than the market's current trade date are cached, so the
                ' still-changing current day is never stored; days for markets unknown to
                ' GetMarket are skipped too.
                Dim oMarket As Market = GetMarket(oMarketData.MarketID)

                If ((oMarket IsNot Nothing) AndAlso (oMarket.GetTradeDate() > oMarketData.TradeDate)) Then
                    olCacheData.Add(oMarketData)
                    oCacheDateRange = oCacheDateRange.Expanded(oMarketData.TradeDate)
                End If

            Next


            ' The cached range is stretched back to the response start. For example, a response
            ' for 1 to 31 March whose first cacheable entry is 3 March is cached as starting on 1
            ' March, so later cache lookups treat 1 and 2 March as covered. The end is not
            ' stretched.
            If ((oCacheDateRange.IsEmpty = False) AndAlso (poMsg.TradeDateStart < oCacheDateRange.StartDate)) Then
                'We cache ranges based on the bounding range for which the entire subrange was recieved in the response.
                oCacheDateRange = oCacheDateRange.Expanded(poMsg.TradeDateStart)
            End If

            If ((oCacheDateRange.IsEmpty = False) AndAlso (olCacheData.Count > 0)) Then
                moLocalCache.CacheChartBatchData(poMsg.ExchangeID, poMsg.ContractID, poMsg.MarketID, poMsg.DataType, poMsg.SessionStartTime, poMsg.SessionEndTime, oCacheDateRange, olCacheData)
            End If

        End If


        'Look up the market associated with this bar data
        Dim oPendingMarketData As MsgChartDataBatch.MarketData = Nothing

        ' Every returned day is merged, including the current day that was not cached, with the
        ' larger TTV winning on duplicates.
        For Each oMarketData As MsgChartDataBatch.MarketData In poMsg.BatchData

            oPendingMarketData = Nothing
            If moMarketDataHash.TryGetValue(oMarketData.TradeDate, oPendingMarketData) Then
                If (oPendingMarketData.TTV < oMarketData.TTV) Then
                    moMarketDataHash(oMarketData.TradeDate) = oMarketData
                End If
            Else
                moMarketDataHash.Add(oMarketData.TradeDate, oMarketData)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns the date ranges this contract still needs from the server: the requested dates
    ''' clipped to the contract's active dates, minus every cached range.
    ''' </summary>
    Private Function ComputeServerRequestDateRange(ByVal poCacheRanges As List(Of DateRange), ByVal poContractRange As DateRange, ByVal poRequestRange As DateRange) As List(Of DateRange)

        Dim olRanges As New List(Of DateRange)

        ' If the contract was not active during the requested dates, the result is empty and
        ' nothing is sent for it.
        poRequestRange = DateRange.Intersection(poRequestRange, poContractRange)

        If (poRequestRange.IsEmpty) Then
            Return olRanges
        End If

        olRanges.Add(poRequestRange)

        ' Each cached range is removed from every piece left over from earlier cached ranges.
        ' DateRange.Remove can return several pieces, so the list can grow as gaps are cut out of
        ' the middle.
        For Each _DateRange As DateRange In poCacheRanges

            Dim olNewRanges As New List(Of DateRange)

            For Each oDateRange As DateRange In olRanges
                olNewRanges.AddRange(DateRange.Remove(oDateRange, _DateRange))
            Next

            olRanges = olNewRanges
        Next

        Return olRanges

    End Function


    ''' <summary>
    ''' Adds related contracts of the same contract type with priority 0 that overlap the requested
    ''' dates, limited to each relation's own dates, and starts market filters for them.
    ''' </summary>
    Private Sub moContractRelations_ContractRelationListComplete(ByVal poList As ContractRelationList) Handles moContractRelations.ContractRelationListComplete
        Tracing.InfoTrace(
            "ChartDataBatchRequest.moContractRelations_ContractRelationListComplete(), Contract relations loaded. {0} related contracts.",
            poList.Count)

        SyncLock moQueueLock
            For Each oContractRelation As ContractRelation In poList

                'Do not load data for previous contracts or backup contracts.
                If ((moContract.ContractType = oContractRelation.ContractType) AndAlso oContractRelation.Priority = 0) Then

                    Dim oContractDateRange As New DateRange(oContractRelation.StartDate, oContractRelation.EndDate)

                    If (moRequestedDates.Intersects(oContractDateRange)) Then
                        moRequestContracts.Add(New ContractSpec(oContractRelation.ExchangeID, oContractRelation.ContractID, oContractRelation.StartDate, oContractRelation.EndDate))

                        'Only checks for markets when the contract is still live.
                        If (oContractRelation.EndDate >= moContract.Host.RemoteTime()) Then

                            Dim oMktFilter As MarketList
                            oMktFilter = moContract.Host.MarketData.CreateMarketFilter(oContractRelation.ExchangeID, oContractRelation.ContractID, 0, ContractType.Any, StrategyType.None)
                            AddHandler oMktFilter.MarketListComplete, AddressOf MarketFilter_MarketListComplete

                            moPendingMarketFilters.Add(oMktFilter)
                            If (oMktFilter.Complete) Then
                                MarketFilter_MarketListComplete(oMktFilter)
                            End If

                        End If

                        Dim oExpiredMktFilter As MarketList
                        oExpiredMktFilter = moContract.Host.MarketData.CreateExpiredMarketFilter(oContractRelation.ExchangeID, oContractRelation.ContractID, 0, ContractType.Any, StrategyType.None)
                        AddHandler oExpiredMktFilter.MarketListComplete, AddressOf MarketFilter_MarketListComplete

                        moPendingMarketFilters.Add(oExpiredMktFilter)
                        If (oExpiredMktFilter.Complete) Then
                            MarketFilter_MarketListComplete(oExpiredMktFilter)
                        End If

                    End If

                End If

            Next

            ' This wakes ProcessRequest to check again whether the relations and market lists have loaded.
            Threading.Monitor.PulseAll(moQueueLock)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Handles each completed filter once: lists no longer pending, for example one already handled
    ''' by a direct call and then signalled again by its event, are logged and ignored.
    ''' </summary>
    Private Sub MarketFilter_MarketListComplete(ByVal poMarketList As MarketList)

        SyncLock moQueueLock
            If (moPendingMarketFilters.Contains(poMarketList) = False) Then

                Tracing.ErrorTrace(
                    "ChartDataBatchRequest.MarketFilter_MarketListComplete(), Unexpected Markets recieved for Exchg: {0}, Contract: {1}.",
                    poMarketList.ExchangeID,
                    poMarketList.ContractID)

                Return
            End If

            moPendingMarketFilters.Remove(poMarketList)

            Tracing.InfoTrace(
                "ChartDataBatchRequest.MarketFilter_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded. {3} filters pending.",
                poMarketList.ExchangeID,
                poMarketList.ContractID,
                poMarketList.Count,
                moPendingMarketFilters.Count)

            For Each oMarket As Market In poMarketList
                ' A market ID seen in more than one list keeps the last Market stored.
                moMarkets(oMarket.MarketID) = oMarket
            Next

            ' Each completion pulses, and ProcessRequest waits until the pending filter list is
            ' empty.
            Threading.Monitor.PulseAll(moQueueLock)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Runs on the thread raising MarketData's event and may see responses to other requests; only
    ''' IDs in moPendingChartDataRequests are queued, and their round-trip timer is stopped for
    ''' tracing.
    ''' </summary>
    Private Sub MarketData_ChartDataBatchResponse(ByVal poMsg As MsgChartDataBatch)

        SyncLock moQueueLock
            Dim oRequest As ServerBatchRequest = Nothing
            If (moPendingChartDataRequests.TryGetValue(poMsg.RequestID, oRequest)) Then

                Dim decRemoteMS As Decimal = oRequest.Timer.StopMilliseconds()

                Tracing.InfoTrace(
                    "ChartDataBatchRequest.MarketData_ChartDataBatchResponse(), RequestID: {0}, Round-Trip time: {1:N2}ms",
                    poMsg.RequestID,
                    decRemoteMS)

                ' Queue and notify
                moResponseQueue.Enqueue(poMsg)

                ' Wakes the Monitor.Wait in ProcessRequest so the queued response is processed
                ' without waiting for the timeout.
                Threading.Monitor.PulseAll(moQueueLock)
            End If
        End SyncLock

    End Sub

End Class
