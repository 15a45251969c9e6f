' Keeps the client-side state of one market: its static details, depth book, trades, settlement,
' high/low, price limits and traded volumes. It turns incoming server messages into that state and
' into events. The owner hands each message to a Process method. That method takes the market lock
' when the host locking mode is TreeBeneath, updates the matching nested holder, recomputes the
' cached trade, best bid and best offer values, and then raises the matching event. Subscription
' state lives in menDepthBuffer and menDepthLevels, and depth, depth update, depth trade, trade
' volume and trade history messages are all ignored while it is DepthBuffer.None. Price
' conversion, rounding and validation delegate to PriceConversion, using either the normal or the
' RTS code, denominator and numerator from the last details message.
Imports System.Collections.Generic
Imports System.Threading

Imports T4.Messages

''' <summary>
''' Instances come only from the Friend constructor with a MarketData owner. From then on they are
''' fed by the owner's calls to the Friend Process methods.
''' </summary>
Public Class Market

    '**************************************************************************************************************
    'Public events
    Public Event MarketDetails(ByVal poMarket As Market)
    Public Event MarketDepthUpdate(ByVal poMarket As Market)
    ''' <summary>
    ''' piLastTradeTotalVolume is the volume added up over consecutive trades at the same tick
    ''' price. piTotalTradedVolume is the running total traded volume that the feed or the book
    ''' reports.
    ''' </summary>
    Public Event MarketDepthTrade(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As Date)
    Public Event MarketSettlement(ByVal poMarket As Market)
    Public Event MarketHighLow(ByVal poMarket As Market)
    Public Event MarketPriceLimits(ByVal poMarket As Market)
    ''' <summary>
    ''' poChanges is either a one-price change set built from a single trade, or a TradeVolume built
    ''' from one trade volume message alone. It is never the stored cumulative set.
    ''' </summary>
    Public Event MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As TradeVolume)
    Public Event MarketTradeHistory(ByVal poMarket As Market)

    ''' <summary>
    ''' The buffer and levels are passed ByRef, so handlers can change what is finally subscribed.
    ''' DepthSubscribe then replaces any buffer outside its supported list with Smart.
    ''' </summary>
    Public Event MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)

    Public Event MarketTickData(ByVal poMarket As Market, ByVal poTickData As TickData)
    Public Event MarketBarData(ByVal poMarket As Market, ByVal poBarData As BarData)
    Public Event ChartDataRequestFailed(ByVal poMarket As Market, ByVal psRequestID As String)

    ''' <summary>
    ''' Builds the request and queues its ProcessRequest on the thread pool, then returns at once.
    ''' The returned request may still be running, and completion is reported through poCallback,
    ''' which the request is given.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim request As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf request.ProcessRequest)

        Return request
    End Function

    ''' <summary>
    ''' Same as the overload above, with an extra start and end time passed through to the request
    ''' alongside the date range.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim request As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf request.ProcessRequest)

        Return request
    End Function

    '**************************************************************************************************************
    'Private Variables
    Private moData As MarketData

    ''' <summary>
    ''' Starts as an empty message so every getter works before details arrive. ProcessDetails
    ''' replaces the whole object rather than copying fields into it.
    ''' </summary>
    Private moDetails As MsgMarketDetails = New MsgMarketDetails
    ''' <summary>
    ''' Stays Nothing until ProcessDetails finds the exchange and contract. The getters that read it
    ''' fall back to empty or zero values.
    ''' </summary>
    Private moContract As Contract

    ''' <summary>
    ''' DepthBuffer.None means not subscribed. It gates the depth, trade, volume and history
    ''' handlers and decides when the owner's market count changes.
    ''' </summary>
    Private menDepthBuffer As DepthBuffer = DepthBuffer.None
    Private menDepthLevels As DepthLevels = DepthLevels.All
    ''' <summary>
    ''' All three formats stay "0" until ProcessDetails derives them from the denominators and
    ''' RealDecimals.
    ''' </summary>
    Private msPriceFormat As String = "0"
    Private msRealPriceFormat As String = "0"
    Private msRTSPriceFormat As String = "0"

    ''' <summary>
    ''' Each tick value has a flag saying whether it is present. They are maintained only by
    ''' UpdateTradeValue, UpdateBestBidValue and UpdateBestOfferValue.
    ''' </summary>
    Private miTradeValue As Integer = 0
    Private mbTradeValue As Boolean = False
    Private miBidValue As Integer = 0
    Private mbBidValue As Boolean = False
    Private miOfferValue As Integer = 0
    Private mbOfferValue As Boolean = False

    ''' <summary>
    ''' Set in ProcessDetails to 10 to the power RealDecimals, or 0 when there are no real decimals.
    ''' It is passed to the real-decimal conversions.
    ''' </summary>
    Private miRealDecimalDivider As Integer = 0


    ''' <summary>
    ''' Set True by the first explicit trade message and reset by every subscription send. While
    ''' True, depth snapshots do not synthesize trades.
    ''' </summary>
    Private mbGettingTradeFeed As Boolean = False
    ''' <summary>
    ''' Total traded volume reported in MarketDepthTrade for the explicit trade feed. It is seeded
    ''' from the book when a feed starts.
    ''' </summary>
    Private miTradeTTV As Integer = 0


    ''' <summary>
    ''' Tick price of the last reported trade and the volume added up at that price. They give
    ''' piLastTradeTotalVolume in MarketDepthTrade.
    ''' </summary>
    Private miLastTradeTicks As Integer = 0
    Private miLastTradeTotalVolume As Integer = 0

    ''' <summary>
    ''' Built once per details message from the VTT string, price code and denominator. It is passed
    ''' to TicksAdd, ValidateTicks and the rounding methods.
    ''' </summary>
    Private moVTT As VTT = Nothing

    '**************************************************************************************************************
    'Public Child-Objects
    Private moLegs As LegList

    ''' <summary>
    ''' The holders are created empty so the Last properties never return Nothing. Only
    ''' moTradeVolume is ever replaced by a new object; the others are updated in place.
    ''' </summary>
    Private moHighLow As New HighLow
    Private moPriceLimits As New PriceLimits
    Private moTradeVolume As New TradeVolume(True)
    Private moTradeHistory As New TradeHistory
    Private moSettlement As New Settlement
    Private moDepth As New Depth


    ''' <summary>
    ''' The Last properties return the live holder objects that the Process methods update. Their
    ''' contents change as later messages arrive.
    ''' </summary>
    Public ReadOnly Property LastDepth() As Depth
        Get
            Return moDepth
        End Get
    End Property
    Public ReadOnly Property LastSettlement() As Settlement
        Get
            Return moSettlement
        End Get
    End Property
    Public ReadOnly Property LastHighLow() As HighLow
        Get
            Return moHighLow
        End Get
    End Property
    Public ReadOnly Property LastPriceLimits() As PriceLimits
        Get
            Return moPriceLimits
        End Get
    End Property
    Public ReadOnly Property LastTradeVolume() As TradeVolume
        Get
            Return moTradeVolume
        End Get
    End Property
    Public ReadOnly Property LastTradeHistory() As TradeHistory
        Get
            Return moTradeHistory
        End Get
    End Property

    ''' <summary>
    ''' Current subscription buffer as stored by DepthSubscribe, after any handler change and
    ''' downgrade to Smart.
    ''' </summary>
    Public ReadOnly Property DepthBuffer() As DepthBuffer
        Get
            Return menDepthBuffer
        End Get
    End Property

    Public ReadOnly Property DepthLevels() As DepthLevels
        Get
            Return menDepthLevels
        End Get
    End Property


    ''' <summary>
    ''' The details getters read the latest details message directly. Before ProcessDetails they
    ''' return the placeholder's defaults, except MarketID, which the constructor sets.
    ''' </summary>
    Public ReadOnly Property MarketID() As String
        Get
            Return moDetails.MarketID
        End Get
    End Property

    Public ReadOnly Property MarketRef() As String
        Get
            Return moDetails.MarketRef
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return moDetails.Description
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return moDetails.ContractID
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return moDetails.ExpiryDate
        End Get
    End Property

    ''' <summary>
    ''' The format must hold a {0} placeholder for GetExpiryDate's result. The day shown is always
    ''' 1, because GetExpiryDate fixes it.
    ''' </summary>
    Friend ReadOnly Property ExpiryDateDisplay(Optional format As String = "{0:d MMM yyyy}") As String
        Get
            Return String.Format(format, GetExpiryDate())
        End Get
    End Property

    Public ReadOnly Property LastTradingDate() As Date
        Get
            Return moDetails.LastTradingDate
        End Get
    End Property

    Public ReadOnly Property VolumeIncrement() As Integer
        Get
            Return moDetails.VolumeIncrement
        End Get
    End Property

    Public ReadOnly Property StrategyRatio() As Double
        Get
            Return moDetails.StrategyRatio
        End Get
    End Property

    Public ReadOnly Property Numerator() As Integer
        Get
            Return moDetails.Numerator
        End Get
    End Property

    Public ReadOnly Property Denominator() As Integer
        Get
            Return moDetails.Denominator
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        Get
            Return moDetails.PriceCode
        End Get
    End Property

    Public ReadOnly Property RTSNumerator() As Integer
        Get
            Return moDetails.RTSNumerator
        End Get
    End Property

    Public ReadOnly Property RTSDenominator() As Integer
        Get
            Return moDetails.RTSDenominator
        End Get
    End Property

    Public ReadOnly Property RTSPriceCode() As String
        Get
            Return moDetails.RTSPriceCode
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string while no contract has been resolved from the details.
    ''' </summary>
    Public ReadOnly Property Currency() As String
        Get
            If moContract IsNot Nothing Then
                Return moContract.Currency
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property TickValue() As Double
        Get
            Return moDetails.TickValue
        End Get
    End Property

    Public ReadOnly Property RTSTickValue() As Double
        Get
            Return moDetails.RTSTickValue
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property OrderTypes() As Integer
        Get
            Return moDetails.OrderTypes
        End Get
    End Property

    ''' <summary>
    ''' Bitmask test on OrderTypes. With OrderTypes 6, type 2 gives 6 And 2 = 2, so True, while type
    ''' 1 gives 0, so False. A zero order type always returns True.
    ''' </summary>
    Public Function IsOrderTypeSupported(ByVal penOrderType As OrderType) As Boolean
        Return (moDetails.OrderTypes And penOrderType) = penOrderType
    End Function

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return moDetails.StrategyType
        End Get
    End Property

    Public ReadOnly Property Legs() As LegList
        Get
            Return moLegs
        End Get
    End Property

    Public ReadOnly Property PriceFormat() As String
        Get
            Return msPriceFormat
        End Get
    End Property

    Public ReadOnly Property RealPriceFormat() As String
        Get
            Return msRealPriceFormat
        End Get
    End Property

    Public ReadOnly Property RTSPriceFormat() As String
        Get
            Return msRTSPriceFormat
        End Get
    End Property

    ''' <summary>
    ''' Reads ExpiryDate as year times 10000 plus month times 100 plus a remainder. The remainder is
    ''' dropped and the day is always 1. A zero ExpiryDate gives year 0 and month 0, which the Date
    ''' constructor rejects with an exception.
    ''' </summary>
    Public Function GetExpiryDate() As Date
        Return New Date(Convert.ToInt32(Int(moDetails.ExpiryDate / 10000)), Convert.ToInt32(Int((moDetails.ExpiryDate - (Int(moDetails.ExpiryDate / 10000) * 10000)) / 100)), 1)
    End Function

    ''' <summary>
    ''' Returning Nothing from an enum property gives its default, zero, value while no contract is
    ''' resolved.
    ''' </summary>
    Public ReadOnly Property Category() As CategoryType
        Get
            If moContract IsNot Nothing Then
                Return moContract.Category
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RealDecimals() As Integer
        Get
            Return moDetails.RealDecimals
        End Get
    End Property

    Public ReadOnly Property DisplayDecimals() As Integer
        Get
            Return moDetails.DisplayDecimals
        End Get
    End Property

    ''' <summary>
    ''' New Date(0) is DateTime.MinValue, used as the placeholder before a contract is known.
    ''' </summary>
    Public ReadOnly Property DayChangeTime() As Date
        Get
            If moContract IsNot Nothing Then
                Return moContract.DayChangeTime
            End If
            Dim d As New Date(0)
            Return d
        End Get
    End Property

    Public ReadOnly Property DayChangeTimeExceptions() As String
        Get
            If moContract IsNot Nothing Then
                Return moContract.DayChangeTimeExceptions
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Without a contract the trade date falls back to the local date at midnight, ignoring any day
    ''' change time.
    ''' </summary>
    Public Function GetTradeDate() As Date
        If moContract IsNot Nothing Then
            Return moContract.GetTradeDate()
        End If
        Return Today
    End Function

    ''' <summary>
    ''' Same fallback as above: the given time is used only when a contract exists, otherwise the
    ''' result is today's local date.
    ''' </summary>
    Public Function GetTradeDate(ByVal pdTime As Date) As Date
        If moContract IsNot Nothing Then
            Return moContract.GetTradeDate(pdTime)
        End If
        Return Today
    End Function

    Friend ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

    ''' <summary>
    ''' The Yield getters all return 0 while no contract has been resolved.
    ''' </summary>
    Public ReadOnly Property YieldBasis() As Integer
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldBasis
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldParValue() As Double
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldParValue
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldPaymentsPerYear() As Double
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldPaymentsPerYear
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldRate() As Double
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldRate
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldRedemption() As Double
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldRedemption
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldValueDenominator() As Integer
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldValueDenominator
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldYears() As Integer
        Get
            If moContract IsNot Nothing Then
                Return moContract.YieldYears
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The value is meaningful only while HasTradeValue is True; clearing the flag leaves the last
    ''' number in place.
    ''' </summary>
    Friend ReadOnly Property TradeValue() As Integer
        Get
            Return miTradeValue
        End Get
    End Property
    Friend ReadOnly Property HasTradeValue() As Boolean
        Get
            Return mbTradeValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the trade price instead of the bid when the market is wide. That needs a
    ''' non-negative threshold, an offer, a spread (offer minus bid) worth more than the threshold
    ''' in cash, and a trade price between bid and offer. Example: bid 100, offer 110, trade 105 and
    ''' a spread worth more than the threshold return 105. A negative threshold turns this off.
    ''' </summary>
    Friend Function GetBidValue(ByVal pdblWideMarket As Double) As Integer
        If pdblWideMarket >= 0 AndAlso mbOfferValue AndAlso CalcValue(miOfferValue - miBidValue) > pdblWideMarket AndAlso mbTradeValue AndAlso miTradeValue >= miBidValue AndAlso miTradeValue <= miOfferValue Then
            Return miTradeValue
        Else
            Return miBidValue
        End If
    End Function

    Friend ReadOnly Property HasBidValue() As Boolean
        Get
            Return mbBidValue
        End Get
    End Property

    ''' <summary>
    ''' Same wide-market test as GetBidValue, but requiring a bid to exist, and returning the trade
    ''' price in place of the offer.
    ''' </summary>
    Friend Function GetOfferValue(ByVal pdblWideMarket As Double) As Integer
        If pdblWideMarket >= 0 AndAlso mbBidValue AndAlso CalcValue(miOfferValue - miBidValue) > pdblWideMarket AndAlso mbTradeValue AndAlso miTradeValue >= miBidValue AndAlso miTradeValue <= miOfferValue Then
            Return miTradeValue
        Else
            Return miOfferValue
        End If
    End Function
    Friend ReadOnly Property HasOfferValue() As Boolean
        Get
            Return mbOfferValue
        End Get
    End Property

    Public ReadOnly Property Details() As String
        Get
            Return moDetails.Details
        End Get
    End Property

    ''' <summary>
    ''' This is the raw VTT string from the details. The conversions use the moVTT object built from
    ''' it in ProcessDetails.
    ''' </summary>
    Public ReadOnly Property VTT() As String
        Get
            Return moDetails.VTT
        End Get
    End Property

    ''' <summary>
    ''' Inverse of the details' Disabled flag, so the empty placeholder reports whatever its default
    ''' Disabled value gives.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return Not moDetails.Disabled
        End Get
    End Property

    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moContract.Exchange
        End Get
    End Property

    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    ''' <summary>
    ''' Returns the details description, which is empty-valued until ProcessDetails has run.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Description
    End Function

    '**************************************************************************************************************
    'Constructor
    Friend Sub New(ByVal poData As MarketData, ByVal psMarketID As String)
        ' Stores the owner and seeds MarketID into the placeholder details. It then builds the leg
        ' list over the placeholder's legs, which ProcessDetails later rebuilds from real details.
        moData = poData
        moDetails.MarketID = psMarketID
        moLegs = New LegList(moDetails.Legs, moData)
    End Sub

    '**************************************************************************************************************
    'Helper methods to deal with connection/disconnection
    Friend Sub Resubscribe()
        ' Resends the current subscription after a reconnect with pbChangeOnly False; an
        ' unsubscribed market sends nothing. The lock is taken and released under the same host
        ' mode test, so the mode must stay the same between the two tests for Enter and Exit to
        ' pair up, as in every Process method.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::Resubscribe")
            End If

            If menDepthBuffer <> DepthBuffer.None Then
                SubscribeToDepth(False)
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::Resubscribe")
            End If
        End Try
    End Sub

    '**************************************************************************************************************
    'Public Subscription methods
    Public Sub DepthSubscribe(ByVal penBuffer As DepthBuffer, ByVal penLevels As DepthLevels)
        ' bChangeOnly records whether a subscription existed before this call. It is captured
        ' first because menDepthBuffer is overwritten further down.
        Dim bChangeOnly As Boolean = (menDepthBuffer <> DepthBuffer.None)

        ' Unsupported buffer values are downgraded to Smart with a trace line rather than
        ' rejected, so the rest of the method sees only values from this list.
        Select Case penBuffer
            Case DepthBuffer.None, DepthBuffer.All, DepthBuffer.LocalAll, DepthBuffer.Traded, DepthBuffer.LocalTraded, DepthBuffer.Smart, DepthBuffer.NegotiatedTrades, DepthBuffer.IncludeInvisible
                ' do nothing these are all good
            Case Else
                ' we do not support this one yet
                Trace.WriteLine(String.Format("Market::DepthSubscribe [{0}] DepthBuffer.{1} requested but not supported. Changing to DepthBuffer.Smart.", MarketID, penBuffer.ToString), "API")
                penBuffer = DepthBuffer.Smart
        End Select

        ' Nothing is raised or sent when the request equals the current buffer and levels, so
        ' repeated identical calls cost nothing.
        If menDepthBuffer <> penBuffer OrElse menDepthLevels <> penLevels Then
            ' Copies go to MarketCheckSubscription ByRef so handlers can change the final request.
            ' The second Select Case keeps a handler from storing a buffer outside the supported
            ' list.
            Dim enDepthBuffer As DepthBuffer = penBuffer
            Dim enDepthLevels As DepthLevels = penLevels

            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::DepthSubscribe raising MarketCheckSubscription", "API")
            RaiseEvent MarketCheckSubscription(Me, enDepthBuffer, enDepthLevels)

            ' this is just another precaution
            Select Case enDepthBuffer
                Case DepthBuffer.None, DepthBuffer.All, DepthBuffer.LocalAll, DepthBuffer.Traded, DepthBuffer.LocalTraded, DepthBuffer.Smart, DepthBuffer.NegotiatedTrades, DepthBuffer.IncludeInvisible
                    ' do nothing these are all good
                Case Else
                    enDepthBuffer = DepthBuffer.Smart
            End Select

            ' The comparison is repeated because a handler may have changed the request back to
            ' the current state, and then nothing is sent.
            If menDepthBuffer <> enDepthBuffer OrElse menDepthLevels <> enDepthLevels Then
                ' The owner's market count moves only on transitions into or out of None. None to
                ' Smart increments it, Smart to Traded leaves it, and Traded to None decrements
                ' it.
                If menDepthBuffer = DepthBuffer.None AndAlso enDepthBuffer <> DepthBuffer.None Then
                    moData.IncrementMarketCount()
                ElseIf menDepthBuffer <> DepthBuffer.None AndAlso enDepthBuffer = DepthBuffer.None Then
                    moData.DecrementMarketCount()
                End If

                ' The new state is stored before SubscribeToDepth, because that method builds the
                ' outgoing message from these fields.
                menDepthBuffer = enDepthBuffer
                menDepthLevels = enDepthLevels

                SubscribeToDepth(bChangeOnly)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Default subscription: Smart buffer with all levels.
    ''' </summary>
    Public Sub DepthSubscribe()
        DepthSubscribe(DepthBuffer.Smart, DepthLevels.All)
    End Sub

    ''' <summary>
    ''' Unsubscribing takes the same path with None, which decrements the market count and clears
    ''' the book, volume and history.
    ''' </summary>
    Public Sub DepthUnsubscribe()
        DepthSubscribe(DepthBuffer.None, DepthLevels.All)
    End Sub

    ''' <summary>
    ''' Sends a subscription message built from the stored buffer and levels and the details'
    ''' market, exchange, group and contract. mbGettingTradeFeed is reset, so depth snapshots
    ''' synthesize trades again until a new explicit trade message arrives.
    ''' </summary>
    Private Sub SubscribeToDepth(ByVal pbChangeOnly As Boolean)
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Market::SubscribeToDepth Market: " & moDetails.MarketID & ", Buffer: " & menDepthBuffer.ToString & ", Levels: " & menDepthLevels.ToString, "API")
        End If

        mbGettingTradeFeed = False

        Dim oMsg As New MsgMarketDepthSubscribe
        oMsg.MarketID = moDetails.MarketID
        oMsg.ExchangeID = moDetails.ExchangeID
        oMsg.Group = moDetails.Group
        oMsg.ContractID = moDetails.ContractID
        oMsg.DepthBuffer = menDepthBuffer
        oMsg.DepthLevels = menDepthLevels
        moData.SendMessage(oMsg)

        ' On None the book and history are cleared. moTradeVolume is replaced rather than cleared,
        ' so a TradeVolume obtained earlier from LastTradeVolume keeps its old contents.
        If menDepthBuffer = DepthBuffer.None Then
            moDepth.Clear()
            moTradeVolume = New TradeVolume(True)
            moTradeHistory.Clear()
        End If
    End Sub

    ''' <summary>
    ''' These four helpers only forward to MarketUtil and read no market state.
    ''' </summary>
    Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer, ByVal penCurrent As DepthBuffer) As DepthBuffer
        Return MarketUtil.DepthSubscribeAtLeast(penRequired, penCurrent)
    End Function

    Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels, ByVal penCurrent As DepthLevels) As DepthLevels
        Return MarketUtil.DepthSubscribeAtLeast(penRequired, penCurrent)
    End Function

    Public Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
        Return MarketUtil.IsDepthBufferSet(penCheckFor, penCheckIn)
    End Function

    Public Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Return MarketUtil.IsDepthTradeFeed(penDepthBuffer)
    End Function

    '**************************************************************************************************************
    'Connection/Disconnection processing
    Friend Sub DeInitialiseConnectionData()
        ' On disconnect, clears the depth book and raises MarketDepthUpdate so listeners see an
        ' empty book. The buffer and levels are kept so Resubscribe can resend them later.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::DeInitialiseConnectionData")
            End If

            If menDepthBuffer <> DepthBuffer.None Then
                moDepth.DeInitialiseConnectionData()
                Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::DeInitialiseConnectionData raising MarketDepthUpdate", "API")
                RaiseEvent MarketDepthUpdate(Me)
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::DeInitialiseConnectionData")
            End If
        End Try
    End Sub

    '*************************************************************************************************************
    'Message processing - real-time updates
    Friend Sub ProcessDepth(ByVal poMessage As MsgMarketDepth)
        ' Handles a full depth snapshot. Depth.ProcessDepth synthesizes a trade only while no
        ' explicit trade feed has been seen, so trades are not counted twice when both kinds of
        ' message arrive.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessDepth")
            End If

            If menDepthBuffer <> DepthBuffer.None Then
                Dim oTrade As MsgMarketDepthTrade2 = moDepth.ProcessDepth(poMessage, Not mbGettingTradeFeed)

                ' Mode is read after the book has been replaced, so the new message's mode decides
                ' whether a synthesized trade is published.
                Select Case moDepth.Mode
                    Case MarketMode.Traded, MarketMode.Settlement, MarketMode.NegotiatedTrades
                        If oTrade IsNot Nothing Then
                            ' The synthesized trade goes to the history and the volume set first,
                            ' then its one-price change set is published before the trade event.
                            moTradeHistory.ProcessDepthTrade(oTrade)

                            Dim oChanges As TradeVolume = moTradeVolume.ProcessDepthTrade(oTrade)
                            If oChanges IsNot Nothing Then
                                Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepth raising MarketTradeVolume", "API")
                                RaiseEvent MarketTradeVolume(Me, oChanges)
                            End If

                            ' Consecutive trades at one tick price accumulate: 3 lots at 100, then
                            ' 2 at 100, give 5. A following 4 at 101 restarts the total at 4.
                            If miLastTradeTicks = oTrade.LastTradeTicks Then
                                miLastTradeTotalVolume += oTrade.LastTradeVolume
                            Else
                                miLastTradeTotalVolume = oTrade.LastTradeVolume
                                miLastTradeTicks = oTrade.LastTradeTicks
                            End If

                            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepthTrade raising MarketDepthTrade", "API")
                            RaiseEvent MarketDepthTrade(Me, oTrade.LastTradeTicks, oTrade.LastTradeVolume, miLastTradeTotalVolume, oTrade.TotalTradedVolume, oTrade.DueToSpread, oTrade.AtBidOrOffer, oTrade.Time)
                        End If
                End Select

                ' Trade, bid and offer values are recomputed from the new book before
                ' MarketDepthUpdate, so handlers read current values.
                UpdateTradeValue()
                UpdateBestBidValue()
                UpdateBestOfferValue()

                Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepth raising MarketDepthUpdate", "API")
                RaiseEvent MarketDepthUpdate(Me)
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessDepth")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies incremental book changes under the same subscription check and lock pattern as
    ''' ProcessDepth. No trade is derived from an update.
    ''' </summary>
    Friend Sub ProcessDepthUpdate(ByVal poMessage As MsgMarketDepthUpdate)
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessDepthUpdate")
            End If

            If menDepthBuffer <> DepthBuffer.None Then
                moDepth.ProcessDepthUpdate(poMessage)

                UpdateTradeValue()
                UpdateBestBidValue()
                UpdateBestOfferValue()

                Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepthUpdate raising MarketDepthUpdate", "API")
                RaiseEvent MarketDepthUpdate(Me)
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessDepthUpdate")
            End If
        End Try
    End Sub

    Friend Sub ProcessDepthTrade(ByVal poMessage As MsgMarketDepthTrade2)
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessDepthTrade")
            End If

            ' we need to define a new trade feed as either starting from scratch or jumping in at any point.
            ' once we establish where we think the feed has started from, all TTV are cumulative from that point.

            If menDepthBuffer <> DepthBuffer.None Then
                ' A message is accepted once a feed is running. It can also start a feed when its
                ' total traded volume is above the book's, or when it carries no total (a negative
                ' value) but is newer than the book. Starting a feed seeds miTradeTTV from the
                ' book and resets the per-price aggregate.
                Dim bFeedStarted As Boolean = False

                If mbGettingTradeFeed Then
                    bFeedStarted = True
                ElseIf moDepth.TotalTradedVolume < poMessage.TotalTradedVolume OrElse (poMessage.TotalTradedVolume < 0 AndAlso moDepth.Time < poMessage.Time) Then
                    bFeedStarted = True
                    miTradeTTV = moDepth.TotalTradedVolume
                    miLastTradeTotalVolume = 0
                    miLastTradeTicks = 0
                End If

                ' The flag is set even when this message is not accepted. A first stale message is
                ' dropped, but every later one counts as feed until the next subscription send.
                mbGettingTradeFeed = True

                If bFeedStarted Then
                    ' For LocalTraded the event is raised straight from the message without
                    ' touching the book. The reported total stays at the value seeded when the
                    ' feed started.
                    If menDepthBuffer = DepthBuffer.LocalTraded Then
                        ' we will continue to tolerate old trade feeds if they ask for it - though they should upgrade to DepthTradeEx
                        Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepthTrade raising MarketDepthTrade", "API")
                        RaiseEvent MarketDepthTrade(Me, poMessage.LastTradeTicks, poMessage.LastTradeVolume, miLastTradeTotalVolume, miTradeTTV, poMessage.DueToSpread, poMessage.AtBidOrOffer, poMessage.Time)
                    Else
                        ' Depth.ProcessDepthTrade returns the book's total traded volume, which it
                        ' overwrites only when the message total is not negative.
                        miTradeTTV = moDepth.ProcessDepthTrade(poMessage)

                        ' After the call above, LastTradeSpdTicks equals this message's tick price
                        ' in both of its branches, so this matches the per-price aggregation in
                        ' ProcessDepth.
                        If miLastTradeTicks = moDepth.LastTradeSpdTicks Then
                            miLastTradeTotalVolume += poMessage.LastTradeVolume
                        Else
                            miLastTradeTotalVolume = poMessage.LastTradeVolume
                            miLastTradeTicks = moDepth.LastTradeSpdTicks
                        End If

                        moTradeHistory.ProcessDepthTrade(poMessage)

                        Dim oChanges As TradeVolume = moTradeVolume.ProcessDepthTrade(poMessage)
                        If oChanges IsNot Nothing Then
                            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepthTrade raising MarketTradeVolume", "API")
                            RaiseEvent MarketTradeVolume(Me, oChanges)
                        End If

                        ' Values are recomputed after the book, history and volume have all taken
                        ' the trade, and before either event is raised.
                        UpdateTradeValue()
                        UpdateBestBidValue()
                        UpdateBestOfferValue()

                        Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepthTrade raising MarketDepthTrade", "API")
                        RaiseEvent MarketDepthTrade(Me, poMessage.LastTradeTicks, poMessage.LastTradeVolume, miLastTradeTotalVolume, miTradeTTV, poMessage.DueToSpread, poMessage.AtBidOrOffer, poMessage.Time)

                        Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDepthTrade raising MarketDepthUpdate", "API")
                        RaiseEvent MarketDepthUpdate(Me)
                    End If
                End If
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessDepthTrade")
            End If
        End Try
    End Sub

    '***************************************************************************************************************
    'Aggregate changes
    Friend Sub ProcessSettlement(ByVal poMessage As MsgMarketSettlement)
        ' Settlement is stored even without a depth subscription. The trade, bid and offer
        ' fallbacks use the settlement price when there is no trade.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessSettlement")
            End If

            moSettlement.ProcessSettlement(poMessage)

            UpdateTradeValue()
            UpdateBestBidValue()
            UpdateBestOfferValue()

            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessSettlement raising MarketSettlement", "API")
            RaiseEvent MarketSettlement(Me)
        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessSettlement")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replays each message in a snapshot through its own handler. Those handlers take the same
    ''' lock again, and Monitor is re-entrant for the owning thread, so the nested calls pair up.
    ''' Wrapper types are unwrapped to their inner message, and unknown types are traced as errors
    ''' and skipped.
    ''' </summary>
    Friend Sub ProcessSnapshot(ByVal poMessage As MsgMarketSnapshot)
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessSnapshot")
            End If

            For Each msg As Message In poMessage
                Select Case msg.MessageType
                    Case MessageType.MsgMarketDepth               '403
                        ProcessDepth(DirectCast(msg, MsgMarketDepth))
                    Case MessageType.MsgMarketDepth2              '415
                        ProcessDepth(DirectCast(msg, MsgMarketDepth2).Depth)
                    Case MessageType.MsgMarketHighLow             '408
                        ProcessHighLow(DirectCast(msg, MsgMarketHighLow))
                    Case MessageType.MsgMarketHighLow2            '418
                        ProcessHighLow(DirectCast(msg, MsgMarketHighLow2).HighLow)
                    Case MessageType.MsgMarketPriceLimits         '419
                        ProcessPriceLimits(DirectCast(msg, MsgMarketPriceLimits))
                    Case MessageType.MsgMarketTradeHistory        '414
                        ProcessTradeHistory(DirectCast(msg, MsgMarketTradeHistory))
                    Case MessageType.MsgMarketTradeVolume         '412
                        ProcessTradeVolume(DirectCast(msg, MsgMarketTradeVolume))
                    Case MessageType.MsgMarketSettlement          '407
                        ProcessSettlement(DirectCast(msg, MsgMarketSettlement))
                    Case MessageType.MsgMarketSettlement2         '417
                        ProcessSettlement(DirectCast(msg, MsgMarketSettlement2).Settlement)
                    Case Else
                        Trace.WriteLine("Market::ProcessMarketSnapshot [" & MarketID & "] Unexpected message type: " & msg.MessageType.ToString, "Error")
                End Select
            Next

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessSnapshot")
            End If
        End Try
    End Sub

    '***************************************************************************************************************
    'First tier changes
    Friend Sub ProcessHighLow(ByVal poMessage As MsgMarketHighLow)
        ' High/low is kept regardless of subscription. HighLow.ProcessHighLow decides whether the
        ' message replaces the stored one, but the event is raised either way.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessHighLow")
            End If

            moHighLow.ProcessHighLow(poMessage)

            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessHighLow raising MarketHighLow", "API")
            RaiseEvent MarketHighLow(Me)

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessHighLow")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Price limits are replaced for every message, and the event follows each one.
    ''' </summary>
    Friend Sub ProcessPriceLimits(ByVal poMessage As MsgMarketPriceLimits)
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessPriceLimits")
            End If

            moPriceLimits.ProcessPriceLimits(poMessage)

            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessPriceLimits raising MarketPriceLimits", "API")
            RaiseEvent MarketPriceLimits(Me)

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessPriceLimits")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The stored volume set is updated first. A separate TradeVolume is then built from this
    ''' message alone, so handlers get only its content with its own Complete flag.
    ''' </summary>
    Friend Sub ProcessTradeVolume(ByVal poMessage As MsgMarketTradeVolume)
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessTradeVolume")
            End If

            If menDepthBuffer <> DepthBuffer.None Then
                moTradeVolume.ProcessTradeVolume(poMessage, moDepth.TotalTradedVolume)

                Dim oVolume As New TradeVolume(poMessage.Complete)
                oVolume.ProcessTradeVolume(poMessage, moDepth.TotalTradedVolume)

                Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessTradeVolume raising MarketTradeVolume", "API")
                RaiseEvent MarketTradeVolume(Me, oVolume)
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessTradeVolume")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' TradeHistory.ProcessTradeHistory may keep the stored data, but the event is raised either
    ''' way.
    ''' </summary>
    Friend Sub ProcessTradeHistory(ByVal poMessage As MsgMarketTradeHistory)
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessTradeHistory")
            End If

            If menDepthBuffer <> DepthBuffer.None Then
                moTradeHistory.ProcessTradeHistory(poMessage)

                Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessTradeHistory raising MarketTradeHistory", "API")
                RaiseEvent MarketTradeHistory(Me)
            End If

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessTradeHistory")
            End If
        End Try
    End Sub

    '***************************************************************************************************************
    'Foundation changes
    Friend Sub ProcessDetails(ByVal poMessage As MsgMarketDetails)
        ' Rebuilds everything derived from the market details. moDetails is replaced first because
        ' all the later steps read from it.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Market::ProcessDetails")
            End If

            moDetails = poMessage

            ' cache the VTT object so that it is not re-built every time it is used
            If String.IsNullOrEmpty(moDetails.VTT) Then
                moVTT = Nothing
            Else
                ' Caching here means TicksAdd, ValidateTicks and the rounding methods share one
                ' VTT built from the same details they convert with.
                moVTT = New VTT(moDetails.VTT, moDetails.PriceCode, moDetails.Denominator)
            End If

            ' If the exchange is unknown, moContract keeps whatever was resolved before, which is
            ' Nothing on the first call.
            Dim oExchange As Exchange = moData.Exchanges(moDetails.ExchangeID)
            If oExchange IsNot Nothing Then
                moContract = oExchange.Contracts(moDetails.ContractID)
            End If

            ' Rebuilt so the legs wrap the new details rather than the placeholder from the
            ' constructor.
            moLegs = New LegList(moDetails.Legs, moData)

            ' For these price codes there is one decimal for each denominator digit after the
            ' first. Denominator 100 has 3 digits, giving 2 zeros and "0.00"; 10 gives "0.0"; 1 or
            ' 4 give "0". Any other code uses "0".
            Select Case moDetails.PriceCode
                Case "", "0", "I0", "I1", "I2", "I3", "I4", "I5", "I6", "I7", "I8", "I9"
                    msPriceFormat = New String("0"c, moDetails.Denominator.ToString.Length - 1)
                    If msPriceFormat = "" Then
                        msPriceFormat = "0"
                    Else
                        msPriceFormat = "0." & msPriceFormat
                    End If
                Case Else
                    msPriceFormat = "0"
            End Select

            ' RTS display follows the same digit rule, but only for an empty or "0" RTS price
            ' code.
            If moDetails.RTSPriceCode = "" OrElse moDetails.RTSPriceCode = "0" Then
                msRTSPriceFormat = New String("0"c, moDetails.RTSDenominator.ToString.Length - 1)
                If msRTSPriceFormat = "" Then
                    msRTSPriceFormat = "0"
                Else
                    msRTSPriceFormat = "0." & msRTSPriceFormat
                End If
            Else
                msRTSPriceFormat = "0"
            End If

            ' RealDecimals 3 gives "0.000" and a divider of 1000. With no real decimals the normal
            ' format is reused and the divider is 0, which the real-decimal conversions then
            ' receive.
            If moDetails.RealDecimals > 0 Then
                msRealPriceFormat = New String("0"c, moDetails.RealDecimals)
                If msRealPriceFormat = "" Then
                    msRealPriceFormat = "0"
                Else
                    msRealPriceFormat = "0." & msRealPriceFormat
                End If
                miRealDecimalDivider = CInt(Math.Pow(10, moDetails.RealDecimals))
            Else
                msRealPriceFormat = msPriceFormat
                miRealDecimalDivider = 0
            End If

            If goSwitchTrace.TraceVerbose Then
                Trace.WriteLine("Market::ProcessDetails Market: " & moDetails.Description & ", " & moDetails.MarketID, "API")
            End If

            Trace.WriteLineIf(goSwitchTrace_Events.TraceVerbose, "Market::ProcessDetails raising MarketDetails", "API")
            RaiseEvent MarketDetails(Me)

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Market::ProcessDetails")
            End If
        End Try
    End Sub

    '****************************************************************************************************************
    'Validation Functions
    Private Function UpdateTradeValue() As Boolean
        ' Uses the last trade price when the book has a positive last trade volume, else the
        ' settlement price once a settlement time is set, else no value. It returns True only when
        ' a value is stored that differs from the old one or was absent.
        Dim iValue As Integer = 0
        Dim bHasValue As Boolean = False

        If moDepth.LastTradeVolume > 0 Then
            iValue = moDepth.LastTradeTicks
            bHasValue = True
        ElseIf moSettlement.Time.Ticks > 0 Then
            iValue = moSettlement.Ticks
            bHasValue = True
        Else
            iValue = 0
            bHasValue = False
        End If

        If bHasValue Then
            If iValue <> miTradeValue OrElse Not mbTradeValue Then
                miTradeValue = iValue
                mbTradeValue = True
                Return True
            End If
        Else
            mbTradeValue = False
        End If

        Return False
    End Function

    ''' <summary>
    ''' Finds the best bid in ticks: the top outright bid with volume, or the top implied bid if it
    ''' has volume, OrderType.IM is supported and it is higher. Without either, the last trade and
    ''' then the settlement price stand in, so a market with no bids still reports a bid value.
    ''' </summary>
    Private Function UpdateBestBidValue() As Boolean
        Dim iVol As Integer = 0
        Dim iValue As Integer
        Dim bHasValue As Boolean = False

        If moDepth.Bids.Count > 0 AndAlso moDepth.Bids(0).Volume > 0 Then
            iValue = moDepth.Bids(0).Ticks
            bHasValue = True
        End If
        ' Example: outright 100 and implied 101 with volume give 101, while implied 99 keeps 100.
        If moDepth.BidImpliedVolume > 0 AndAlso IsOrderTypeSupported(OrderType.IM) Then
            If bHasValue Then
                If moDepth.BidImpliedTicks > iValue Then
                    iValue = moDepth.BidImpliedTicks
                End If
            Else
                iValue = moDepth.BidImpliedTicks
                bHasValue = True
            End If
        End If
        ' iVol holds the chosen price in ticks.
        If bHasValue Then
            iVol = iValue
        ElseIf moDepth.LastTradeVolume > 0 Then
            iVol = moDepth.LastTradeTicks
            bHasValue = True
        ElseIf moSettlement.Time.Ticks > 0 Then
            iVol = moSettlement.Ticks
            bHasValue = True
        Else
            iVol = 0
            bHasValue = False
        End If

        ' When no bid source is left, the value is zeroed and the flag cleared, returning True
        ' once. Further empty updates return False.
        If bHasValue Then
            If iVol <> miBidValue Then
                miBidValue = iVol
                mbBidValue = True
                Return True
            End If
        Else
            If mbBidValue = True Then
                mbBidValue = False
                miBidValue = 0
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Mirror of UpdateBestBidValue for offers. The lower of outright and implied wins, so outright
    ''' 105 and implied 104 give 104, and the same trade and settlement fallbacks apply.
    ''' </summary>
    Private Function UpdateBestOfferValue() As Boolean
        Dim iVol As Integer = 0
        Dim iValue As Integer
        Dim bHasValue As Boolean = False

        If moDepth.Offers.Count > 0 AndAlso moDepth.Offers(0).Volume > 0 Then
            iValue = moDepth.Offers(0).Ticks
            bHasValue = True
        End If
        If moDepth.OfferImpliedVolume > 0 AndAlso IsOrderTypeSupported(OrderType.IM) Then
            If bHasValue Then
                If moDepth.OfferImpliedTicks < iValue Then
                    iValue = moDepth.OfferImpliedTicks
                End If
            Else
                iValue = moDepth.OfferImpliedTicks
                bHasValue = True
            End If
        End If
        If bHasValue Then
            iVol = iValue
        ElseIf moDepth.LastTradeVolume > 0 Then
            iVol = moDepth.LastTradeTicks
            bHasValue = True
        ElseIf moSettlement.Time.Ticks > 0 Then
            iVol = moSettlement.Ticks
            bHasValue = True
        Else
            iVol = 0
            bHasValue = False
        End If

        If bHasValue Then
            If iVol <> miOfferValue Then
                miOfferValue = iVol
                mbOfferValue = True
                Return True
            End If
        Else
            If mbOfferValue = True Then
                mbOfferValue = False
                miOfferValue = 0
                Return True
            End If
        End If
        Return False
    End Function

    '**************************************************************************************************************
    'Public validation methods
    Public Function ConvertTicks(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        ' These conversions choose the RTS or the normal price code, denominator and numerator;
        ' each shorter overload uses the normal set. They read moDetails at call time, so results
        ' follow the latest details message.
        If pbUseRTS Then
            Return PriceConversion.ConvertTicks(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator)
        Else
            Return PriceConversion.ConvertTicks(piTicks, moDetails.PriceCode, moDetails.Denominator)
        End If
    End Function

    Public Function ConvertTicks(ByVal piTicks As Integer) As Double
        Return ConvertTicks(piTicks, False)
    End Function

    Public Function ConvertPrice(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return PriceConversion.ConvertPrice(pdblPrice, moDetails.RTSPriceCode, moDetails.RTSDenominator)
        Else
            Return PriceConversion.ConvertPrice(pdblPrice, moDetails.PriceCode, moDetails.Denominator)
        End If
    End Function

    Public Function ConvertPrice(ByVal pdblPrice As Double) As Integer
        Return ConvertPrice(pdblPrice, False)
    End Function

    ''' <summary>
    ''' Display text uses the cached format from ProcessDetails, so its decimals follow the
    ''' denominator digit rule there.
    ''' </summary>
    Public Function ConvertTicksDisplay(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As String
        If pbUseRTS Then
            Return PriceConversion.ConvertTicksDisplay(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, msRTSPriceFormat)
        Else
            Return PriceConversion.ConvertTicksDisplay(piTicks, moDetails.PriceCode, moDetails.Denominator, msPriceFormat)
        End If
    End Function

    Public Function ConvertTicksDisplay(ByVal piTicks As Integer) As String
        Return ConvertTicksDisplay(piTicks, False)
    End Function

    Public Function ConvertPriceDisplay(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return PriceConversion.ConvertPrice(pdblPrice, moDetails.RTSPriceCode, moDetails.RTSDenominator)
        Else
            Return PriceConversion.ConvertPrice(pdblPrice, moDetails.PriceCode, moDetails.Denominator)
        End If
    End Function

    Public Function ConvertPriceDisplay(ByVal pdblPrice As Double) As Integer
        Return ConvertPriceDisplay(pdblPrice, False)
    End Function

    ''' <summary>
    ''' Gives the cash value of a tick count from the numerator and tick value. GetBidValue and
    ''' GetOfferValue use it to measure the spread.
    ''' </summary>
    Public Function CalcValue(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS Then
            Return PriceConversion.ConvertTicksToCashValue(piTicks, moDetails.RTSNumerator, moDetails.RTSTickValue)
        Else
            Return PriceConversion.ConvertTicksToCashValue(piTicks, moDetails.Numerator, moDetails.TickValue)
        End If
    End Function

    Public Function CalcValue(ByVal piTicks As Integer) As Double
        Return CalcValue(piTicks, False)
    End Function

    ''' <summary>
    ''' Double overload of the same calculation, for fractional tick counts such as averages.
    ''' </summary>
    Public Function CalcValue(ByVal pdblTicks As Double, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS Then
            Return PriceConversion.ConvertTicksToCashValue(pdblTicks, moDetails.RTSNumerator, moDetails.RTSTickValue)
        Else
            Return PriceConversion.ConvertTicksToCashValue(pdblTicks, moDetails.Numerator, moDetails.TickValue)
        End If
    End Function

    Public Function CalcValue(ByVal pdblTicks As Double) As Double
        Return CalcValue(pdblTicks, False)
    End Function

    ''' <summary>
    ''' CInt rounds the Double result to the nearest integer, with ties going to the even one.
    ''' </summary>
    Public Function CalcTicks(ByVal pdblValue As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return CInt(PriceConversion.ConvertCashValueToTicks(pdblValue, moDetails.RTSNumerator, moDetails.RTSTickValue))
        Else
            Return CInt(PriceConversion.ConvertCashValueToTicks(pdblValue, moDetails.Numerator, moDetails.TickValue))
        End If
    End Function

    Public Function CalcTicks(ByVal pdblValue As Double) As Integer
        Return CalcTicks(pdblValue, False)
    End Function

    ''' <summary>
    ''' The yield is computed from the cash value of the ticks divided by the contract's
    ''' YieldValueDenominator. The remaining terms come from the contract, so it needs a resolved
    ''' contract.
    ''' </summary>
    Public Function CalcYield(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS Then
            Return PriceConversion.CalcYield( _
                    moContract.YieldParValue, _
                    moContract.YieldYears, _
                    moContract.YieldRate, _
                    CalcValue(piTicks, True) / moContract.YieldValueDenominator, _
                    moContract.YieldRedemption, _
                    moContract.YieldPaymentsPerYear, _
                    moContract.YieldBasis)
        Else
            Return PriceConversion.CalcYield( _
                    moContract.YieldParValue, _
                    moContract.YieldYears, _
                    moContract.YieldRate, _
                    CalcValue(piTicks) / moContract.YieldValueDenominator, _
                    moContract.YieldRedemption, _
                    moContract.YieldPaymentsPerYear, _
                    moContract.YieldBasis)
        End If
    End Function

    Public Function CalcYield(ByVal piTicks As Integer) As Double
        Return CalcYield(piTicks, False)
    End Function

    ''' <summary>
    ''' Plain division by the denominator, so 250 ticks over 100 give 2.5. VB's / returns a Double,
    ''' so a zero denominator gives infinity or NaN rather than an exception.
    ''' </summary>
    Public Function ConvertTicksToDecimal(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS Then
            Return piTicks / moDetails.RTSDenominator
        Else
            Return piTicks / moDetails.Denominator
        End If
    End Function

    Public Function ConvertTicksToDecimal(ByVal piTicks As Integer) As Double
        Return ConvertTicksToDecimal(piTicks, False)
    End Function

    ''' <summary>
    ''' Inverse of ConvertTicksToDecimal. Convert.ToInt32 rounds ties to even, so 1.5 becomes 2 and
    ''' 2.5 also becomes 2.
    ''' </summary>
    Public Function ConvertDecimalToTicks(ByVal pdblDecimal As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return Convert.ToInt32(pdblDecimal * moDetails.RTSDenominator)
        Else
            Return Convert.ToInt32(pdblDecimal * moDetails.Denominator)
        End If
    End Function

    Public Function ConvertDecimalToTicks(ByVal pdblDecimal As Double) As Integer
        Return ConvertDecimalToTicks(pdblDecimal, False)
    End Function

    ''' <summary>
    ''' Passes miRealDecimalDivider from ProcessDetails, which is 0 when the market has no real
    ''' decimals.
    ''' </summary>
    Public Function ConvertTicksToRealDecimal(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS Then
            Return PriceConversion.ConvertTicksToDecimal( _
                piTicks, _
                moDetails.RTSPriceCode, _
                moDetails.RTSDenominator, _
                moDetails.RTSNumerator, _
                miRealDecimalDivider _
            )
        Else
            Return PriceConversion.ConvertTicksToDecimal( _
                piTicks, _
                moDetails.PriceCode, _
                moDetails.Denominator, _
                moDetails.Numerator, _
                miRealDecimalDivider _
            )
        End If
    End Function

    Public Function ConvertTicksToRealDecimal(ByVal piTicks As Integer) As Double
        Return ConvertTicksToRealDecimal(piTicks, False)
    End Function

    ''' <summary>
    ''' The Double from PriceConversion is rounded by Convert.ToInt32, with ties going to the even
    ''' integer.
    ''' </summary>
    Public Function ConvertRealDecimalToTicks(ByVal pdblDecimal As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return Convert.ToInt32(PriceConversion.ConvertDecimalToTicks( _
                pdblDecimal, _
                moDetails.RTSPriceCode, _
                moDetails.RTSDenominator, _
                moDetails.RTSNumerator, _
                miRealDecimalDivider _
            ))
        Else
            Return Convert.ToInt32(PriceConversion.ConvertDecimalToTicks( _
                pdblDecimal, _
                moDetails.PriceCode, _
                moDetails.Denominator, _
                moDetails.Numerator, _
                miRealDecimalDivider _
            ))
        End If
    End Function

    Public Function ConvertRealDecimalToTicks(ByVal pdblDecimal As Double) As Integer
        Return ConvertRealDecimalToTicks(pdblDecimal, False)
    End Function

    ''' <summary>
    ''' The contract is treated as having a yield when its yield years are positive.
    ''' </summary>
    Public Function HasYield() As Boolean
        If moContract.YieldYears > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Moves a tick price by piAdd increments using the price code, denominator, numerator and the
    ''' cached VTT.
    ''' </summary>
    Public Function TicksAdd(ByVal piAdd As Integer, ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return PriceConversion.TicksAdd(piAdd, piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, moVTT)
        Else
            Return PriceConversion.TicksAdd(piAdd, piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, moVTT)
        End If
    End Function

    Public Function TicksAdd(ByVal piAdd As Integer, ByVal piTicks As Integer) As Integer
        Return TicksAdd(piAdd, piTicks, False)
    End Function

    ''' <summary>
    ''' Converts the price to ticks, adds, and converts back, using the RTS set throughout when
    ''' pbUseRTS is set.
    ''' </summary>
    Public Function TicksAdd(ByVal piAdd As Integer, ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS Then
            Return ConvertTicks(TicksAdd(piAdd, ConvertPrice(pdblPrice, True), True), True)
        Else
            Return ConvertTicks(TicksAdd(piAdd, ConvertPrice(pdblPrice)))
        End If
    End Function

    Public Function TicksAdd(ByVal piAdd As Integer, ByVal pdblPrice As Double) As Double
        Return TicksAdd(piAdd, pdblPrice, False)
    End Function

    ''' <summary>
    ''' RTS pricing counts as present when the RTS numerator is positive.
    ''' </summary>
    Public Function HasRTS() As Boolean
        If moDetails.RTSNumerator > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Validation uses the VTT cached from the last details message, together with the chosen price
    ''' set.
    ''' </summary>
    Public Function ValidateTicks(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Boolean
        If pbUseRTS Then
            Return PriceConversion.ValidateTicks(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, moVTT)
        Else
            Return PriceConversion.ValidateTicks(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, moVTT)
        End If
    End Function

    Public Function ValidateTicks(ByVal piTicks As Integer) As Boolean
        Return ValidateTicks(piTicks, False)
    End Function

    ''' <summary>
    ''' The price is converted to ticks first, so validation judges the converted tick value.
    ''' </summary>
    Public Function ValidatePrice(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Boolean
        Return ValidateTicks(ConvertPrice(pdblPrice, pbUseRTS), pbUseRTS)
    End Function

    Public Function ValidatePrice(ByVal pdblPrice As Double) As Boolean
        Return ValidatePrice(pdblPrice, False)
    End Function

    Public Function RoundTicks(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return PriceConversion.RoundTicks(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, moVTT)
        Else
            Return PriceConversion.RoundTicks(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, moVTT)
        End If
    End Function

    Public Function RoundTicks(ByVal piTicks As Integer) As Integer
        Return RoundTicks(piTicks, False)
    End Function

    ''' <summary>
    ''' Goes from price to ticks, rounds, and goes back to a price, all with the same parameter set.
    ''' </summary>
    Public Function RoundPrice(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Double
        Return ConvertTicks(RoundTicks(ConvertPrice(pdblPrice, pbUseRTS), pbUseRTS), pbUseRTS)
    End Function

    Public Function RoundPrice(ByVal pdblPrice As Double) As Double
        Return RoundPrice(pdblPrice, False)
    End Function

    Public Function RoundTicksDown(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS Then
            Return PriceConversion.RoundTicksDown(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, moVTT)
        Else
            Return PriceConversion.RoundTicksDown(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, moVTT)
        End If
    End Function

    Public Function RoundTicksDown(ByVal piTicks As Integer) As Integer
        Return RoundTicksDown(piTicks, False)
    End Function

    ''' <summary>
    ''' Same round trip as RoundPrice, but rounding down through RoundTicksDown.
    ''' </summary>
    Public Function RoundPriceDown(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Double
        Return ConvertTicks(RoundTicksDown(ConvertPrice(pdblPrice, pbUseRTS), pbUseRTS), pbUseRTS)
    End Function

    Public Function RoundPriceDown(ByVal pdblPrice As Double) As Double
        Return RoundPriceDown(pdblPrice, False)
    End Function

    ''' <summary>
    ''' These are plain integer comparisons of tick values and do not consult the price code.
    ''' </summary>
    Public Function TicksGreaterThan(ByVal piTicksGreater As Integer, ByVal piTicksLesser As Integer) As Boolean
        Return piTicksGreater > piTicksLesser
    End Function

    Public Function TicksGreaterThanOrEqual(ByVal piTicksGreater As Integer, ByVal piTicksLesser As Integer) As Boolean
        Return piTicksGreater >= piTicksLesser
    End Function

    Public Function TicksLessThan(ByVal piTicksLesser As Integer, ByVal piTicksGreater As Integer) As Boolean
        Return piTicksLesser < piTicksGreater
    End Function

    Public Function TicksLessThanOrEqual(ByVal piTicksLesser As Integer, ByVal piTicksGreater As Integer) As Boolean
        Return piTicksLesser <= piTicksGreater
    End Function

    '****************************************************************************************************************
    'Locking procedurs
    Private ReadOnly moSyncRoot As New Object
    ''' <summary>
    ''' In Host locking mode, markets of one host share the host's lock object; otherwise each
    ''' market uses its own. The Process methods lock only in TreeBeneath mode, where this returns
    ''' the market's own object.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object
        Get
            If moData.Host.Locking = Host.LockingMode.Host Then
                Return moData.Host.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property

    Public Sub EnterLock()
        EnterLock("")
    End Sub

    ''' <summary>
    ''' With lock tracing on, logs before and after Monitor.Enter with the wait time, using the
    ''' Warning category when the wait exceeds 1 ms. Otherwise it only enters.
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("Market::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")

            Dim sw As New PerformanceTimer(True)
            Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("Market::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(sw.StopMilliseconds)), CStr(IIf(Convert.ToInt32(sw.StopMilliseconds) > 1, "Warning", "API")))
        Else
            Monitor.Enter(SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' Must run on the thread that entered, with SyncRoot giving the same object as at entry,
    ''' because Monitor.Exit releases the object it is given.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("Market::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")

            Dim sw As New PerformanceTimer(True)
            Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("Market::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(sw.StopMilliseconds)), CStr(IIf(Convert.ToInt32(sw.StopMilliseconds) > 1, "Warning", "API")))
        Else
            Monitor.Exit(SyncRoot)
        End If
    End Sub

    ''' <summary>
    ''' Wraps one leg of a details message and resolves the leg's market from MarketData.Markets
    ''' when the item is created.
    ''' </summary>
    Public Class LegItem
        Private moLeg As MsgMarketDetails.LegItem
        Private moLegMarket As Market

        Friend Sub New(ByVal poLeg As MsgMarketDetails.LegItem, ByVal poData As MarketData)
            moLeg = poLeg
            moLegMarket = poData.Markets(moLeg.MarketID)
        End Sub

        Public ReadOnly Property MarketID() As String
            Get
                Return moLeg.MarketID
            End Get
        End Property

        Public ReadOnly Property Market() As Market
            Get
                Return moLegMarket
            End Get
        End Property

        Public ReadOnly Property Volume() As Integer
            Get
                Return moLeg.Volume
            End Get
        End Property
    End Class

    Public Class LegList
        Private moLegList As MsgMarketDetails.LegList
        Private moData As MarketData
        Friend Sub New(ByVal poLegList As MsgMarketDetails.LegList, ByVal poData As MarketData)
            moData = poData
            moLegList = poLegList
        End Sub

        ''' <summary>
        ''' Each access builds a new LegItem, so the leg's market is looked up again every time.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
            Get
                Return New LegItem(moLegList.Item(index), moData)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moLegList.Count
            End Get
        End Property
    End Class

    Public Class HighLow
        Private moMsg As New MsgMarketHighLow

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' A new message replaces the stored one when its trade date is later, or, on the same
        ''' date, when its high is non-zero and differs from its low. On the same date, high 0, or
        ''' high equal to low, is ignored.
        ''' </summary>
        Friend Sub ProcessHighLow(ByVal poMessage As MsgMarketHighLow)
            ' update the messsage as long as
            If moMsg Is Nothing OrElse poMessage.TradeDate > moMsg.TradeDate OrElse (poMessage.TradeDate = moMsg.TradeDate AndAlso poMessage.HighTicks <> poMessage.LowTicks AndAlso poMessage.HighTicks <> 0) Then
                moMsg = poMessage
            End If
        End Sub

        Public ReadOnly Property HighTicks() As Integer
            Get
                Return moMsg.HighTicks
            End Get
        End Property

        Public ReadOnly Property LowTicks() As Integer
            Get
                Return moMsg.LowTicks
            End Get
        End Property

        Public ReadOnly Property OpenTicks() As Integer
            Get
                Return moMsg.OpenTicks
            End Get
        End Property
    End Class

    Public Class PriceLimits
        ''' <summary>
        ''' Starts with an empty message so the getters work before any limits arrive.
        ''' </summary>
        Private moMsg As New MsgMarketPriceLimits

        Friend Sub New()
        End Sub

        Friend Sub ProcessPriceLimits(ByVal poMessage As MsgMarketPriceLimits)
            moMsg = poMessage
        End Sub

        Public ReadOnly Property HighTicks() As Integer
            Get
                Return moMsg.HighTicks
            End Get
        End Property

        Public ReadOnly Property LowTicks() As Integer
            Get
                Return moMsg.LowTicks
            End Get
        End Property

        ''' <summary>
        ''' Requires both limits; one-sided limits show only through HasHighLimit or HasLowLimit.
        ''' </summary>
        Public ReadOnly Property HasLimits() As Boolean
            Get
                Return moMsg.HasHighLimit And moMsg.HasLowLimit
            End Get
        End Property

        Public ReadOnly Property HasHighLimit() As Boolean
            Get
                Return moMsg.HasHighLimit
            End Get
        End Property

        Public ReadOnly Property HasLowLimit() As Boolean
            Get
                Return moMsg.HasLowLimit
            End Get
        End Property

        Public ReadOnly Property Time() As System.DateTime
            Get
                Return moMsg.Time
            End Get
        End Property
    End Class

    Public Class TradeVolume
        Private moMsg As New MsgMarketTradeVolume

        ''' <summary>
        ''' The stored set is created complete, while change sets built from trades are created not
        ''' complete.
        ''' </summary>
        Friend Sub New(ByVal pbComplete As Boolean)
            moMsg.Complete = pbComplete
        End Sub

        Friend Sub ProcessTradeVolume(ByVal poMessage As MsgMarketTradeVolume, ByVal piTTV As Integer)
            ' a complete message replaces this dataset; a change set takes an incremental message as
            ' it is, and a complete dataset merges its per-price volumes
            If poMessage.Complete OrElse Not moMsg.Complete Then
                moMsg = poMessage
            Else
                For i As Integer = 0 To poMessage.Count - 1
                    Dim item_ As MsgMarketTradeVolume.TradeVolume = poMessage.GetByIndex(i)
                    If item_ IsNot Nothing Then
                        moMsg.UpdateVolume(item_.Ticks, item_.Volume, item_.Time)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Adds a trade's volume at its price to the stored set. It returns a non-complete change
        ''' set holding that one price with its new total, or Nothing when the trade volume is not
        ''' positive.
        ''' </summary>
        Friend Function ProcessDepthTrade(ByVal poMessage As MsgMarketDepthTrade2) As TradeVolume
            If poMessage.LastTradeVolume > 0 Then
                Dim iTotalTick As Integer = moMsg.IncrementVolume(poMessage.LastTradeTicks, poMessage.LastTradeVolume, poMessage.Time)

                Dim oChanges As New TradeVolume(False)

                oChanges.moMsg.UpdateVolume(poMessage.LastTradeTicks, iTotalTick, poMessage.Time)

                Return oChanges
            End If

            Return Nothing
        End Function

        Public ReadOnly Property Complete() As Boolean
            Get
                Return moMsg.Complete
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As VolumeItem
            Get
                Dim item_ As MsgMarketTradeVolume.TradeVolume = moMsg.GetByIndex(index)
                If item_ Is Nothing Then Return Nothing

                Return New VolumeItem(item_)
            End Get
        End Property

        ''' <summary>
        ''' The string key is parsed as a tick price with Convert.ToInt32, which throws on
        ''' non-numeric text. Both indexers return Nothing when no entry exists.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Ticks As String) As VolumeItem
            Get
                Dim item_ As MsgMarketTradeVolume.TradeVolume = moMsg.GetByTicks(Convert.ToInt32(Ticks))
                If item_ Is Nothing Then Return Nothing

                Return New VolumeItem(item_)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moMsg.Count
            End Get
        End Property

        Public Class VolumeItem
            Private moItem As MsgMarketTradeVolume.TradeVolume

            Friend Sub New(ByVal poItem As MsgMarketTradeVolume.TradeVolume)
                moItem = poItem
            End Sub

            Public ReadOnly Property Ticks() As Integer
                Get
                    Return moItem.Ticks
                End Get
            End Property

            Public ReadOnly Property Volume() As Integer
                Get
                    Return moItem.Volume
                End Get
            End Property

            Public ReadOnly Property Time() As System.DateTime
                Get
                    Return moItem.Time
                End Get
            End Property
        End Class
    End Class

    Public Class TradeHistory
        Private moMsg As New MsgMarketTradeHistory

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Replaced when the trade date is later, or, on the same date, when the new list has at
        ''' least as many entries.
        ''' </summary>
        Friend Sub ProcessTradeHistory(ByVal poMessage As MsgMarketTradeHistory)
            ' only update this dataset if it is a more recent update
            If moMsg Is Nothing OrElse poMessage.TradeDate > moMsg.TradeDate OrElse (poMessage.TradeDate = moMsg.TradeDate AndAlso poMessage.Count >= moMsg.Count) Then
                moMsg = poMessage
            End If
        End Sub

        ''' <summary>
        ''' Only Traded, Settlement and NegotiatedTrades reach UpdateTrade, because their empty Case
        ''' branches fall through to it. This path records the last trade total volume, while
        ''' ProcessDepthTrade records the single trade volume.
        ''' </summary>
        Friend Sub ProcessDepth(ByVal poMessage As MsgMarketDepth)
            ' if the market is Traded or Settlement
            If poMessage.TotalTradedVolume > 0 AndAlso poMessage.LastTradeVolume > 0 Then
                Select Case poMessage.Mode
                    Case MarketMode.Traded
                    Case MarketMode.Settlement
                    Case MarketMode.NegotiatedTrades
                    Case Else
                        Exit Sub
                End Select

                moMsg.UpdateTrade(poMessage.LastTradeTicks, poMessage.LastTradeTotalVolume, poMessage.Time)
            End If
        End Sub

        Friend Sub ProcessDepthTrade(ByVal poMessage As MsgMarketDepthTrade2)
            ' A negative total passes this test; only a zero total or a non-positive trade volume
            ' is skipped.
            If poMessage.TotalTradedVolume <> 0 AndAlso poMessage.LastTradeVolume > 0 Then
                moMsg.UpdateTrade(poMessage.LastTradeTicks, poMessage.LastTradeVolume, poMessage.Time)
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As HistoryItem
            Get
                Return New HistoryItem(moMsg.Item(index))
            End Get
        End Property

        Public ReadOnly Property ItemTicks(ByVal index As Integer) As Integer
            Get
                Return moMsg.Item(index).Ticks
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moMsg.Count
            End Get
        End Property

        Friend Sub Clear()
            moMsg.Clear()
        End Sub

        Public Class HistoryItem
            Private moItem As MsgMarketTradeHistory.TradeHistory

            Friend Sub New(ByVal poItem As MsgMarketTradeHistory.TradeHistory)
                moItem = poItem
            End Sub

            Public ReadOnly Property Ticks() As Integer
                Get
                    Return moItem.Ticks
                End Get
            End Property

            Public ReadOnly Property Volume() As Integer
                Get
                    Return moItem.Volume
                End Get
            End Property

            Public ReadOnly Property Time() As System.DateTime
                Get
                    Return moItem.Time
                End Get
            End Property
        End Class
    End Class

    Public Class Settlement
        Private moMsg As New MsgMarketSettlement

        Friend Sub New()
        End Sub

        Friend Sub ProcessSettlement(ByVal poMessage As MsgMarketSettlement)
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Market::Settlement::ProcessSettlement: {0}", poMessage.ToXML), "API")

            ' Each message replaces the stored one. A settlement time of zero ticks is what
            ' Market's fallbacks treat as no settlement.
            moMsg = poMessage
        End Sub

        Public ReadOnly Property Ticks() As Integer
            Get
                Return moMsg.Ticks
            End Get
        End Property

        Public ReadOnly Property Time() As System.DateTime
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property OpenInterest() As Integer
            Get
                Return moMsg.OpenInterest
            End Get
        End Property

        Public ReadOnly Property ClearedVolume() As Integer
            Get
                Return moMsg.ClearedVolume
            End Get
        End Property

        Public ReadOnly Property VWAP() As Integer
            Get
                Return moMsg.VWAP
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the last full depth message and wrappers over its four price lists. Updates and trades
    ''' change that message in place.
    ''' </summary>
    Public Class Depth
        Private moMsg As MsgMarketDepth
        Private moBids As New DepthList
        Private moOffers As New DepthList
        Private moImpliedBids As New DepthList
        Private moImpliedOffers As New DepthList

        Friend Sub New()
            ' Seeding with an empty message keeps moMsg set afterwards. False matters here,
            ' because moMsg is still Nothing and the AndAlso stops before reading it.
            ProcessDepth(New MsgMarketDepth, False)
        End Sub

        Friend Function ProcessDepth(ByVal poMessage As MsgMarketDepth, ByVal pbGnerateTrade As Boolean) As MsgMarketDepthTrade2
            Dim oTrades As MsgMarketDepthTrade2 = Nothing

            ' if we have a new total traded volume and we have not had a trade feed before. Or we may as well generate the trades anyway
            If pbGnerateTrade AndAlso poMessage.TotalTradedVolume > moMsg.TotalTradedVolume AndAlso moMsg.Mode <> MarketMode.None Then
                ' A trade is built only when one is asked for, the total traded volume grew, and
                ' the previous book had a mode. After Clear or construction the mode is None, so
                ' the next snapshot never yields a trade.
                oTrades = New MsgMarketDepthTrade2

                ' set the trades collection totals for this depth update
                oTrades.TotalTradedVolume = poMessage.TotalTradedVolume
                oTrades.Time = poMessage.Time
                oTrades.DueToSpread = poMessage.DueToSpread
                oTrades.AtBidOrOffer = poMessage.AtBidOrOffer

                ' DepthTrade.LastTradeVolume must ALWAYS be >0, if not resync, set with the best information available from the cumulative volume or the spread reported LTV
                If poMessage.DueToSpread Then
                    oTrades.LastTradeTicks = poMessage.LastTradeSpdTicks
                    oTrades.LastTradeVolume = Math.Max(poMessage.LastTradeSpdVolume, poMessage.TotalTradedVolume - moMsg.TotalTradedVolume)
                Else
                    oTrades.LastTradeTicks = poMessage.LastTradeTicks
                    ' Example: previous total 500, new total 512 and reported volume 5 give a
                    ' trade of 12, so the trade covers the whole increase.
                    oTrades.LastTradeVolume = Math.Max(poMessage.LastTradeVolume, poMessage.TotalTradedVolume - moMsg.TotalTradedVolume)
                End If
            End If

            ' The message itself becomes the book, and the wrapper lists are pointed at its lists,
            ' so later in-place updates show through them.
            moMsg = poMessage

            moBids.ProcessDepth(poMessage.Bids)
            moOffers.ProcessDepth(poMessage.Offers)
            moImpliedBids.ProcessDepth(poMessage.ImpliedBids)
            moImpliedOffers.ProcessDepth(poMessage.ImpliedOffers)

            Return oTrades
        End Function

        ''' <summary>
        ''' Applies each changed level to the stored message, then advances its time and sequence.
        ''' The side and implied flag come from the update message as a whole.
        ''' </summary>
        Friend Sub ProcessDepthUpdate(ByVal poMessage As MsgMarketDepthUpdate)
            For Each oItem As MsgMarketDepthUpdate.DepthItem In poMessage
                moMsg.UpdateDepthItem(poMessage.BuySell, oItem.Ticks, oItem.Volume, oItem.Ticks, poMessage.Sequence, poMessage.Implied)
            Next

            moMsg.Time = poMessage.Time
            moMsg.Sequence = poMessage.Sequence
        End Sub

        Friend Function ProcessDepthTrade(ByVal poMessage As MsgMarketDepthTrade2) As Integer
            moMsg.Time = poMessage.Time

            If poMessage.DueToSpread Then
                ' as we will only have added spread trades to the TTV, this must mean there has been a trade since we 
                ' last gor ab spread trade, so the cumulative total must be increased
                If moMsg.LastTradeSpdTicks = poMessage.LastTradeTicks Then
                    ' if the ticks do not match, the LTSspdTotalV has already been reset via the LTSV
                    moMsg.LastTradeSpdTotalVolume += poMessage.LastTradeVolume
                Else
                    moMsg.LastTradeSpdTotalVolume = poMessage.LastTradeVolume
                End If

                moMsg.LastTradeSpdTicks = poMessage.LastTradeTicks
                moMsg.LastTradeSpdVolume = poMessage.LastTradeVolume
            Else
                ' finally, referring to the above - as a LSpdTV is always <= LTV, also for them to be equal, the first trade
                ' of the day must take place at a bid or offer. When this is not the case the ticks will be different since
                ' we have had another spread trade so we must reset the LTV and LTSpdTV values.
                If moMsg.LastTradeSpdTicks = poMessage.LastTradeTicks Then
                    moMsg.LastTradeSpdTotalVolume += poMessage.LastTradeVolume
                Else
                    moMsg.LastTradeSpdTotalVolume = poMessage.LastTradeVolume
                End If

                ' Example: last trade at 100 with total 7, then 3 more at 100, gives 10; a trade
                ' at 101 resets the total to 3.
                If moMsg.LastTradeTicks = poMessage.LastTradeTicks Then
                    moMsg.LastTradeTotalVolume += poMessage.LastTradeVolume
                Else
                    moMsg.LastTradeTotalVolume = poMessage.LastTradeVolume
                End If

                moMsg.LastTradeSpdTicks = poMessage.LastTradeTicks
                moMsg.LastTradeSpdVolume = poMessage.LastTradeVolume

                moMsg.LastTradeTicks = poMessage.LastTradeTicks
                moMsg.LastTradeVolume = poMessage.LastTradeVolume
            End If

            ' A negative total means none was supplied, so the stored total is kept and returned.
            If poMessage.TotalTradedVolume >= 0 Then
                moMsg.TotalTradedVolume = poMessage.TotalTradedVolume
            End If
            moMsg.Sequence = poMessage.Sequence

            moMsg.DueToSpread = poMessage.DueToSpread
            moMsg.AtBidOrOffer = poMessage.AtBidOrOffer

            Return moMsg.TotalTradedVolume
        End Function

        Public ReadOnly Property Time() As System.DateTime
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property Mode() As MarketMode
            Get
                Return moMsg.Mode
            End Get
        End Property

        Public ReadOnly Property Flags() As Integer
            Get
                Return moMsg.Flags
            End Get
        End Property

        Public ReadOnly Property TotalTradedVolume() As Integer
            Get
                Return moMsg.TotalTradedVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeTicks() As Integer
            Get
                Return moMsg.LastTradeTicks
            End Get
        End Property

        Public ReadOnly Property LastTradeVolume() As Integer
            Get
                Return moMsg.LastTradeVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeTotalVolume() As Integer
            Get
                Return moMsg.LastTradeTotalVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeSpdTicks() As Integer
            Get
                Return moMsg.LastTradeSpdTicks
            End Get
        End Property

        Public ReadOnly Property LastTradeSpdVolume() As Integer
            Get
                Return moMsg.LastTradeSpdVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeSpdTotalVolume() As Integer
            Get
                Return moMsg.LastTradeSpdTotalVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeDueToSpread() As Boolean
            Get
                Return moMsg.DueToSpread
            End Get
        End Property

        Public ReadOnly Property BidImpliedTicks() As Integer
            Get
                Try
                    ' Reads the first implied bid level. The implied getters return 0 when the
                    ' list is empty or cannot be read.
                    If moMsg.ImpliedBids.Count > 0 Then
                        Dim oTicks As MsgMarketDepth.DepthItem = moMsg.ImpliedBids.GetByIndex(0)

                        Return oTicks.Ticks
                    Else
                        Return 0
                    End If

                Catch ex As Exception
                    ' we can fail here trying to dig into the list (which gets rapidly changing)
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property BidImpliedVolume() As Integer
            Get
                Try
                    ' A zero implied volume makes UpdateBestBidValue ignore the implied bid,
                    ' because it tests the volume before the ticks.
                    If moMsg.ImpliedBids.Count > 0 Then
                        Dim oTicks As MsgMarketDepth.DepthItem = moMsg.ImpliedBids.GetByIndex(0)

                        Return oTicks.Volume
                    Else
                        Return 0
                    End If

                Catch ex As Exception
                    ' we can fail here trying to dig into the list (which gets rapidly changing)
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property OfferImpliedVolume() As Integer
            Get
                Try
                    ' A zero implied volume likewise makes UpdateBestOfferValue ignore the implied
                    ' offer.
                    If moMsg.ImpliedOffers.Count > 0 Then
                        Dim oTicks As MsgMarketDepth.DepthItem = moMsg.ImpliedOffers.GetByIndex(0)

                        Return oTicks.Volume
                    Else
                        Return 0
                    End If

                Catch ex As Exception
                    ' we can fail here trying to dig into the list (which gets rapidly changing)
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property OfferImpliedTicks() As Integer
            Get
                Try
                    If moMsg.ImpliedOffers.Count > 0 Then
                        Dim oTicks As MsgMarketDepth.DepthItem = moMsg.ImpliedOffers.GetByIndex(0)

                        Return oTicks.Ticks
                    Else
                        Return 0
                    End If

                Catch ex As Exception
                    ' we can fail here trying to dig into the list (which gets rapidly changing)
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property Bids() As DepthList
            Get
                Return moBids
            End Get
        End Property

        Public ReadOnly Property Offers() As DepthList
            Get
                Return moOffers
            End Get
        End Property

        Public ReadOnly Property ImpliedBids() As DepthList
            Get
                Return moImpliedBids
            End Get
        End Property

        Public ReadOnly Property ImpliedOffers() As DepthList
            Get
                Return moImpliedOffers
            End Get
        End Property

        ''' <summary>
        ''' True only when every bit of penFlag is set in the flags; a zero flag always gives True.
        ''' </summary>
        Public Function IsFlagSet(ByVal penFlag As MarketFlags) As Boolean
            Return ((moMsg.Flags And penFlag) = penFlag)
        End Function

        Public ReadOnly Property ChangeBuffer() As DepthBuffer
            Get
                Return moMsg.ChangeBuffer
            End Get
        End Property

        Public ReadOnly Property ChangeLevel() As DepthLevels
            Get
                Return moMsg.ChangeLevel
            End Get
        End Property

        Public ReadOnly Property Sequence() As Long
            Get
                Return moMsg.Sequence
            End Get
        End Property

        ''' <summary>
        ''' Disconnect handling is exactly Clear.
        ''' </summary>
        Friend Sub DeInitialiseConnectionData()
            Clear()
        End Sub

        ''' <summary>
        ''' Resets the book to empty with mode None and zero totals. This also stops the next
        ''' snapshot from synthesizing a trade against the cleared totals.
        ''' </summary>
        Friend Sub Clear()
            moBids.Clear()
            moOffers.Clear()
            moMsg.Bids.Clear()
            moMsg.Offers.Clear()

            moImpliedBids.Clear()
            moImpliedOffers.Clear()
            moMsg.ImpliedBids.Clear()
            moMsg.ImpliedOffers.Clear()

            moMsg.Mode = MarketMode.None
            moMsg.Flags = 0
            moMsg.LastTradeTicks = 0
            moMsg.LastTradeTotalVolume = 0
            moMsg.LastTradeVolume = 0
            moMsg.TotalTradedVolume = 0
        End Sub

        Public Class DepthItem
            Private moItem As MsgMarketDepth.DepthItem
            Friend Sub New(ByVal poItem As MsgMarketDepth.DepthItem)
                moItem = poItem
            End Sub

            Public ReadOnly Property Ticks() As Integer
                Get
                    Return moItem.Ticks
                End Get
            End Property

            Public ReadOnly Property Volume() As Integer
                Get
                    Return moItem.Volume
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Thin view over one list of the current depth message. It keeps no copy, so it reflects
        ''' in-place updates.
        ''' </summary>
        Public Class DepthList
            Private moList As MsgMarketDepth.DepthList

            Friend Sub New()
            End Sub

            Friend Sub ProcessDepth(ByVal poList As MsgMarketDepth.DepthList)
                moList = poList
            End Sub

            Default Public ReadOnly Property Item(ByVal index As Integer) As DepthItem
                Get
                    Dim oItem As MsgMarketDepth.DepthItem = moList.GetByIndex(index)
                    If oItem Is Nothing Then Return Nothing

                    Return New DepthItem(oItem)
                End Get
            End Property

            ''' <summary>
            ''' Looks up by a sort key parsed from the string with Convert.ToInt32, and returns
            ''' Nothing when the key is missing.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal Ticks As String) As DepthItem
                Get
                    Dim oItem As MsgMarketDepth.DepthItem = moList.GetBySortKey(Convert.ToInt32(Ticks))
                    If oItem Is Nothing Then Return Nothing

                    Return New DepthItem(oItem)
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return moList.Count
                End Get
            End Property

            Friend Sub Clear()
                moList.Clear()
            End Sub
        End Class
    End Class

    '**************************************************************************************************************
    'Public access to ChartData requests
    Public Class TickData
        Private ReadOnly msRequestID As String
        Private moData As MarketChartData

        ''' <summary>
        ''' Captures the request's ID and data reader once. Read advances the reader, and the
        ''' properties return values for the current row.
        ''' </summary>
        Friend Sub New(ByVal poChartDataRequest As IChartDataRequest)
            msRequestID = poChartDataRequest.RequestID
            moData = poChartDataRequest.Data
        End Sub

        Public Function Read() As Boolean
            ' Returns False when the request produced no data, so a Read loop ends at once.
            If moData Is Nothing Then Return False

            Return moData.Read
        End Function

        Public ReadOnly Property RequestID() As String
            Get
                Return msRequestID
            End Get
        End Property

        ReadOnly Property MarketID() As String
            Get
                Return moData.MarketID
            End Get
        End Property

        ReadOnly Property TradeDate() As DateTime
            Get
                Return moData.TradeDate
            End Get
        End Property

        ReadOnly Property Eof() As Boolean
            Get
                Return moData.Eof
            End Get
        End Property


        ReadOnly Property Change() As ChartDataChange
            Get
                Return moData.Change
            End Get
        End Property

        ReadOnly Property Mode() As MarketMode
            Get
                Return moData.Mode
            End Get
        End Property

        ReadOnly Property DueToSpread() As Boolean
            Get
                Return moData.DueToSpread
            End Get
        End Property

        ReadOnly Property AtBidOrOffer() As BuySell
            Get
                Return moData.AtBidOrOffer
            End Get
        End Property

        ''' <summary>
        ''' Reverses the at-bid-or-offer side: Buy gives Sell, Sell gives Buy, and anything else
        ''' gives Unknown.
        ''' </summary>
        ReadOnly Property Aggressor() As BuySell
            Get
                Select Case moData.AtBidOrOffer
                    Case BuySell.Buy
                        Return BuySell.Sell
                    Case BuySell.Sell
                        Return BuySell.Buy
                    Case Else
                        Return BuySell.Unknown
                End Select
            End Get
        End Property

        ReadOnly Property Numerator() As Integer
            Get
                Return moData.Numerator
            End Get
        End Property

        ReadOnly Property Denominator() As Integer
            Get
                Return moData.Denominator
            End Get
        End Property

        ReadOnly Property PriceCode() As String
            Get
                Return moData.PriceCode
            End Get
        End Property

        ReadOnly Property TickValue() As Double
            Get
                Return moData.TickValue
            End Get
        End Property

        ReadOnly Property Time() As Date
            Get
                Return moData.Time
            End Get
        End Property

        ReadOnly Property TradeVolume() As Integer
            Get
                Return moData.TradeVolume
            End Get
        End Property

        ReadOnly Property TradeTicks() As Integer
            Get
                Return moData.TradeTicks
            End Get
        End Property

        ReadOnly Property TradePrice() As Double
            Get
                Return moData.TradePrice
            End Get
        End Property

        ReadOnly Property TradeValue() As Double
            Get
                Return moData.TradeValue
            End Get
        End Property

        ReadOnly Property SettlementTicks() As Integer
            Get
                Return moData.SettlementTicks
            End Get
        End Property

        ReadOnly Property SettlementPrice() As Double
            Get
                Return moData.SettlementPrice
            End Get
        End Property

        ReadOnly Property SettlementValue() As Double
            Get
                Return moData.SettlementValue
            End Get
        End Property

        ReadOnly Property SettlementHeldTicks() As Integer
            Get
                Return moData.SettlementHeldTicks
            End Get
        End Property

        ReadOnly Property SettlementHeldPrice() As Double
            Get
                Return moData.SettlementHeldPrice
            End Get
        End Property

        ReadOnly Property SettlementHeldValue() As Double
            Get
                Return moData.SettlementHeldValue
            End Get
        End Property

        ReadOnly Property ClearedVolume() As Integer
            Get
                Return moData.ClearedVolume
            End Get
        End Property

        ReadOnly Property OpenInterest() As Integer
            Get
                Return moData.OpenInterest
            End Get
        End Property

        ReadOnly Property VWAP() As Integer
            Get
                Return moData.VWAP
            End Get
        End Property

        ReadOnly Property BuySell() As BuySell
            Get
                Return moData.BuySell
            End Get
        End Property

        ReadOnly Property Volume() As Integer
            Get
                Return moData.Volume
            End Get
        End Property

    End Class
    Public Class BarData
        Private ReadOnly msRequestID As String
        Private moData As MarketChartData

        ''' <summary>
        ''' Same reader pattern as TickData over bar rows.
        ''' </summary>
        Friend Sub New(ByVal poChartDataRequest As IChartDataRequest)
            msRequestID = poChartDataRequest.RequestID
            moData = poChartDataRequest.Data
        End Sub

        Public Function Read() As Boolean
            Return moData.Read
        End Function

        Public ReadOnly Property RequestID() As String
            Get
                Return msRequestID
            End Get
        End Property

        ReadOnly Property MarketID() As String
            Get
                Return moData.MarketID
            End Get
        End Property

        ReadOnly Property DataType() As ChartDataType
            Get
                Return moData.DataType
            End Get
        End Property

        ReadOnly Property TradeDate() As DateTime
            Get
                Return moData.TradeDate
            End Get
        End Property

        ReadOnly Property Eof() As Boolean
            Get
                Return moData.Eof
            End Get
        End Property

        ReadOnly Property Change() As ChartDataChange
            Get
                Return moData.Change
            End Get
        End Property

        ReadOnly Property Mode() As MarketMode
            Get
                Return moData.Mode
            End Get
        End Property

        ReadOnly Property Numerator() As Integer
            Get
                Return moData.Numerator
            End Get
        End Property

        ReadOnly Property Denominator() As Integer
            Get
                Return moData.Denominator
            End Get
        End Property

        ReadOnly Property PriceCode() As String
            Get
                Return moData.PriceCode
            End Get
        End Property

        ReadOnly Property TickValue() As Double
            Get
                Return moData.TickValue
            End Get
        End Property

        ReadOnly Property Time() As Date
            Get
                Return moData.Time
            End Get
        End Property

        ReadOnly Property BarStartTime() As Date
            Get
                Return moData.BarStartTime
            End Get
        End Property

        ''' <summary>
        ''' Maps to the data's BarVolume, while Volume below returns its Volume field.
        ''' </summary>
        ReadOnly Property TradeVolume() As Integer
            Get
                Return moData.BarVolume
            End Get
        End Property

        ReadOnly Property OpenTicks() As Integer
            Get
                Return moData.OpenTicks
            End Get
        End Property

        ReadOnly Property OpenPrice() As Double
            Get
                Return moData.OpenPrice
            End Get
        End Property

        ReadOnly Property OpenValue() As Double
            Get
                Return moData.OpenValue
            End Get
        End Property

        ReadOnly Property HighTicks() As Integer
            Get
                Return moData.HighTicks
            End Get
        End Property

        ReadOnly Property HighPrice() As Double
            Get
                Return moData.HighPrice
            End Get
        End Property

        ReadOnly Property HighValue() As Double
            Get
                Return moData.HighValue
            End Get
        End Property

        ReadOnly Property LowTicks() As Integer
            Get
                Return moData.LowTicks
            End Get
        End Property

        ReadOnly Property LowPrice() As Double
            Get
                Return moData.LowPrice
            End Get
        End Property

        ReadOnly Property LowValue() As Double
            Get
                Return moData.LowValue
            End Get
        End Property

        ReadOnly Property CloseTicks() As Integer
            Get
                Return moData.CloseTicks
            End Get
        End Property

        ReadOnly Property ClosePrice() As Double
            Get
                Return moData.ClosePrice
            End Get
        End Property

        ReadOnly Property CloseValue() As Double
            Get
                Return moData.CloseValue
            End Get
        End Property

        ReadOnly Property SettlementTicks() As Integer
            Get
                Return moData.SettlementTicks
            End Get
        End Property

        ReadOnly Property SettlementPrice() As Double
            Get
                Return moData.SettlementPrice
            End Get
        End Property

        ReadOnly Property SettlementValue() As Double
            Get
                Return moData.SettlementValue
            End Get
        End Property

        ReadOnly Property SettlementHeldTicks() As Integer
            Get
                Return moData.SettlementHeldTicks
            End Get
        End Property

        ReadOnly Property SettlementHeldPrice() As Double
            Get
                Return moData.SettlementHeldPrice
            End Get
        End Property

        ReadOnly Property SettlementHeldValue() As Double
            Get
                Return moData.SettlementHeldValue
            End Get
        End Property

        ReadOnly Property ClearedVolume() As Integer
            Get
                Return moData.ClearedVolume
            End Get
        End Property

        ReadOnly Property OpenInterest() As Integer
            Get
                Return moData.OpenInterest
            End Get
        End Property

        ReadOnly Property VWAP() As Integer
            Get
                Return moData.VWAP
            End Get
        End Property

        ReadOnly Property BuySell() As BuySell
            Get
                Return moData.BuySell
            End Get
        End Property

        ReadOnly Property Volume() As Integer
            Get
                Return moData.Volume
            End Get
        End Property

    End Class
End Class
