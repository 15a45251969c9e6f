' Central hub for market data owned by a Host. Incoming market and exchange messages are routed to
' a master MarketList or to the ExchangeList. MarketList events are raised again as this class's
' public events. Chart requests go out through a ChartManager, and its replies come back as Friend
' events. When the host uses TreeBeneath locking, connection setup, teardown and message dispatch
' all run under this object's lock. Filters registered through AddFilter are looked up by FilterID
' when MARKET_DETAILS_MULTI replies arrive, so each reply reaches the filter that asked for it.
Imports System.Threading

Imports T4.Messages

Public Class MarketData
    Implements IDisposable

#Region "Events"

    Public Event MarketDetails(ByVal poMarket As Market)
    Public Event MarketDepthUpdate(ByVal poMarket As Market)
    Public Event MarketSettlement(ByVal poMarket As Market)
    Public Event MarketHighLow(ByVal poMarket As Market)
    ''' <summary>
    ''' Raised only from ProcessRFQ, and only when the message's MarketID is found in the master
    ''' list; side, volume and RFQ ID are copied straight from the message.
    ''' </summary>
    Public Event MarketRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String)
    Public Event MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)
    Public Event MarketTradeHistory(ByVal poMarket As Market)

#End Region

    Private moHost As Host
    ''' <summary>
    ''' Master market list; its events are handled further down and raised again unchanged as this
    ''' class's events.
    ''' </summary>
    Private WithEvents moMarkets As MarketList
    Private moExchanges As New ExchangeList(Me)
    ''' <summary>
    ''' Maps a filter ID string to the MarketList filter it belongs to; a lookup with an unknown ID
    ''' returns Nothing rather than throwing.
    ''' </summary>
    Private moFilters As New Hashtable
    Private WithEvents moChartManager As ChartManager

    ''' <summary>
    ''' Lock object used whenever the host's locking mode is not Host; see SyncRoot.
    ''' </summary>
    Private ReadOnly moSyncRoot As New Object

#Region "Contract/Market Picker"
    ''' <summary>
    ''' Kept between picker calls so the dialog opens with the search mode the user last chose.
    ''' </summary>
    Private mblnSearchByDescription As Boolean
#End Region

#Region "Chart Events"

    ''' <summary>
    ''' Raised by moChartManager_ProcessChartData once the incoming chart message has been matched
    ''' by its runtime type.
    ''' </summary>
    Friend Event ChartDataBatchResponse(ByVal poMsg As MsgChartDataBatch)
    Friend Event ContractDataResponse(ByVal poMsg As MsgChartContractData)

#End Region

#Region " Constructors "
    ''' <summary>
    ''' moExchanges has already been built by its field initializer when this body runs; the master
    ''' list and chart manager are built here with the same host.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
        moMarkets = New MarketList(Me, True)
        ' Chart Data
        moChartManager = New ChartManager(moHost)
    End Sub
#End Region

#Region " Dispose "

    ''' <summary>
    ''' Only the chart manager is released. Setting it to Nothing makes a second Dispose call do
    ''' nothing, and markets and exchanges are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Chart Data
        If Not moChartManager Is Nothing Then
            moChartManager.Disconnect()
            moChartManager = Nothing
        End If
    End Sub
#End Region

#Region " Initialisation and Deinitialisation "

    ''' <summary>
    ''' Which stores start up depends on the driver mode: FX_ONLY and T4TradingLive start markets
    ''' and then request exchanges, FX_Prices and BCClear only request exchanges, T4Price only
    ''' starts markets, and any other mode does nothing. The lock is taken inside Try so that
    ''' Finally releases it even if a step throws.
    ''' </summary>
    Friend Sub InitialiseConnectionData(ByVal penMode As DriverMode)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then Me.EnterLock("MarketData::InitialiseConnectionData")

            Select Case penMode
                Case DriverMode.FX_ONLY, DriverMode.T4TradingLive
                    moMarkets.InitialiseConnectionData()

                    moExchanges.RequestExchanges()

                Case DriverMode.FX_Prices, DriverMode.BCClear
                    moExchanges.RequestExchanges()

                Case DriverMode.T4Price
                    moMarkets.InitialiseConnectionData()

            End Select

        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then Me.ExitLock("MarketData::InitialiseConnectionData")
        End Try
    End Sub

    ''' <summary>
    ''' Only the market list is torn down here; exchange data is not touched.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then Me.EnterLock("MarketData::DeInitialiseConnectionData")

            moMarkets.DeInitialiseConnectionData()

        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then Me.ExitLock("MarketData::DeInitialiseConnectionData")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Passes False as the host's second argument and returns the host's result unchanged.
    ''' </summary>
    Friend Function SendMessage(ByVal poMessage As Message) As Boolean
        Return moHost.SendMessage(poMessage, False)
    End Function

    Public ReadOnly Property Markets() As MarketList
        Get
            Return moMarkets
        End Get
    End Property

    Public ReadOnly Property Exchanges() As ExchangeList
        Get
            Return moExchanges
        End Get
    End Property

    Friend Function RemoteTime() As Date
        Return moHost.RemoteTime()
    End Function

    Friend ReadOnly Property ChartManager() As ChartManager
        Get
            Return moChartManager
        End Get
    End Property

    ''' <summary>
    ''' Single entry point for inbound market and exchange messages, chosen by MessageType. RFQ and
    ''' multi-details messages are handled in this class because they need its events and filter
    ''' table. All other types go to the market or exchange store. A type not listed is only traced,
    ''' and only when the error trace switch is on; otherwise it is dropped silently.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Message)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then Me.EnterLock("MarketData::Message")

            Select Case poMessage.MessageType
                Case MessageType.MARKET_DETAILS, MessageType.MARKET_DETAILS_CHG
                    Me.moMarkets.ProcessDetails(poMessage, False)
                Case MessageType.MARKET_IDENT
                    Me.moMarkets.ProcessIdent(poMessage)
                Case MessageType.MARKET_DETAILS_MULTI
                    ProcessDetailsMulti(poMessage)
                Case MessageType.MARKET_DEPTH
                    Me.moMarkets.ProcessDepth(poMessage)
                Case MessageType.MARKET_DEPTH2
                    Me.moMarkets.ProcessDepth2(poMessage)
                Case MessageType.MARKET_DEPTH_UPDATE
                    Me.moMarkets.ProcessDepthUpdate(poMessage)
                Case MessageType.MARKET_DEPTH_TRADE
                    Me.moMarkets.ProcessDepthTrade(poMessage)
                Case MessageType.MARKET_SETTLEMENT
                    Me.moMarkets.ProcessSettlement(poMessage)
                Case MessageType.MARKET_SETTLEMENT2
                    Me.moMarkets.ProcessSettlement2(poMessage)
                Case MessageType.MARKET_SNAPSHOT
                    Me.moMarkets.ProcessSnapshot(poMessage)
                Case MessageType.MARKET_HIGHLOW
                    Me.moMarkets.ProcessHighLow(poMessage)
                Case MessageType.MARKET_HIGHLOW2
                    Me.moMarkets.ProcessHighLow2(poMessage)
                Case MessageType.MARKET_PRICELIMITS
                    Me.moMarkets.ProcessPriceLimits(poMessage)
                Case MessageType.MARKET_RFQ
                    ProcessRFQ(poMessage)
                Case MessageType.MARKET_TRADEVOLUME
                    Me.moMarkets.ProcessTradeVolume(poMessage)
                Case MessageType.MARKET_TRADEHISTORY
                    Me.moMarkets.ProcessTradeHistory(poMessage)
                Case MessageType.EXCHANGE_DETAILS
                    Me.moExchanges.ProcessExchangeDetails(poMessage)
                Case MessageType.EXCHANGE_DETAILS_MULTI
                    Me.moExchanges.ProcessExchangeDetailsMulti(poMessage)
                Case MessageType.BROKER_ENTITLEMENT_RESP, _
                        MessageType.ECBO_CONTROLS_RESP, _
                        MessageType.EXCHANGE_CONTROLS_RESP, _
                        MessageType.MARKET_CONTROLS_RESP, _
                        MessageType.ORDERBOOK_CONTROLS_RESP, _
                        MessageType.TRADER_CONTROLS_RESP, _
                        MessageType.GET_EXCHANGE_TIMES_RESP, _
                        MessageType.EXCHANGE_TIME_NOTICE
                    ' All control, entitlement and exchange-time replies share one entry point on
                    ' the exchange list.
                    moExchanges.Message(poMessage)

                Case Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine("MarketData::Message Unexpected MessageType: " & poMessage.MessageType.ToString, "Error")
            End Select
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then Me.ExitLock("MarketData::Message")
        End Try
    End Sub

    ''' <summary>
    ''' A multi-details reply carries the ID of the filter that asked for it. When that ID is
    ''' registered, the filter's IncludeExpired setting is used and the filter gets the result. When
    ''' it is not, the markets are still merged into the master list with IncludeExpired False, and
    ''' no completion event is raised. A FilterID of Nothing makes the Hashtable lookup throw
    ''' ArgumentNullException.
    ''' </summary>
    Private Sub ProcessDetailsMulti(ByVal poMessage As Message)

        Dim oMsg As MsgMarketDetailsMulti = CType(poMessage, MsgMarketDetailsMulti)

        Dim blnIncludeExpired As Boolean = False
        Dim oMarketList As MarketList = CType(moFilters(oMsg.FilterID), MarketList)
        If Not oMarketList Is Nothing Then
            blnIncludeExpired = oMarketList.IncludeExpired
        End If

        ' The master list processes the reply first, and its returned markets are then handed to
        ' the filter. The completion event is raised last, so handlers see the filter already
        ' filled.
        Dim oMarkets As ArrayList = moMarkets.ProcessDetailsMulti(poMessage, blnIncludeExpired)
        If Not oMarketList Is Nothing Then
            oMarketList.ProcessFilterResult(oMarkets)
            moMarkets.RaiseMarketListComplete(oMarketList)
        End If

    End Sub

#Region "Market Filters"

    ''' <summary>
    ''' Builds a filter list with its final flag False and calls Refresh before returning it to the
    ''' caller.
    ''' </summary>
    Public Function CreateMarketFilter( _
       ByVal psExchangeID As String, _
       ByVal psContractID As String, _
       ByVal piExpiryDate As Integer, _
       ByVal penContractType As ContractType, _
       ByVal penStrategyType As StrategyType) As MarketList

        Dim oMarkets As New MarketList(Me, psExchangeID, psContractID, piExpiryDate, penContractType, penStrategyType, False)
        oMarkets.Refresh()
        Return oMarkets

    End Function
    ''' <summary>
    ''' Passes -1 for both type arguments, the same values the two-argument overload uses.
    ''' </summary>
    Public Function CreateMarketFilter( _
        ByVal psExchangeID As String, _
        ByVal psContractID As String, _
        ByVal piExpiryDate As Integer) As MarketList
        Return CreateMarketFilter(psExchangeID, psContractID, piExpiryDate, CType(-1, ContractType), CType(-1, StrategyType))
    End Function
    ''' <summary>
    ''' Also passes 0 as the expiry date, besides the -1 type values.
    ''' </summary>
    Public Function CreateMarketFilter( _
        ByVal psExchangeID As String, _
        ByVal psContractID As String) As MarketList
        Return CreateMarketFilter(psExchangeID, psContractID, 0, CType(-1, ContractType), CType(-1, StrategyType))
    End Function

    ''' <summary>
    ''' Same as CreateMarketFilter except that the MarketList is built with its final flag set to
    ''' True.
    ''' </summary>
    Public Function CreateExpiredMarketFilter( _
                ByVal psExchangeID As String, _
                ByVal psContractID As String, _
                ByVal piExpiryDate As Integer, _
                ByVal penContractType As ContractType, _
                ByVal penStrategyType As StrategyType) As MarketList

        Dim oMarkets As New MarketList(Me, psExchangeID, psContractID, piExpiryDate, penContractType, penStrategyType, True)
        oMarkets.Refresh()
        Return oMarkets

    End Function
    ''' <summary>
    ''' Same defaulting as the matching CreateMarketFilter overload: -1 for both type arguments.
    ''' </summary>
    Public Function CreateExpiredMarketFilter( _
        ByVal psExchangeID As String, _
        ByVal psContractID As String, _
        ByVal piExpiryDate As Integer) As MarketList
        Return CreateExpiredMarketFilter(psExchangeID, psContractID, piExpiryDate, CType(-1, ContractType), CType(-1, StrategyType))
    End Function
    ''' <summary>
    ''' Passes 0 as the expiry date and -1 for both type arguments.
    ''' </summary>
    Public Function CreateExpiredMarketFilter( _
        ByVal psExchangeID As String, _
        ByVal psContractID As String) As MarketList
        Return CreateExpiredMarketFilter(psExchangeID, psContractID, 0, CType(-1, ContractType), CType(-1, StrategyType))
    End Function


    ''' <summary>
    ''' Hashtable.Add throws ArgumentException if the ID is already registered. This class only adds
    ''' entries, so a filter stays in the table for the life of this object.
    ''' </summary>
    Friend Sub AddFilter(ByVal poFilter As MarketList, ByVal psFilterID As String)
        moFilters.Add(psFilterID, poFilter)
    End Sub
#End Region

#Region " Market Events "

    ''' <summary>
    ''' Each handler in this region follows one pattern: an optional verbose trace, then the same
    ''' event raised with the same arguments, so subscribers never need to reach into the master
    ''' list.
    ''' </summary>
    Private Sub moMarkets_MarketDepthUpdate(ByVal poMarket As Market) Handles moMarkets.MarketDepthUpdate
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::moMarkets_MarketDepthUpdate raising MarketDepthUpdate", "API")

        RaiseEvent MarketDepthUpdate(poMarket)
    End Sub

    Private Sub moMarkets_MarketDetails(ByVal poMarket As Market) Handles moMarkets.MarketDetails
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::moMarkets_MarketDetails raising MarketDetails", "API")
        RaiseEvent MarketDetails(poMarket)
    End Sub

    Private Sub moMarkets_MarketHighLow(ByVal poMarket As Market) Handles moMarkets.MarketHighLow
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::moMarkets_MarketHighLow raising MarketHighLow", "API")

        RaiseEvent MarketHighLow(poMarket)
    End Sub

    Private Sub moMarkets_MarketSettlement(ByVal poMarket As Market) Handles moMarkets.MarketSettlement
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::moMarkets_MarketSettlement raising MarketSettlement", "API")

        RaiseEvent MarketSettlement(poMarket)
    End Sub

    Private Sub moMarkets_MarketTradeHistory(ByVal poMarket As Market) Handles moMarkets.MarketTradeHistory
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::moMarkets_MarketTradeHistory raising MarketTradeHistory", "API")

        RaiseEvent MarketTradeHistory(poMarket)
    End Sub


    ''' <summary>
    ''' The change set from the master list is passed on as is, with no copy made.
    ''' </summary>
    Private Sub moMarkets_MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume) Handles moMarkets.MarketTradeVolume
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::moMarkets_MarketTradeVolume raising MarketTradeVolume", "API")

        RaiseEvent MarketTradeVolume(poMarket, poChanges)
    End Sub

    ''' <summary>
    ''' The market is looked up in the master list by the RFQ's MarketID. If it is not found, no
    ''' event is raised and the miss is traced.
    ''' </summary>
    Private Sub ProcessRFQ(ByVal poMessage As Message)

        Dim oRFQ As MsgMarketRFQ = CType(poMessage, MsgMarketRFQ)

        Dim oMarket As Market = moMarkets(oRFQ.MarketID)
        If Not oMarket Is Nothing Then
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketData::ProcessRFQ raising MarketRFQ", "API")

            RaiseEvent MarketRFQ(oMarket, oRFQ.BuySell, oRFQ.Volume, oRFQ.RFQID)
        Else
            ' Unlike the other traces here, this one is written regardless of any trace switch.
            System.Diagnostics.Trace.WriteLine("MarketData::ProcessRFQ Market not found: " & oRFQ.MarketID, "Error")
        End If

    End Sub

#End Region

#Region "Performance Counters"

    ''' <summary>
    ''' Unlike DecrementMarketCount, any exception from the performance counter reaches the caller.
    ''' </summary>
    Friend Sub IncrementMarketCount()
        moHost.Performance.IncrementMarketCount()
    End Sub

    Friend Sub DecrementMarketCount()
        Try
            moHost.Performance.DecrementMarketCount()
        Catch ex As Exception
            ' this is to avoid initialisation errors, when the 
            ' the markets have not yet been added to the perfomance list
        End Try
    End Sub

#End Region

#Region "Locking"

    Friend ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' The locking mode is read on every access. EnterLock and ExitLock each resolve this property
    ''' separately, so the mode must not change while a lock is held, or Exit would act on a
    ''' different object from the one Enter locked.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object
        Get
            If moHost.Locking = Host.LockingMode.Host Then
                Return moHost.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property

    ''' <summary>
    ''' Monitor locks are re-entrant on the same thread, so nested calls are allowed, but each call
    ''' must be matched by an ExitLock on the same thread.
    ''' </summary>
    Public Sub EnterLock()
        Me.EnterLock("")
    End Sub

    ''' <summary>
    ''' With lock tracing on, the wait for the monitor is timed and logged. The entry is written
    ''' under the category "Warning" when the wait is over 1 ms and "API" otherwise; for example, a
    ''' 3 ms wait logs as Warning. With tracing off it is a plain Monitor.Enter.
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("MarketData::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim oTimer As New PerformanceTimer(True)
            Monitor.Enter(Me.SyncRoot)
            Trace.WriteLine( _
                String.Format("MarketData::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), _
                IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            Monitor.Enter(Me.SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        Me.ExitLock("")
    End Sub

    ''' <summary>
    ''' Mirrors EnterLock: the same timing and category rule is applied around Monitor.Exit, which
    ''' throws if the calling thread does not hold the lock.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("MarketData::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim oTimer As New PerformanceTimer(True)
            Monitor.Exit(Me.SyncRoot)
            Trace.WriteLine( _
                String.Format("MarketData::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), _
                IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            Monitor.Exit(Me.SyncRoot)
        End If
    End Sub
#End Region

#Region "Chart Data"

    ''' <summary>
    ''' Builds a batch request tagged with a new GUID string as RequestID and the T4CHART
    ''' application code. It returns that ID when the chart manager accepts the request and an empty
    ''' string otherwise. The reply arrives later through ChartDataBatchResponse and carries a
    ''' RequestID, so callers should keep the returned ID to match them.
    ''' </summary>
    Public Function RequestChartDataBatch(ByVal psExchangeID As String, _
                                             ByVal psContractID As String, _
                                             ByVal psMarketID As String, _
                                             ByVal penDataType As ChartDataType, _
                                             ByVal pdtStartDate As Date, _
                                             ByVal pdtEndDate As Date, _
                                             ByVal pdtSessStartTime As Date, _
                                             ByVal pdtSessEndTime As Date) As String

        Dim oMessage As New MsgChartDataBatchRequest

        oMessage.RequestID = System.Guid.NewGuid.ToString

        oMessage.ExchangeID = psExchangeID
        oMessage.ContractID = psContractID
        oMessage.MarketID = psMarketID
        oMessage.DataType = penDataType
        oMessage.TradeDateStart = pdtStartDate
        oMessage.TradeDateEnd = pdtEndDate
        oMessage.SessionStartTime = pdtSessStartTime
        oMessage.SessionEndTime = pdtSessEndTime
        oMessage.RequestingApplication = ChartDataRequestApplication.T4CHART

        Tracing.InfoTrace("MarketData.RequestChartDataBatch(), RequestID: {0}, ExchangeID: {1}, ContractID: {2}, MarketID: {3}, DataType: {4}, StartDate: {5:MM/dd/yyyy}, EndDate: {6:MM/dd/yyyy}, Session: {7:HH:mm} to {8:HH:mm}", oMessage.RequestID, psExchangeID, psContractID, psMarketID, penDataType, pdtStartDate, pdtEndDate, pdtSessStartTime, pdtSessEndTime)

        If Me.ChartManager.RequestChartData(oMessage) Then
            Return oMessage.RequestID
        Else
            Return String.Empty
        End If


    End Function

    ''' <summary>
    ''' Chart replies are matched by runtime type to one of two Friend events; any other response
    ''' type is ignored without a trace.
    ''' </summary>
    Private Sub moChartManager_ProcessChartData(ByVal poMessage As MsgChartDataResponseBase) Handles moChartManager.ProcessChartData
        If TypeOf poMessage Is MsgChartDataBatch Then
            Dim oMsg As MsgChartDataBatch
            oMsg = CType(poMessage, MsgChartDataBatch)

            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}", oMsg.RequestID, oMsg.Status)

            RaiseEvent ChartDataBatchResponse(oMsg)

        ElseIf TypeOf poMessage Is MsgChartContractData Then
            Dim oMsg As MsgChartContractData
            oMsg = CType(poMessage, MsgChartContractData)

            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}", oMsg.RequestID, oMsg.Status)

            RaiseEvent ContractDataResponse(oMsg)
        End If
    End Sub

    ''' <summary>
    ''' Asks for one contract's data for a single trade date. It uses the same convention as
    ''' RequestChartDataBatch: a new GUID is returned on acceptance and an empty string on refusal.
    ''' </summary>
    Public Function RequestMarketTradeVolumeData(ByVal psExchangeID As String, _
                                                ByVal psContractID As String, _
                                                ByVal pdtTradeDate As Date) As String

        Dim oMessage As New MsgChartContractDataRequest
        oMessage.RequestID = System.Guid.NewGuid.ToString

        oMessage.ExchangeID = psExchangeID
        oMessage.ContractID = psContractID
        oMessage.TradeDate = pdtTradeDate

        Tracing.InfoTrace("MarketData.RequestMarketTradeVolumeData(), ExchangeID: {0}, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}, RequestID: {3}", psExchangeID, psContractID, pdtTradeDate, oMessage.RequestID)

        If Me.ChartManager.RequestChartData(oMessage) Then
            Return oMessage.RequestID
        Else
            Return String.Empty
        End If


    End Function

#End Region

#Region "Contract Picker"

    ' No longer maintained
    Public Function ContractPicker(ByRef poDefault As Contract) As Contract
        ' A new dialog is made for each call and disposed by Using. The search mode is copied in
        ' before display and read back after, so the user's choice carries to the next picker. Any
        ' exception returns the caller's default unchanged.
        Try
            Using oCon As New frmContractPicker
            oCon.SearchByDescription = mblnSearchByDescription
            Dim oContract As Contract = oCon.DisplayContract(moHost, poDefault, Nothing)
            mblnSearchByDescription = oCon.SearchByDescription

            Return oContract
            End Using
        Catch ex As Exception
            Return poDefault
        End Try
    End Function
    ' No longer maintained
    Public Function MarketPicker(ByRef poDefault As Market) As Market
        ' Works like ContractPicker but for one market. poDefault is passed ByRef but is never
        ' reassigned here.
        Try
            Using oCon As New frmContractPicker
            oCon.SearchByDescription = mblnSearchByDescription
            Dim oMarket As Market = oCon.DisplayMarket(moHost, poDefault)
            mblnSearchByDescription = oCon.SearchByDescription

            Return oMarket
            End Using
        Catch ex As Exception
            Return poDefault
        End Try
    End Function
    ' No longer maintained
    Public Function MarketPickerMulti(ByRef poDefault As ArrayList, ByRef poFindMarket As Market) As ArrayList
        ' Multi-select form of MarketPicker. poFindMarket is passed to the dialog, and on any
        ' exception the caller's original list is returned.
        Try
            Using oCon As New frmContractPicker
            oCon.SearchByDescription = mblnSearchByDescription
            Dim oMarket As ArrayList = oCon.DisplayMarketMulti(moHost, poDefault, poFindMarket)
            mblnSearchByDescription = oCon.SearchByDescription
            Return oMarket
            End Using
        Catch ex As Exception
            Return poDefault
        End Try
    End Function
#End Region

End Class
