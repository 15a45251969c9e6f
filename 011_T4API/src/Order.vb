' Holds one order's state as a single MsgOrderUpdate and connects server traffic to client actions
' on that state. Inbound messages go through the Process methods: ProcessOrderUpdate replaces the
' whole state and rebuilds the fills, while the failed, status, trade and trade-leg handlers patch
' only selected fields before raising events. Outbound actions happen in two steps. A Create
' method first stages New* values and sets ResponsePending. Submit, ReviseTicks, Pull or
' StatusRequest then builds a message through an Add*Order helper and sends it through Host.
' ResponsePending is the shared gate: revise and pull are refused while it is not none. When an
' inbound message clears it, CheckPerformance records the round trip using the timer that
' AddSubmissionOrder started. The nested classes hold speed figures, fills, fill aggregates and
' history.
Imports System.Threading

Imports T4.Messages

Public Class Order

    '***************************** Events And Delegates *******************************
    Public Event OrderUpdate(ByVal poOrder As Order)
    ''' <summary>
    ''' Raised once for each individual fill that ProcessOrderTrade appends, before the OrderUpdate
    ''' for the same message.
    ''' </summary>
    Public Event OrderFill(ByVal poOrder As Order, ByVal poTrade As Trade)
    Public Event OrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
    ''' <summary>
    ''' Carries a HistoryList built from a history reply. The order's own state is not changed by
    ''' it.
    ''' </summary>
    Public Event HistoryLoaded(ByVal poOrder As Order, ByVal poHistory As HistoryList)
    ''' <summary>
    ''' Raised only when the submission speed figures change and all four durations are non-zero.
    ''' </summary>
    Public Event OrderPerformance(ByVal poOrder As Order)

    '***************************** Private Properties *********************************
    Private moHost As Host
    ''' <summary>
    ''' This is the order's entire state and every public property reads from it. It starts as a
    ''' blank message with a fresh unique ID. ProcessOrderUpdate replaces it wholesale, while the
    ''' other Process methods and the Create methods overwrite single fields.
    ''' </summary>
    Private moUpdateMessage As New Messages.MsgOrderUpdate
    ''' <summary>
    ''' Created only in AddSubmissionOrder and set back to Nothing in CheckPerformance after one
    ''' measurement. Nothing means no round trip is being timed.
    ''' </summary>
    Private moPerformanceTimer As PerformanceTimer
    Private moMarket As Market
    Private moAccount As Account
    ''' <summary>
    ''' The owning list. It is notified of fills, leg fills and local updates, but not of every
    ''' server update.
    ''' </summary>
    Private moList As OrderList
    ''' <summary>
    ''' A plain integer for callers. The class only stores it and announces changes to it.
    ''' </summary>
    Private miChecked As Integer
    ''' <summary>
    ''' Receives both the locally timed API round trip and the server-reported handler durations.
    ''' The revision and pull speeds only ever receive the local figure.
    ''' </summary>
    Private moSubmissionSpeed As New Speed
    Private moRevisionSpeed As New Speed
    Private moPullSpeed As New Speed
    ''' <summary>
    ''' Replaced with an empty TradeData on each full update, so it holds only the fills carried by
    ''' the latest snapshot plus any trade messages received since.
    ''' </summary>
    Private moTrades As TradeData
    '***************************** Friend Methods *************************************
    Friend Sub New(ByVal poHost As Host, ByVal poList As OrderList)
        moHost = poHost
        moList = poList
        moMarket = moList.Market
        moAccount = moList.Account
        ' TradeData's constructor reads Market from this order, so moMarket must already be
        ' assigned at this point.
        moTrades = New TradeData(Me)
        ' Assign a random unique ID
        moUpdateMessage.UniqueID = UCase(System.Guid.NewGuid.ToString())
    End Sub

    ''' <summary>
    ''' Builds an order from a server snapshot, adopting the message as its state and replaying the
    ''' snapshot's fills and leg fills into a fresh TradeData.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poList As OrderList, ByVal poMessage As Messages.MsgOrderUpdate)
        moHost = poHost
        moList = poList
        moMarket = moList.Market
        moAccount = moList.Account
        moTrades = New TradeData(Me)
        ' This must come before the loops, because TradeData.Add and AddLeg build trade IDs from
        ' this order's UniqueID, which now comes from the message.
        moUpdateMessage = poMessage
        ' Add the trades to our trade collection
        Dim loTrade As Messages.MsgOrderUpdate.Trade
        Dim loTradeLeg As Messages.MsgOrderUpdate.TradeLeg
        ' Fills are appended in message order, so their IDs are numbered 0, 1, 2 and so on. Fills
        ' at equal ticks are merged into one aggregate.
        For Each loTrade In poMessage.Trades
            moTrades.Add(loTrade.Volume, loTrade.Ticks, loTrade.ResidualVolume, loTrade.Time, loTrade.ExchangeTradeID, loTrade.ExchangeTime, loTrade.ContraTrader, loTrade.ContraBroker, loTrade.TradeDate)
        Next loTrade
        ' Add the trade legs to our trade collection
        For Each loTradeLeg In poMessage.TradeLegs
            moTrades.AddLeg(loTradeLeg.LegIndex, loTradeLeg.Volume, loTradeLeg.Ticks, loTradeLeg.Time, loTradeLeg.ExchangeTradeID, loTradeLeg.ExchangeTime, loTradeLeg.ContraTrader, loTradeLeg.ContraBroker, loTradeLeg.ResidualVolume, loTradeLeg.TradeDate)
        Next loTradeLeg
    End Sub

    ''' <summary>
    ''' Measures a round trip only when the stored ResponsePending is not none, the incoming one is
    ''' none, and a timer is running. Callers must therefore invoke it before overwriting the stored
    ''' ResponsePending. For example, if the stored value is rpndSubmit, the incoming value is
    ''' rpndNone and the timer reads 42 ms, the host gets 42 ms tagged rpndSubmit, the submission
    ''' speed's API figure becomes 42, and poMsgPerf gets an entry for this unique ID.
    ''' </summary>
    Private Sub CheckPerformance(ByVal penResponsePending As ResponsePending, ByVal poMsgPerf As MsgOrderPerformance3)
        ' Check for outstanding response
        If moUpdateMessage.ResponsePending <> ResponsePending.rpndNone AndAlso penResponsePending = ResponsePending.rpndNone AndAlso Not moPerformanceTimer Is Nothing Then
            ' Change from pending to not pending results in calculating the speed
            ' Inform the server of the roundtrip
            moHost.Performance.UpdateOrderSpeed(moPerformanceTimer.StopMilliseconds, moUpdateMessage.ExchangeID, moUpdateMessage.ResponsePending)
            ' Selects on the old pending value. Any other pending kind, such as a status request,
            ' still reaches the host report but updates no Speed object.
            Select Case moUpdateMessage.ResponsePending
                Case ResponsePending.rpndSubmit
                    moSubmissionSpeed.Update(CType(moPerformanceTimer.ElapsedMilliseconds, Integer))
                    ' Add performance to create message, when response is received
                    poMsgPerf.Add(moUpdateMessage.UniqueID, CType(moPerformanceTimer.ElapsedMilliseconds, Integer), 0, 0, 0)
                Case ResponsePending.rpndRevise
                    moRevisionSpeed.Update(CType(moPerformanceTimer.ElapsedMilliseconds, Integer))
                Case ResponsePending.rpndPull
                    moPullSpeed.Update(CType(moPerformanceTimer.ElapsedMilliseconds, Integer))
            End Select
            ' Clearing the timer ensures a later pending-to-none transition is not measured again
            ' against the same start.
            moPerformanceTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a full order snapshot. It times any completed request, replaces the whole state,
    ''' rebuilds all fills from the message and raises OrderUpdate. The owning list is not notified
    ''' here.
    ''' </summary>
    Friend Sub ProcessOrderUpdate(ByVal poMessage As Messages.MsgOrderUpdateBase, ByVal poMsgPerf As MsgOrderPerformance3)
        Try
            ' The lock is taken only in TreeBeneath mode. The Finally block tests the same
            ' condition so that every enter is paired with an exit even when the handler throws.
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderUpdate")
            End If

            ' CType throws if the message is another subtype, so the caller must route only full
            ' updates here.
            Dim loMsg As MsgOrderUpdate = CType(poMessage, MsgOrderUpdate)

            ' This runs before the state is replaced, because CheckPerformance compares the old
            ' ResponsePending with the incoming one.
            CheckPerformance(loMsg.ResponsePending, poMsgPerf)
            moUpdateMessage = loMsg
            ' A fresh TradeData discards the previous fills, so the snapshot's lists are used as
            ' they stand and are not appended twice. Trade IDs restart at 0.
            moTrades = New TradeData(Me)

            ' Add the trades to our trade collection
            Dim loTrade As Messages.MsgOrderUpdate.Trade
            Dim loTradeLeg As Messages.MsgOrderUpdate.TradeLeg
            For Each loTrade In loMsg.Trades
                moTrades.Add(loTrade.Volume, loTrade.Ticks, loTrade.ResidualVolume, loTrade.Time, loTrade.ExchangeTradeID, loTrade.ExchangeTime, loTrade.ContraTrader, loTrade.ContraBroker, loTrade.TradeDate)
            Next loTrade
            ' Add the trade legs to our trade collection
            For Each loTradeLeg In loMsg.TradeLegs
                moTrades.AddLeg(loTradeLeg.LegIndex, loTradeLeg.Volume, loTradeLeg.Ticks, loTradeLeg.Time, loTradeLeg.ExchangeTradeID, loTradeLeg.ExchangeTime, loTradeLeg.ContraTrader, loTradeLeg.ContraBroker, loTradeLeg.ResidualVolume, loTradeLeg.TradeDate)
            Next loTradeLeg
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::ProcessOrderUpdate " & poMessage.UniqueID & ", Trades: " & moTrades.Trades.Count & ", TradeLegs: " & moTrades.TradeLegs.Count, "API")
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderUpdate raising OrderUpdate", "API")
            RaiseEvent OrderUpdate(Me)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderUpdate")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies server-reported durations to the submission speed. It returns True and raises
    ''' OrderPerformance only when a figure changed and all four figures are now non-zero.
    ''' </summary>
    Friend Function ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3, ByVal poUpdate As MsgOrderPerformance3.Order) As Boolean
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderPerformance")
            End If

            Dim blnChanged As Boolean = False
            blnChanged = moSubmissionSpeed.Update(poMessage, poUpdate)
            If blnChanged Then
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderPerformance raising OrderPerformance", "API")
                RaiseEvent OrderPerformance(Me)
            End If
            Return blnChanged
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderPerformance")
            End If
        End Try
    End Function
    ''' <summary>
    ''' Handles a rejected request. The current state is kept and only the change, times, pending
    ''' flag, detail text and server names are patched.
    ''' </summary>
    Friend Sub ProcessOrderFailed(ByVal poMessage As MsgOrderUpdateBase, ByVal poMsgPerf As MsgOrderPerformance3)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderFailed")
            End If

            Dim loMsg As MsgOrderUpdateFailed = CType(poMessage, MsgOrderUpdateFailed)

            CheckPerformance(loMsg.ResponsePending, poMsgPerf)

            moUpdateMessage.Change = loMsg.Change
            moUpdateMessage.ExchangeTime = loMsg.ExchangeTime
            Select Case loMsg.Change
                ' On a failed revision the requested New* values revert to Current*. This undoes
                ' the New* values that CreateRevise set.
                Case OrderChange.chgFailedRevision
                    ' For example, if CurrentVolume is 5 and a failed revision had staged
                    ' NewVolume 8, NewVolume goes back to 5, and likewise for the limit ticks,
                    ' stop ticks and max show.
                    moUpdateMessage.NewVolume = moUpdateMessage.CurrentVolume
                    moUpdateMessage.NewLimitTicks = moUpdateMessage.CurrentLimitTicks
                    moUpdateMessage.NewStopTicks = moUpdateMessage.CurrentStopTicks
                    moUpdateMessage.NewMaxShow = moUpdateMessage.CurrentMaxShow
                    ' Only the failed-revision case moves SubmitTime, setting it to the failure
                    ' message's time.
                    moUpdateMessage.SubmitTime = loMsg.Time
                Case OrderChange.chgFailedPull
                    ' A failed pull undoes the NewVolume of 0 that CreatePull staged, restoring
                    ' the working size, but SubmitTime is left unchanged.
                    moUpdateMessage.NewVolume = moUpdateMessage.CurrentVolume
                    moUpdateMessage.NewLimitTicks = moUpdateMessage.CurrentLimitTicks
                    moUpdateMessage.NewStopTicks = moUpdateMessage.CurrentStopTicks
                    moUpdateMessage.NewMaxShow = moUpdateMessage.CurrentMaxShow
            End Select
            ' A failure that reports rpndChecked leaves the stored pending flag untouched. Any
            ' other value, including none, replaces it, which is what lets a later revise or pull
            ' pass the pending check.
            If loMsg.ResponsePending <> ResponsePending.rpndChecked Then
                moUpdateMessage.ResponsePending = loMsg.ResponsePending
            End If
            moUpdateMessage.StatusDetail = loMsg.StatusDetail
            moUpdateMessage.Time = loMsg.Time
            moUpdateMessage.ExchangeSvr = loMsg.ExchangeSvr
            moUpdateMessage.AccountSvr = loMsg.AccountSvr
            moUpdateMessage.UserSvr = loMsg.UserSvr
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::ProcessOrderFailed " & poMessage.UniqueID, "API")
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderFailed raising OrderUpdate", "API")
            RaiseEvent OrderUpdate(Me)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderFailed")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles a status change. It copies the status, pending flag, prices, sizes, routing
    ''' identity, activation, trail and exchange tags, then raises OrderUpdate. Fills, BuySell,
    ''' OpenClose and account routing are left untouched.
    ''' </summary>
    Friend Sub ProcessOrderStatus(ByVal poMessage As MsgOrderUpdateBase, ByVal poMsgPerf As MsgOrderPerformance3)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderStatus")
            End If

            Dim loMsg As MsgOrderUpdateStatus = CType(poMessage, MsgOrderUpdateStatus)

            CheckPerformance(loMsg.ResponsePending, poMsgPerf)
            moUpdateMessage.Change = loMsg.Change
            moUpdateMessage.ExchangeTime = loMsg.ExchangeTime
            moUpdateMessage.Status = loMsg.Status
            ' Unlike the failure handler, the incoming pending flag is copied unconditionally.
            moUpdateMessage.ResponsePending = loMsg.ResponsePending
            moUpdateMessage.StatusDetail = loMsg.StatusDetail
            moUpdateMessage.Time = loMsg.Time
            ' The following values must always be copied from the message to the update in
            ' ProcessOrderStatus as they can be changed by the account servers without a
            ' revision being sent by the user
            moUpdateMessage.CurrentVolume = loMsg.CurrentVolume
            moUpdateMessage.CurrentLimitTicks = loMsg.CurrentLimitTicks
            moUpdateMessage.CurrentStopTicks = loMsg.CurrentStopTicks
            moUpdateMessage.PriceType = loMsg.PriceType
            moUpdateMessage.TimeType = loMsg.TimeType
            moUpdateMessage.ExchangeOrderID = loMsg.ExchangeOrderID
            moUpdateMessage.WorkingVolume = loMsg.WorkingVolume
            moUpdateMessage.ExecutingLoginID = loMsg.ExecutingLoginID
            moUpdateMessage.UserID = loMsg.UserID
            moUpdateMessage.UserName = loMsg.UserName
            moUpdateMessage.RoutingUserID = loMsg.RoutingUserID
            moUpdateMessage.RoutingUserName = loMsg.RoutingUserName
            moUpdateMessage.UserAddress = loMsg.UserAddress
            moUpdateMessage.SessionID = loMsg.SessionID
            moUpdateMessage.AppID = loMsg.AppID
            moUpdateMessage.AppName = loMsg.AppName
            moUpdateMessage.ActivationType = loMsg.ActivationType
            moUpdateMessage.ActivationValue = loMsg.ActivationValue
            moUpdateMessage.TrailTicks = loMsg.TrailTicks
            moUpdateMessage.FirstExchangeTag = loMsg.FirstExchangeTag
            moUpdateMessage.LastExchangeTag = loMsg.LastExchangeTag

            ' The staged New* values are also taken from the server, so a revision the server
            ' reports as pending shows up even if it was not made through this object.
            moUpdateMessage.CurrentMaxShow = loMsg.CurrentMaxShow
            moUpdateMessage.NewVolume = loMsg.NewVolume
            moUpdateMessage.NewLimitTicks = loMsg.NewLimitTicks
            moUpdateMessage.NewStopTicks = loMsg.NewStopTicks
            moUpdateMessage.NewMaxShow = loMsg.NewMaxShow
            moUpdateMessage.ExchangeSvr = loMsg.ExchangeSvr
            moUpdateMessage.AccountSvr = loMsg.AccountSvr
            moUpdateMessage.UserSvr = loMsg.UserSvr
            ' Taking the tag from status messages is how a change requested through UpdateTag
            ' shows up in the stored state.
            moUpdateMessage.Tag = loMsg.Tag
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::ProcessOrderStatus " & poMessage.UniqueID, "API")
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderStatus raising OrderUpdate", "API")
            RaiseEvent OrderUpdate(Me)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderStatus")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles a fill. It patches status and volumes, converts triggered or traded order types to
    ''' limit, appends the fill, then raises OrderFill, notifies the list and raises OrderUpdate, in
    ''' that order.
    ''' </summary>
    Friend Sub ProcessOrderTrade(ByVal poMessage As MsgOrderUpdateBase, ByVal poMsgPerf As MsgOrderPerformance3)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderTrade")
            End If

            Dim loMsg As MsgOrderUpdateTrade = CType(poMessage, MsgOrderUpdateTrade)

            CheckPerformance(loMsg.ResponsePending, poMsgPerf)
            moUpdateMessage.Change = loMsg.Change
            moUpdateMessage.ExchangeTime = loMsg.ExchangeTime
            moUpdateMessage.Status = loMsg.Status
            moUpdateMessage.ResponsePending = loMsg.ResponsePending
            moUpdateMessage.StatusDetail = loMsg.StatusDetail
            moUpdateMessage.Time = loMsg.Time
            ' The conversion is based on the stored price type, not on the message. For example, a
            ' stop-market order with stop 105 becomes a limit order with limit 105 and stop 0.
            Select Case moUpdateMessage.PriceType
                Case PriceType.prtMarket
                    ' Market orders that are traded will have working volume at limit price
                    moUpdateMessage.PriceType = PriceType.prtLimit
                Case PriceType.prtStopMarket
                    ' Stop market orders that are triggered will have working volume at limit price
                    moUpdateMessage.PriceType = PriceType.prtLimit
                    moUpdateMessage.CurrentLimitTicks = moUpdateMessage.CurrentStopTicks
                    moUpdateMessage.CurrentStopTicks = 0
                ' The limit ticks are left as they were. The type changes to prtLimit and the stop
                ' ticks are cleared.
                Case PriceType.prtStopLimit
                    ' Stop limit orders will retain original limit amount
                    moUpdateMessage.PriceType = PriceType.prtLimit
                    moUpdateMessage.CurrentStopTicks = 0
            End Select
            ' The following values must always be copied from the message to the update in
            ' ProcessOrderTrade as they can be changed by the account servers without a
            ' revision being sent by the user
            moUpdateMessage.WorkingVolume = loMsg.WorkingVolume
            ' Total fill volume comes from the message and is not summed from the appended fills,
            ' so the two can be compared but are kept independently.
            moUpdateMessage.TotalFillVolume = loMsg.TotalFillVolume
            moUpdateMessage.ExchangeSvr = loMsg.ExchangeSvr
            moUpdateMessage.AccountSvr = loMsg.AccountSvr
            moUpdateMessage.UserSvr = loMsg.UserSvr

            ' Add appends the individual fill and folds its volume into the aggregate at the same
            ' ticks. The individual fill is what the events carry.
            Dim loTrade As Trade = moTrades.Add(loMsg.Volume, loMsg.Ticks, loMsg.ResidualVolume, loMsg.Time, loMsg.ExchangeTradeID, loMsg.ExchangeTime, loMsg.ContraTrader, loMsg.ContraBroker, loMsg.TradeDate)
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderTrade raising OrderFill", "API")
            ' Status and volume fields are already updated at this point, so OrderFill handlers
            ' see the post-fill state.
            RaiseEvent OrderFill(Me, loTrade)
            ' Also notify the List object of the OrderFill event
            moList.OnOrderFill(Me, loTrade)
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::ProcessOrderTrade " & poMessage.UniqueID, "API")
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderTrade raising OrderUpdate", "API")
            RaiseEvent OrderUpdate(Me)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderTrade")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles a fill on one leg of a strategy. It refreshes the server names, appends the leg fill
    ''' and raises OrderFillLeg, then notifies the list. No timing check, status change or
    ''' OrderUpdate happens here.
    ''' </summary>
    Friend Sub ProcessOrderTradeLeg(ByVal poMessage As MsgOrderUpdateBase, ByVal poMsgPerf As MsgOrderPerformance3)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderTradeLeg")
            End If

            Dim loMsg As MsgOrderUpdateTradeLeg = CType(poMessage, MsgOrderUpdateTradeLeg)
            moUpdateMessage.ExchangeSvr = loMsg.ExchangeSvr
            moUpdateMessage.AccountSvr = loMsg.AccountSvr
            moUpdateMessage.UserSvr = loMsg.UserSvr
            Dim loLeg As TradeLeg
            ' AddLeg resolves the leg through the market's Legs by index, so the index in the
            ' message must be valid for this order's market.
            loLeg = moTrades.AddLeg(loMsg.LegIndex, loMsg.Volume, loMsg.Ticks, loMsg.Time, loMsg.ExchangeTradeID, loMsg.ExchangeTime, loMsg.ContraTrader, loMsg.ContraBroker, loMsg.ResidualVolume, loMsg.TradeDate)
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderTradeLeg raising OrderFillLeg", "API")
            RaiseEvent OrderFillLeg(Me, loLeg)
            ' Also notify the List object of the OrderFillLeg event
            moList.OnOrderFillLeg(Me, loLeg)
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::ProcessOrderTradeLeg " & poMessage.UniqueID, "API")
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderTradeLeg")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a history reply in a HistoryList and hands it to HistoryLoaded handlers. The order's
    ''' own state is not changed.
    ''' </summary>
    Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::ProcessOrderHistory")
            End If

            ' Create new history list and raise event
            Dim loHistory As New HistoryList(poMessage)
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::ProcessOrderHistory " & poMessage.UniqueID, "API")
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::ProcessOrderHistory raising HistoryLoaded", "API")
            RaiseEvent HistoryLoaded(Me, loHistory)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::ProcessOrderHistory")
            End If
        End Try
    End Sub

#Region " Submit "
    ''' <summary>
    ''' Stages a new order into the stored state without sending anything, and always returns True.
    ''' The requested size, limit, stop and max show go into the New* fields, while the Current*
    ''' fields are left for the server to fill.
    ''' </summary>
    Friend Function CreateSubmit(ByVal poMarket As Market, ByVal poAccount As Account, _
                               ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, _
                               ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, _
                               ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, _
                               ByVal piTrailTicks As Integer, ByVal piTrailRevisionInterval As Integer, ByVal piTrailRevisionChange As Integer, _
                               ByVal penActivationType As ActivationType, ByVal psActivationValue As String, _
                               ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting, _
                               ByVal pbPrimaryUser As Boolean, ByVal piMaxShow As Integer, ByVal poUser As User) As Boolean

        moUpdateMessage.MarketID = poMarket.MarketID
        moUpdateMessage.ExchangeID = poMarket.ExchangeID
        moUpdateMessage.AccountID = poAccount.AccountID
        moUpdateMessage.NewVolume = piVolume
        moUpdateMessage.NewLimitTicks = piLimitTicks
        moUpdateMessage.NewStopTicks = piStopTicks
        moUpdateMessage.BuySell = penBuySell
        moUpdateMessage.PriceType = penPriceType
        moUpdateMessage.TimeType = penTimeType
        moUpdateMessage.OpenClose = penOpenClose
        moUpdateMessage.Tag = psTag
        ' Marking the order as waiting for a submit reply makes CreateRevise and CreatePull refuse
        ' it until a server message clears the flag.
        moUpdateMessage.ResponsePending = ResponsePending.rpndSubmit
        ' Working volume starts at the full requested size, before any server reply arrives.
        moUpdateMessage.WorkingVolume = piVolume
        moUpdateMessage.TrailTicks = piTrailTicks
        moUpdateMessage.TrailRevisionInterval = piTrailRevisionInterval
        moUpdateMessage.TrailRevisionChange = piTrailRevisionChange
        moUpdateMessage.ActivationType = penActivationType
        moUpdateMessage.ActivationValue = psActivationValue
        moUpdateMessage.NewMaxShow = piMaxShow
        ' Copy the user routing values
        If poUserRouting Is Nothing Then
            moUpdateMessage.ExchangeLoginID = ""
            moUpdateMessage.ExchangeLocation = ""
        Else
            moUpdateMessage.ExchangeLoginID = poUserRouting.ExchangeLoginID
            moUpdateMessage.ExchangeLocation = poUserRouting.ExchangeLocation
        End If
        ' With no account routing, the message falls back to fixed defaults: customer CTI,
        ' derivative origin, omnibus account code, default billing and empty text fields.
        If poAccountRouting Is Nothing Then
            ' Routing not set yet, synthesized a basic routing
            moUpdateMessage.AccountNumber = ""
            moUpdateMessage.CTI = CTI.ctiCustomer
            moUpdateMessage.Origin = Origin.orgDerivative
            moUpdateMessage.AccountCode = AccountCode.accOmnibus
            moUpdateMessage.BillingFee = BillingFee.bilDefault
            moUpdateMessage.MemberAllocation = ""
            moUpdateMessage.TraderAllocation = ""
            moUpdateMessage.CustomerReference = ""
            moUpdateMessage.OmnibusAccount = ""
        Else
            moUpdateMessage.AccountNumber = poAccountRouting.AccountNumber
            moUpdateMessage.CTI = poAccountRouting.CTI
            moUpdateMessage.Origin = poAccountRouting.Origin
            moUpdateMessage.AccountCode = poAccountRouting.AccountCode
            moUpdateMessage.BillingFee = poAccountRouting.BillingFee
            moUpdateMessage.MemberAllocation = poAccountRouting.MemberAllocation
            moUpdateMessage.TraderAllocation = poAccountRouting.TraderAllocation
            moUpdateMessage.CustomerReference = poAccountRouting.CustomerReference
            moUpdateMessage.OmnibusAccount = poAccountRouting.OmnibusAccount
        End If
        ' Any activation type other than none starts the order as inactive. CreateRevise and
        ' CreatePull accept inactive orders as well as working ones.
        If penActivationType <> ActivationType.actNone Then
            moUpdateMessage.Status = OrderStatus.stsInactive
        End If
        If pbPrimaryUser Then
            moUpdateMessage.PrimaryUser = PrimaryUserType.primPrimaryUser
        Else
            moUpdateMessage.PrimaryUser = PrimaryUserType.primAlternateUser
        End If
        ' With no user given, the user ID and name are cleared rather than keeping earlier values.
        If Not poUser Is Nothing Then
            moUpdateMessage.UserID = poUser.UserID
            moUpdateMessage.UserName = poUser.Username
        Else
            moUpdateMessage.UserID = ""
            moUpdateMessage.UserName = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends the order staged by CreateSubmit, so CreateSubmit must run first. AddSubmissionOrder
    ''' copies the staged fields and starts the round-trip timer. Submit always returns True and
    ''' does not check ResponsePending.
    ''' </summary>
    Friend Function Submit() As Boolean
        ' Create the revision message
        Dim loMessage As New MsgOrderSubmission2
        loMessage.AccountID = moUpdateMessage.AccountID
        loMessage.MarketID = moUpdateMessage.MarketID
        loMessage.ExchangeID = moUpdateMessage.ExchangeID
        loMessage.Time = Now() ' Time isn't critical here
        ' Each submission gets a new link GUID. The GUID goes only into the outgoing message; the
        ' stored OrdersLinked is not set here.
        loMessage.OrdersLinked = Guid.NewGuid.ToString()
        loMessage.OrderLink = OrderLink.lnkOrdersLinkedByT4
        ' Add the order to the message
        AddSubmissionOrder(loMessage)
        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Order::Submit Submitting order: " & loMessage.ToXML(), "API")
        ' 20168209 Use MsgOrderSubmission2
        If moHost.SupportsSubmission2 Then
            moHost.SendMessage(loMessage, False)
        Else
            moHost.SendMessage(New Messages.MsgOrderSubmission(loMessage), False)
        End If
        Return True
    End Function
#End Region

#Region " Revise "
    ' No Change In Volume
    Public Function RevisePrice(ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String, _
                               ByVal piMaxShow As Integer, ByVal poUser As User) As Boolean
        ' Prices are turned into ticks through the market's ConvertPrice, and the full ReviseTicks
        ' overload does the rest.
        Return ReviseTicks(piVolume, moMarket.ConvertPrice(pdblLimitPrice), moMarket.ConvertPrice(pdblStopPrice), _
                              piTrailTicks, psActivationValue, piMaxShow, poUser)
    End Function

    ' No Change In Volume Or MaxShow
    Public Function RevisePrice(ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String, ByVal poUser As User) As Boolean
        ' Max show is passed as the current server value. CreateRevise compares that against the
        ' staged NewMaxShow, so the staged value moves back to the current one.
        Return ReviseTicks(piVolume, moMarket.ConvertPrice(pdblLimitPrice), moMarket.ConvertPrice(pdblStopPrice), _
                            piTrailTicks, psActivationValue, moUpdateMessage.CurrentMaxShow, poUser)
    End Function

    ' No Change In Volume, MaxShow, or User
    Public Function RevisePrice(ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String) As Boolean
        ' Passing no user makes CreateRevise clear the stored user ID and name if anything
        ' changes.
        Return ReviseTicks(piVolume, moMarket.ConvertPrice(pdblLimitPrice), moMarket.ConvertPrice(pdblStopPrice), _
                            piTrailTicks, psActivationValue, moUpdateMessage.CurrentMaxShow, Nothing)
    End Function

    ' No Change In Volume, MaxShow, User, or TrailTicks
    Public Function RevisePrice(ByVal piVolume As Integer, ByVal pdblLimitPrice As Double) As Boolean
        ' Stop ticks, trail ticks and activation value are taken from the stored state, so only
        ' the volume and limit price can differ.
        Return ReviseTicks(piVolume, moMarket.ConvertPrice(pdblLimitPrice), moUpdateMessage.CurrentStopTicks, _
                            moUpdateMessage.TrailTicks, moUpdateMessage.ActivationValue, _
                            moUpdateMessage.CurrentMaxShow, Nothing)
    End Function

    ' No Change In Volume
    Public Function ReviseTicks(ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String, _
                               ByVal piMaxShow As Integer, ByVal poUser As User) As Boolean
        ' CreateRevise runs outside the lock. It returns False without sending when the order is
        ' neither working nor inactive, a reply is pending, or nothing differs. Once it succeeds,
        ' the send and events run under the order lock whatever the host's locking mode.
        If CreateRevise(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, piMaxShow, poUser) Then
            EnterLock("Order::ReviseTicks")
            Try
                ' Create the revision message
                Dim loMessage As New MsgOrderRevision2
                loMessage.AccountID = moUpdateMessage.AccountID
                loMessage.MarketID = moUpdateMessage.MarketID
                loMessage.ExchangeID = moUpdateMessage.ExchangeID
                loMessage.Time = Now() ' Time isn't critical here
                ' Add the order to the message
                AddRevisionOrder(loMessage)
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Order::Revise Revising order: " & loMessage.ToXML(), "API")
                ' 20168209 Use MsgOrderSubmission2
                If moHost.SupportsSubmission2 Then
                    moHost.SendMessage(loMessage, False)
                Else
                    moHost.SendMessage(New Messages.MsgOrderRevision(loMessage), False)
                End If
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::Revise raising OrderUpdate", "API")
                ' Raised right after sending, so listeners see the pending revise and the staged
                ' New* values before the server replies.
                RaiseEvent OrderUpdate(Me)
                ' Also notify the List object of the OrderUpdate event
                moList.OnOrderUpdate(Me)
            Finally
                ExitLock("Order::ReviseTicks")
            End Try
            Return True
        End If
        Return False
    End Function

    ' No Change In Volume Or MaxShow
    Public Function ReviseTicks(ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String, ByVal poUser As User) As Boolean
        ' Keeps the current server max show and passes the given user through.
        Return ReviseTicks(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, _
                            moUpdateMessage.CurrentMaxShow, poUser)
    End Function

    ' No Change In Volume, MaxShow, or User
    Public Function ReviseTicks(ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String) As Boolean
        ' Keeps the current max show and clears the user, as the price overload with the same
        ' parameters does.
        Return ReviseTicks(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, _
                                    moUpdateMessage.CurrentMaxShow, Nothing)
    End Function

    ' No Change In Volume, MaxShow, User, or TrailTicks
    Public Function ReviseTicks(ByVal piVolume As Integer, ByVal piLimitTicks As Integer) As Boolean
        ' Only the volume and limit ticks come from the caller. Every other value is the stored
        ' one.
        Return ReviseTicks(piVolume, piLimitTicks, moUpdateMessage.CurrentStopTicks, _
                                    moUpdateMessage.TrailTicks, moUpdateMessage.ActivationValue, _
                                    moUpdateMessage.CurrentMaxShow, Nothing)
    End Function

    ''' <summary>
    ''' Stages a revision by comparing each argument with the stored New* values and copying those
    ''' that differ. For example, on a working order with nothing pending, a NewVolume of 5 and a
    ''' NewLimitTicks of 100, the call (5, 102, ...) changes only the limit, returns True and sets
    ''' the pending flag to revise. Identical arguments return False and change nothing.
    ''' </summary>
    Friend Function CreateRevise(ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, _
                               ByVal piTrailTicks As Integer, ByVal psActivationValue As String, _
                               ByVal piMaxShow As Integer, ByVal poUser As User) As Boolean
        Dim lblnRevised As Boolean = False
        ' Only allow revision if this order is in the working state
        If IsWorking OrElse moUpdateMessage.Status = OrderStatus.stsInactive Then
            ' Check for any pending response
            If Me.ResponsePending = ResponsePending.rpndNone Then
                ' Check if the revision includes changes in volume and/or ticks
                If moUpdateMessage.NewVolume <> piVolume Then
                    moUpdateMessage.NewVolume = piVolume
                    lblnRevised = True
                End If
                If moUpdateMessage.NewLimitTicks <> piLimitTicks Then
                    moUpdateMessage.NewLimitTicks = piLimitTicks
                    lblnRevised = True
                End If
                If moUpdateMessage.NewStopTicks <> piStopTicks Then
                    moUpdateMessage.NewStopTicks = piStopTicks
                    lblnRevised = True
                End If
                ' Trail ticks of zero or less mean "leave as is", so a revision cannot set the
                ' trail to zero.
                If piTrailTicks > 0 AndAlso moUpdateMessage.TrailTicks <> piTrailTicks Then
                    moUpdateMessage.TrailTicks = piTrailTicks
                    lblnRevised = True
                End If
                ' An empty activation value likewise means "leave as is".
                If psActivationValue <> "" AndAlso moUpdateMessage.ActivationValue <> psActivationValue Then
                    moUpdateMessage.ActivationValue = psActivationValue
                    lblnRevised = True
                End If
                ' Max show has no such exemption, so zero is applied like any other value.
                If moUpdateMessage.NewMaxShow <> piMaxShow Then
                    moUpdateMessage.NewMaxShow = piMaxShow
                    lblnRevised = True
                End If
                ' The requesting user is recorded only when something actually changed, so a no-op
                ' revise leaves the user fields alone.
                If lblnRevised Then
                    If Not poUser Is Nothing Then
                        moUpdateMessage.UserID = poUser.UserID
                        moUpdateMessage.UserName = poUser.Username
                    Else
                        moUpdateMessage.UserID = ""
                        moUpdateMessage.UserName = ""
                    End If
                    moUpdateMessage.ResponsePending = ResponsePending.rpndRevise
                Else
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::CreateRevise No changes made to order: " & moUpdateMessage.UniqueID, "API")
                End If
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::CreateRevise Still waiting for response [" & ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "API")

            End If
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::CreateRevise Order not working: " & moUpdateMessage.UniqueID, "API")
        End If
        Return lblnRevised
    End Function

#End Region
#Region " Pull "
    ''' <summary>
    ''' Pulls with no requesting user, which clears the stored user fields.
    ''' </summary>
    Public Function Pull() As Boolean
        Return Pull(Nothing)
    End Function

    Public Function Pull(ByVal poUser As User) As Boolean
        ' Sends only when CreatePull accepts the request. Unlike ReviseTicks, no order lock is
        ' taken around the send and events.
        If CreatePull(poUser) Then
            ' Create the revision message
            Dim loMessage As New MsgOrderPull2
            loMessage.AccountID = moUpdateMessage.AccountID
            loMessage.MarketID = moUpdateMessage.MarketID
            loMessage.ExchangeID = moUpdateMessage.ExchangeID
            loMessage.Time = Now() ' Time isn't critical here
            ' Add the order to the message
            AddPullOrder(loMessage)
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Order::Pull Pulling order: " & loMessage.ToXML(), "API")
            ' 20168209 Use MsgOrderSubmission2
            If moHost.SupportsSubmission2 Then
                moHost.SendMessage(loMessage, False)
            Else
                moHost.SendMessage(New Messages.MsgOrderPull(loMessage), False)
            End If
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::Pull raising OrderUpdate", "API")
            RaiseEvent OrderUpdate(Me)
            ' Also notify the List object of the OrderUpdate event
            moList.OnOrderUpdate(Me)
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Stages a pull by setting NewVolume to 0 under the same gate as a revise: the order must be
    ''' working or inactive with nothing pending. Returns True when staged.
    ''' </summary>
    Friend Function CreatePull(ByVal poUser As User) As Boolean
        Dim lblnPulled As Boolean = False
        ' Only allow pull if this order is in the working state
        If IsWorking OrElse moUpdateMessage.Status = OrderStatus.stsInactive Then
            ' Check for any pending response
            If Me.ResponsePending = ResponsePending.rpndNone Then
                ' A staged volume of zero is what marks the request as a pull. A failed pull
                ' restores it from CurrentVolume.
                moUpdateMessage.NewVolume = 0
                ' Assign requesting user 
                If Not poUser Is Nothing Then
                    moUpdateMessage.UserID = poUser.UserID
                    moUpdateMessage.UserName = poUser.Username
                Else
                    moUpdateMessage.UserID = ""
                    moUpdateMessage.UserName = ""
                End If
                lblnPulled = True
                ' After this, further revise or pull calls are refused until a server message
                ' clears the pending flag.
                moUpdateMessage.ResponsePending = ResponsePending.rpndPull
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::CreatePull Still waiting for response [" & ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "API")
            End If
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Order::CreatePull Order not working: " & moUpdateMessage.UniqueID, "API")
        End If
        Return lblnPulled
    End Function
#End Region

#Region " Status "
  ''' <summary>
  ''' Requests status with no requesting user, which clears the stored user fields.
  ''' </summary>
  Public Function StatusRequest() As Boolean
    Return StatusRequest(Nothing)
  End Function

  Public Function StatusRequest(ByVal poUser As User) As Boolean
      ' CreateStatusRequest always succeeds, so a request is always sent, even while another reply
      ' is pending. That earlier pending kind is overwritten with rpndStatus.
      If CreateStatusRequest(poUser) Then
          ' Create the statusrequest message
          Dim loMessage As New MsgOrderStatusRequest
          loMessage.AccountID = moUpdateMessage.AccountID
          loMessage.MarketID = moUpdateMessage.MarketID
          loMessage.ExchangeID = moUpdateMessage.ExchangeID
          loMessage.Time = Now() ' Time isn't critical here
          ' Add the order to the message
          AddStatusRequestOrder(loMessage)
          If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Order::RequestOrderStatus order: " & loMessage.ToXML(), "API")
          ' Status requests go out in a single message format, with no fallback for hosts lacking
          ' newer message support.
          moHost.SendMessage(loMessage, False)
          If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::RequestOrderStatus raising OrderUpdate", "API")
          RaiseEvent OrderUpdate(Me)
          ' Also notify the List object of the OrderUpdate event
          moList.OnOrderUpdate(Me)
          Return True
      End If
      Return False
  End Function

  ''' <summary>
  ''' Marks a status reply as pending and records the requesting user, or clears the user fields
  ''' when none is given. It always returns True.
  ''' </summary>
  Friend Function CreateStatusRequest(ByVal poUser As User) As Boolean
      moUpdateMessage.ResponsePending = ResponsePending.rpndStatus
      ' Assign requesting user 
      If Not poUser Is Nothing Then
          moUpdateMessage.UserID = poUser.UserID
          moUpdateMessage.UserName = poUser.Username
      Else
          moUpdateMessage.UserID = ""
          moUpdateMessage.UserName = ""
      End If
      Return True
  End Function
#End Region
#Region " Others "
    ''' <summary>
    ''' Sends a tag change only when the tag differs and the host grants the "Trading" role;
    ''' otherwise it traces an error. The stored Tag is not changed here but later, when a status or
    ''' full update carries it back.
    ''' </summary>
    Public Sub UpdateTag(ByVal psTag As String)
        If psTag <> moUpdateMessage.Tag Then
            If moHost.IsInRole("Trading") Then
                Dim loMsg As New MsgOrderTag
                loMsg.UniqueID = moUpdateMessage.UniqueID
                loMsg.AccountID = moUpdateMessage.AccountID
                loMsg.MarketID = moUpdateMessage.MarketID
                loMsg.ExchangeID = moUpdateMessage.ExchangeID
                loMsg.Tag = psTag
                moHost.SendMessage(loMsg, False)
            Else
                If goSwitchTrace.TraceError Then Trace.WriteLine("Order::UpdateTag No permission for trading", "Error")
            End If
        End If
    End Sub
#End Region
#Region " Messages "
    ''' <summary>
    ''' Adds this order to a submission message from the staged New* values and stored settings, and
    ''' sets account and user routing at the message level. If several orders are added to one
    ''' message, the last one's routing wins. It also starts the round-trip timer.
    ''' </summary>
    Friend Function AddSubmissionOrder(ByVal poMessage As Messages.MsgOrderSubmission2, Optional ByVal penActivation As ActivationType = CType(-1, ActivationType)) As Messages.MsgOrderSubmission2.Order
        Dim loOrder As Messages.MsgOrderSubmission2.Order
        loOrder = poMessage.Add()
        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag
        loOrder.BuySell = moUpdateMessage.BuySell
        loOrder.LimitTicks = moUpdateMessage.NewLimitTicks
        loOrder.PriceType = moUpdateMessage.PriceType
        loOrder.StopTicks = moUpdateMessage.NewStopTicks
        loOrder.TimeType = moUpdateMessage.TimeType
        loOrder.Volume = moUpdateMessage.NewVolume
        loOrder.OpenClose = moUpdateMessage.OpenClose
        loOrder.TrailTicks = moUpdateMessage.TrailTicks
        loOrder.TrailRevisionInterval = moUpdateMessage.TrailRevisionInterval
        loOrder.TrailRevisionChange = moUpdateMessage.TrailRevisionChange
        ' -1 means the caller gave no activation override. When an override is given, the stored
        ' activation type is also replaced, not only the outgoing one.
        If penActivation <> -1 Then moUpdateMessage.ActivationType = penActivation
        loOrder.ActivationType = moUpdateMessage.ActivationType
        loOrder.ActivationValue = moUpdateMessage.ActivationValue
        loOrder.MaxShow = moUpdateMessage.NewMaxShow

        poMessage.AccountNumber = moUpdateMessage.AccountNumber
        poMessage.CTI = moUpdateMessage.CTI
        poMessage.Origin = moUpdateMessage.Origin
        poMessage.AccountCode = moUpdateMessage.AccountCode
        poMessage.BillingFee = moUpdateMessage.BillingFee
        poMessage.MemberAllocation = moUpdateMessage.MemberAllocation
        poMessage.TraderAllocation = moUpdateMessage.TraderAllocation
        poMessage.CustomerReference = moUpdateMessage.CustomerReference
        poMessage.OmnibusAccount = moUpdateMessage.OmnibusAccount

        poMessage.ExchangeLoginID = moUpdateMessage.ExchangeLoginID
        poMessage.ExchangeLocation = moUpdateMessage.ExchangeLocation
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName

        ' Timing starts when the message is built, just before it is sent, and stops when
        ' CheckPerformance sees the pending flag cleared.
        moPerformanceTimer = New PerformanceTimer(True)

        Return loOrder
    End Function

    ''' <summary>
    ''' Adds this order to a revision message. RevisionType is built by OR-ing flags for each staged
    ''' value that differs from the current one. For example, a changed volume and limit give 1 Or 2
    ''' = 3, while a stop change ORs in 3.
    ''' </summary>
    Friend Function AddRevisionOrder(ByVal poMessage As Messages.MsgOrderRevision2) As Messages.MsgOrderRevision2.Order
        Dim loOrder As Messages.MsgOrderRevision2.Order
        loOrder = poMessage.Add()
        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag
        loOrder.LimitTicks = moUpdateMessage.NewLimitTicks
        loOrder.StopTicks = moUpdateMessage.NewStopTicks
        loOrder.Volume = moUpdateMessage.NewVolume
        loOrder.TrailTicks = moUpdateMessage.TrailTicks
        loOrder.TrailRevisionInterval = moUpdateMessage.TrailRevisionInterval
        loOrder.TrailRevisionChange = moUpdateMessage.TrailRevisionChange
        loOrder.MaxShow = moUpdateMessage.NewMaxShow

        loOrder.RevisionType = 0
        If moUpdateMessage.NewVolume <> moUpdateMessage.CurrentVolume Then
            loOrder.RevisionType = loOrder.RevisionType Or 1
        End If
        If moUpdateMessage.NewLimitTicks <> moUpdateMessage.CurrentLimitTicks Then
            loOrder.RevisionType = loOrder.RevisionType Or 2
        End If
        If moUpdateMessage.NewStopTicks <> moUpdateMessage.CurrentStopTicks Then
            loOrder.RevisionType = loOrder.RevisionType Or 3
        End If

        loOrder.ActivationValue = moUpdateMessage.ActivationValue

        ' Revision, pull and status messages send an empty exchange login and location rather than
        ' the stored routing values.
        poMessage.ExchangeLoginID = ""
        poMessage.ExchangeLocation = ""
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName
        Return loOrder
    End Function

    ''' <summary>
    ''' Adds only the identifiers and tag for a pull. The zero volume staged by CreatePull is not
    ''' copied into the message.
    ''' </summary>
    Friend Function AddPullOrder(ByVal poMessage As Messages.MsgOrderPull2) As Messages.MsgOrderPull2.Order
        Dim loOrder As Messages.MsgOrderPull2.Order
        loOrder = poMessage.Add()
        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag

        poMessage.ExchangeLoginID = ""
        poMessage.ExchangeLocation = ""
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName
        Return loOrder
    End Function

    ''' <summary>
    ''' Same shape as the pull helper: identifiers, tag, primary user flag and requesting user.
    ''' </summary>
    Friend Function AddStatusRequestOrder(ByVal poMessage As Messages.MsgOrderStatusRequest) As Messages.MsgOrderStatusRequest.Order
        Dim loOrder As Messages.MsgOrderStatusRequest.Order
        loOrder = poMessage.Add()
        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag

        poMessage.ExchangeLoginID = ""
        poMessage.ExchangeLocation = ""
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName
        Return loOrder
    End Function
#End Region
#Region " Logged Off "
    ''' <summary>
    ''' On logoff, an order that is working or inactive keeps its status but gets the detail "Status
    ''' Unknown", and the function raises OrderUpdate and returns True. For any other status, the
    ''' function reaches its end and returns the default False.
    ''' </summary>
    Friend Function Logoff() As Boolean
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Order::Logoff")
            End If

            Select Case moUpdateMessage.Status
                Case OrderStatus.stsWorking, OrderStatus.stsInactive
                    moUpdateMessage.StatusDetail = "Status Unknown"
                    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::Logoff raising OrderUpdate", "API")
                    RaiseEvent OrderUpdate(Me)
                    Return True
            End Select
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Order::Logoff")
            End If
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Four round-trip durations in milliseconds: API, user handler, account handler and exchange
    ''' handler. They count as complete only when all four are non-zero.
    ''' </summary>
    Public Class Speed
        Private mbComplete As Boolean = False
        Private miAPI As Integer = 0
        Private miUserHandler As Integer = 0
        Private miAccountHandler As Integer = 0
        Private miExchangeHandler As Integer = 0

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the server-reported durations and returns True only if at least one changed and
        ''' all four are now non-zero. Otherwise execution reaches the end and the default False is
        ''' returned. For example, if API is already 40 and the message brings 40, 5, 7 and 3, the
        ''' result is True.
        ''' </summary>
        Friend Function Update(ByVal poMessage As MsgOrderPerformance3, ByVal poUpdate As Messages.MsgOrderPerformance3.Order) As Boolean
            Dim lblnChanged As Boolean = False
            If miAPI <> poUpdate.APIDuration Then
                miAPI = poUpdate.APIDuration
                lblnChanged = True
            End If
            If miUserHandler <> poUpdate.UHDuration Then
                miUserHandler = poUpdate.UHDuration
                lblnChanged = True
            End If
            If miAccountHandler <> poUpdate.AHDuration Then
                miAccountHandler = poUpdate.AHDuration
                lblnChanged = True
            End If
            If miExchangeHandler <> poUpdate.EHDuration Then
                miExchangeHandler = poUpdate.EHDuration
                lblnChanged = True
            End If

            ' Zero is treated as "not yet reported", so a genuine zero duration would leave the
            ' figures incomplete.
            mbComplete = miAPI <> 0 AndAlso miUserHandler <> 0 AndAlso miAccountHandler <> 0 AndAlso miExchangeHandler <> 0
            If lblnChanged AndAlso Complete Then
                Return True
            End If
        End Function

        ''' <summary>
        ''' Sets only the locally timed API duration and recomputes completeness, without reporting
        ''' whether anything changed.
        ''' </summary>
        Friend Sub Update(ByVal piAPIDuration As Integer)
            miAPI = piAPIDuration
            mbComplete = miAPI <> 0 AndAlso miUserHandler <> 0 AndAlso miAccountHandler <> 0 AndAlso miExchangeHandler <> 0
        End Sub

        Public ReadOnly Property APIRoundTrip() As Integer
            Get
                Return miAPI
            End Get
        End Property

        Public ReadOnly Property UserHandlerRoundTrip() As Integer
            Get
                Return miUserHandler
            End Get
        End Property

        Public ReadOnly Property AccountHandlerRoundTrip() As Integer
            Get
                Return miAccountHandler
            End Get
        End Property

        Public ReadOnly Property ExchangeHandlerRoundTrip() As Integer
            Get
                Return miExchangeHandler
            End Get
        End Property

        Public ReadOnly Property Complete() As Boolean
            Get
                Return mbComplete
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One fill, or an aggregate of fills at one price. Volume is the only field that can change
    ''' after construction, and only through AggregateVolume.
    ''' </summary>
    Public Class Trade
        Public ReadOnly TradeID As String
        Private moMarket As Market
        Private miVolume As Integer
        Public ReadOnly Ticks As Integer
        Public ReadOnly ResidualVolume As Integer
        Public ReadOnly Time As Date
        Public ReadOnly ExchangeTradeID As String
        Public ReadOnly ExchangeTime As Date
        Public ReadOnly ContraTrader As String
        Public ReadOnly ContraBroker As String
        Public ReadOnly TradeDate As Date

        Friend Sub New(ByVal psTradeID As String, ByVal poMarket As Market, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal piResidualVolume As Integer, ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, ByVal psContraBroker As String, ByVal pdTradeDate As Date)
            TradeID = psTradeID
            moMarket = poMarket
            miVolume = piVolume
            Ticks = piTicks
            ResidualVolume = piResidualVolume
            Time = pdTime
            ExchangeTradeID = psExchangeTradeID
            ExchangeTime = pdExchangeTime
            ContraTrader = psContraTrader
            ContraBroker = psContraBroker
            TradeDate = pdTradeDate
        End Sub

        Public ReadOnly Property Volume() As Integer
            Get
                Return miVolume
            End Get
        End Property

        ''' <summary>
        ''' Used only on aggregate entries to add a later fill's volume at the same ticks.
        ''' </summary>
        Friend Sub AggregateVolume(ByVal piVolume As Integer)
            miVolume = miVolume + piVolume
        End Sub

        ''' <summary>
        ''' Formats as volume@price, with the price shown through the market's tick display
        ''' conversion.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}@{1}", miVolume, moMarket.ConvertTicksDisplay(Ticks))
        End Function

        ''' <summary>
        ''' For example, BuildTradeID("X", 2) gives "X_2_T" for the third fill of order X.
        ''' </summary>
        Friend Shared Function BuildTradeID(ByVal psUniqueID As String, ByVal piIndex As Integer) As String
            Return String.Format("{0}_{1}_T", psUniqueID, piIndex)
        End Function
    End Class

    ''' <summary>
    ''' One fill on one leg of a strategy market. RTS is passed to the tick display conversion and
    ''' is set by AddLeg when the market's strategy type is spread.
    ''' </summary>
    Public Class TradeLeg
        Public ReadOnly TradeID As String
        Public ReadOnly Leg As Market.LegItem
        Public ReadOnly LegIndex As Integer
        Public ReadOnly RTS As Boolean
        Public ReadOnly Volume As Integer
        Public ReadOnly ResidualVolume As Integer
        Public ReadOnly Ticks As Integer
        Public ReadOnly Time As Date
        Public ReadOnly ExchangeTradeID As String
        Public ReadOnly ExchangeTime As Date
        Public ReadOnly ContraTrader As String
        Public ReadOnly ContraBroker As String
        Public ReadOnly TradeDate As Date

        Friend Sub New(ByVal psTradeID As String, ByVal poLeg As Market.LegItem, ByVal piLegIndex As Integer, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal pbRTS As Boolean, ByVal psContraTrader As String, ByVal psContraBroker As String, ByVal piResidualVolume As Integer, ByVal pdTradeDate As Date)
            TradeID = psTradeID
            Leg = poLeg
            LegIndex = piLegIndex
            Volume = piVolume
            Ticks = piTicks
            Time = pdTime
            ExchangeTradeID = psExchangeTradeID
            ExchangeTime = pdExchangeTime
            RTS = pbRTS
            ContraTrader = psContraTrader
            ContraBroker = psContraBroker
            ResidualVolume = piResidualVolume
            TradeDate = pdTradeDate
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}@{1}", Volume, Leg.Market.ConvertTicksDisplay(Ticks, RTS))
        End Function

        ''' <summary>
        ''' Same pattern as for fills but with a "_TL" suffix, so fill and leg-fill IDs never
        ''' collide within one order.
        ''' </summary>
        Friend Shared Function BuildTradeID(ByVal psUniqueID As String, ByVal piIndex As Integer) As String
            Return String.Format("{0}_{1}_TL", psUniqueID, piIndex)
        End Function
    End Class

    ''' <summary>
    ''' Holds an order's individual fills, their per-price aggregates and the leg fills. It is
    ''' rebuilt whole on each full order update.
    ''' </summary>
    Public Class TradeData
        Private ReadOnly moOrder As Order
        Private moTrades As TradeList
        Private moAggs As AggregateTradeList
        Private moTradeLegs As TradeLegList
        Private moMarket As Market

        Friend Sub New(ByVal poOrder As Order)
            moOrder = poOrder
            moMarket = poOrder.Market
            moTrades = New TradeList(moMarket)
            moAggs = New AggregateTradeList(moMarket)
            moTradeLegs = New TradeLegList(moMarket)
        End Sub

        Public ReadOnly Property Trades() As TradeList
            Get
                Return moTrades
            End Get
        End Property

        Public ReadOnly Property Aggregates() As AggregateTradeList
            Get
                Return moAggs
            End Get
        End Property

        Public ReadOnly Property TradeLegs() As TradeLegList
            Get
                Return moTradeLegs
            End Get
        End Property

        Friend Function Add(ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal piResidualVolume As Integer, ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, ByVal psContraBroker As String, ByVal pdTradeDate As Date) As Trade
            Dim loAgg As Trade
            Dim loTrade As Trade
            Dim lsTradeID As String

            ' The index is the count before adding, so IDs run 0, 1, 2 and so on in arrival order.
            lsTradeID = Trade.BuildTradeID(moOrder.UniqueID, moTrades.Count)
            loTrade = New Trade(lsTradeID, moMarket, piVolume, piTicks, piResidualVolume, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, pdTradeDate)
            moTrades.Add(loTrade)
            ' Aggregates are keyed by the tick value as a string. The first fill at a price is
            ' copied into a separate Trade with an empty ID, so adding volume later never alters
            ' the individual fill. For example, fills of 2@100, 3@101 and 1@100 give aggregates of
            ' 3 at 100 and 3 at 101.
            loAgg = moAggs.Item(CStr(loTrade.Ticks))
            If loAgg Is Nothing Then
                loAgg = New Trade("", moMarket, loTrade.Volume, loTrade.Ticks, loTrade.ResidualVolume, loTrade.Time, loTrade.ExchangeTradeID, loTrade.ExchangeTime, loTrade.ContraTrader, loTrade.ContraBroker, pdTradeDate)
                moAggs.Add(loAgg, CStr(loTrade.Ticks))
            Else
                loAgg.AggregateVolume(loTrade.Volume)
            End If
            Return loTrade
        End Function

        ''' <summary>
        ''' Resolves the leg item by index from the order's market and appends a leg fill whose ID
        ''' is numbered by the current leg-fill count.
        ''' </summary>
        Friend Function AddLeg(ByVal piLegIndex As Integer, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, ByVal psContraBroker As String, ByVal piResidualVolume As Integer, ByVal pdTradeDate As Date) As TradeLeg
            Dim loLeg As Market.LegItem
            Dim loTradeLeg As TradeLeg
            Dim lsTradeID As String
            loLeg = moMarket.Legs(piLegIndex)
            lsTradeID = TradeLeg.BuildTradeID(moOrder.UniqueID, moTradeLegs.Count)
            loTradeLeg = New TradeLeg(lsTradeID, loLeg, piLegIndex, piVolume, piTicks, pdTime, psExchangeTradeID, pdExchangeTime, moMarket.StrategyType = StrategyType.stgSpread, psContraTrader, psContraBroker, piResidualVolume, pdTradeDate)
            moTradeLegs.Add(loTradeLeg)
            Return loTradeLeg
        End Function

        ''' <summary>
        ''' Volume-weighted average fill price in ticks. For example, 2@100 and 3@105 give
        ''' (200+315)/5 = 103. With no fills the sum is 0 and the divisor is clamped to 1, so the
        ''' result is 0.
        ''' </summary>
        Public Function AverageFillTicks() As Double
            Dim loTrade As Trade
            Dim lintVolume As Double = 0
            Dim lintTotalVolume As Integer = 0

            For Each loTrade In moTrades
                lintVolume += loTrade.Ticks * loTrade.Volume
                lintTotalVolume += loTrade.Volume
            Next loTrade

            Return lintVolume / Math.Max(lintTotalVolume, 1)
        End Function

        ''' <summary>
        ''' List of individual fills in arrival order. Add and ToString lock the list's SyncRoot;
        ''' the indexer, Count and enumerator do not.
        ''' </summary>
        Public Class TradeList
            Private moCol As ArrayList = New ArrayList
            Private moMarket As Market

            Friend Sub New(ByVal poMarket As Market)
                moMarket = poMarket
            End Sub

            Friend Overloads Sub Add(ByVal poTrade As Trade)
                SyncLock moCol.SyncRoot
                    moCol.Add(poTrade)
                End SyncLock
            End Sub

            Default Public ReadOnly Property Item(
                            ByVal index As Integer) As Trade
                Get
                    Return CType(moCol(index), Trade)
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return moCol.Count
                End Get
            End Property

            Public Function GetEnumerator() As _
                    System.Collections.IEnumerator
                Return moCol.GetEnumerator
            End Function

            ''' <summary>
            ''' Joins each fill's volume@price text with ", ". With no fills it returns an empty
            ''' string.
            ''' </summary>
            Public Overloads Function ToString() As String
                Dim lsTrades As String = ""
                SyncLock moCol.SyncRoot
                    For Each loTrade As Trade In moCol
                        If lsTrades <> "" Then lsTrades += ", "
                        lsTrades += loTrade.ToString
                    Next loTrade
                End SyncLock
                Return lsTrades
            End Function
        End Class

        ' Sorted collection of trades
        Public Class AggregateTradeList
            ''' <summary>
            ''' Maps tick strings to aggregate trades. Enumeration follows Hashtable order, not
            ''' price order.
            ''' </summary>
            Private moHash As Hashtable = New Hashtable
            Private moMarket As Market

            Friend Sub New(ByVal poMarket As Market)
                moMarket = poMarket
            End Sub

            ''' <summary>
            ''' Hashtable.Add throws on a duplicate key. TradeData.Add checks Item first, so each
            ''' price level is added once.
            ''' </summary>
            Friend Overloads Sub Add(ByVal poTrade As Trade, ByVal psKey As String)
                SyncLock moHash.SyncRoot
                    moHash.Add(psKey, poTrade)
                End SyncLock
            End Sub

            Default Public ReadOnly Property Item(
                            ByVal key As String) As Trade
                Get
                    ' A missing key gives Nothing from the Hashtable indexer, which is how
                    ' TradeData.Add detects a new price level.
                    Return CType(moHash(key), Trade)
                End Get
            End Property

            Public Function Contains(ByVal key As String) As Boolean
                Return moHash.Contains(key)
            End Function

            Public ReadOnly Property Count() As Integer
                Get
                    Return moHash.Count
                End Get
            End Property

            Public Function GetEnumerator() As _
                    System.Collections.IEnumerator
                Return moHash.Values.GetEnumerator
            End Function

            Public Overloads Function ToString() As String
                Dim lsTrades As String = ""
                SyncLock moHash.SyncRoot
                    For Each loTrade As Trade In moHash.Values
                        If lsTrades <> "" Then lsTrades += ", "
                        lsTrades += loTrade.ToString
                    Next loTrade
                End SyncLock
                Return lsTrades
            End Function
        End Class

        ''' <summary>
        ''' Leg fills in arrival order. Unlike the fill list, nothing here takes a lock.
        ''' </summary>
        Public Class TradeLegList
            Private moCol As ArrayList = New ArrayList
            Private moMarket As Market

            Friend Sub New(ByVal poMarket As Market)
                moMarket = poMarket
            End Sub

            Friend Overloads Sub Add(ByVal poTradeLeg As TradeLeg)
                moCol.Add(poTradeLeg)
            End Sub

            Default Public ReadOnly Property Item(ByVal index As Integer) As TradeLeg
                Get
                    Return CType(moCol(index), TradeLeg)
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return moCol.Count
                End Get
            End Property

            Public Function GetEnumerator() As _
                    System.Collections.IEnumerator
                Return moCol.GetEnumerator
            End Function

        End Class
    End Class

#Region " History Classes "
    ''' <summary>
    ''' Read-only view of one history entry. Every property reads straight through to the wrapped
    ''' message item.
    ''' </summary>
    Public Class History
        Private moHistory As Messages.MsgOrderHistoryItem2

        Friend Sub New(ByVal poHistory As Messages.MsgOrderHistoryItem2)
            moHistory = poHistory
        End Sub

        Public ReadOnly Property ExchangeOrderID() As String
            Get
                Return moHistory.ExchangeOrderID
            End Get
        End Property

        Public ReadOnly Property Time() As Date
            Get
                Return moHistory.Time
            End Get
        End Property

        Public ReadOnly Property TradeDate() As Date
            Get
                Return moHistory.TradeDate
            End Get
        End Property

        Public ReadOnly Property UserID() As String
            Get
                Return moHistory.UserID
            End Get
        End Property

        Public ReadOnly Property Username() As String
            Get
                Return moHistory.Username
            End Get
        End Property

        Public ReadOnly Property UserAddress() As String
            Get
                Return moHistory.UserAddress
            End Get
        End Property

        Public ReadOnly Property TimeType() As TimeType
            Get
                Return moHistory.TimeType
            End Get
        End Property

        Public ReadOnly Property PriceType() As PriceType
            Get
                Return moHistory.PriceType
            End Get
        End Property

        Public ReadOnly Property CurrentVolume() As Integer
            Get
                Return moHistory.CurrentVolume
            End Get
        End Property

        Public ReadOnly Property CurrentLimitTicks() As Integer
            Get
                Return moHistory.CurrentLimitTicks
            End Get
        End Property

        Public ReadOnly Property CurrentStopTicks() As Integer
            Get
                Return moHistory.CurrentStopTicks
            End Get
        End Property

        Public ReadOnly Property NewVolume() As Integer
            Get
                Return moHistory.NewVolume
            End Get
        End Property

        Public ReadOnly Property NewLimitTicks() As Integer
            Get
                Return moHistory.NewLimitTicks
            End Get
        End Property

        Public ReadOnly Property NewStopTicks() As Integer
            Get
                Return moHistory.NewStopTicks
            End Get
        End Property

        Public ReadOnly Property ResponsePending() As ResponsePending
            Get
                Return moHistory.ResponsePending
            End Get
        End Property

        Public ReadOnly Property Status() As OrderStatus
            Get
                Return moHistory.Status
            End Get
        End Property

        Public ReadOnly Property StatusDetail() As String
            Get
                Return moHistory.StatusDetail
            End Get
        End Property

        Public ReadOnly Property Tag() As String
            Get
                Return moHistory.Tag
            End Get
        End Property

        Public ReadOnly Property TotalFillVolume() As Integer
            Get
                Return moHistory.TotalFillVolume
            End Get
        End Property

        ''' <summary>
        ''' Reports working volume only while the entry's status is waiting or working. For example,
        ''' a cancelled entry with 4 lots left reports 0.
        ''' </summary>
        Public ReadOnly Property WorkingVolume() As Integer
            Get
                Select Case moHistory.Status
                    Case OrderStatus.stsWaiting, OrderStatus.stsWorking
                        Return moHistory.WorkingVolume
                    Case Else
                        Return 0
                End Select
            End Get
        End Property

        Public ReadOnly Property ExchangeTime() As Date
            Get
                Return moHistory.ExchangeTime
            End Get
        End Property

        Public ReadOnly Property Change() As OrderChange
            Get
                Return moHistory.Change
            End Get
        End Property

        Public ReadOnly Property ExchangeID() As String
            Get
                Return moHistory.ExchangeID
            End Get
        End Property

        Public ReadOnly Property ExchangeLoginID() As String
            Get
                Return moHistory.ExchangeLoginID
            End Get
        End Property

        Public ReadOnly Property ExecutingLoginID() As String
            Get
                Return moHistory.ExecutingLoginID
            End Get
        End Property

        Public ReadOnly Property SequenceOrder() As Integer
            Get
                Return moHistory.SequenceOrder
            End Get
        End Property

        Public ReadOnly Property SessionID() As String
            Get
                Return moHistory.SessionID
            End Get
        End Property

        Public ReadOnly Property AppID() As String
            Get
                Return moHistory.AppID
            End Get
        End Property

        Public ReadOnly Property AppName() As String
            Get
                Return moHistory.AppName
            End Get
        End Property

        Public ReadOnly Property ExchangeSvr() As String
            Get
                Return moHistory.ExchangeSvr
            End Get
        End Property

        Public ReadOnly Property AccountSvr() As String
            Get
                Return moHistory.AccountSvr
            End Get
        End Property

        Public ReadOnly Property UserSvr() As String
            Get
                Return moHistory.UserSvr
            End Get
        End Property

        Public ReadOnly Property ActivationType() As T4.ActivationType
            Get
                Return moHistory.ActivationType
            End Get
        End Property

        Public ReadOnly Property ActivationValue() As String
            Get
                Return moHistory.ActivationValue
            End Get
        End Property

        Public ReadOnly Property TrailTicks() As Integer
            Get
                Return moHistory.TrailTicks
            End Get
        End Property

        Public ReadOnly Property CurrentMaxShow() As Integer
            Get
                Return moHistory.CurrentMaxShow
            End Get
        End Property

        Public ReadOnly Property NewMaxShow() As Integer
            Get
                Return moHistory.NewMaxShow
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Snapshot of the history reply, built once in message index order and never modified
    ''' afterwards.
    ''' </summary>
    Public Class HistoryList
        Private moCol As ArrayList = New ArrayList

        Friend Sub New(ByVal poMessage As Messages.MsgOrderHistory2)
            Dim llngIndex As Integer
            Dim loItem As Messages.MsgOrderHistoryItem2
            With poMessage
                For llngIndex = 0 To .Count - 1
                    ' Each item is cast to the history item type, so the message must hold only
                    ' those items.
                    loItem = CType(poMessage(llngIndex), MsgOrderHistoryItem2)
                    moCol.Add(New History(loItem))
                Next llngIndex
            End With
        End Sub

        Default Public ReadOnly Property Item(
                        ByVal index As Integer) As History
            Get
                Return CType(moCol(index), History)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        Public Function GetEnumerator() As _
                System.Collections.IEnumerator
            Return moCol.GetEnumerator
        End Function

    End Class
#End Region


#Region " Common Properties "
    ''' <summary>
    ''' Only the working status counts here. Revise and pull also accept inactive orders by checking
    ''' the status separately.
    ''' </summary>
    Public ReadOnly Property IsWorking() As Boolean
        Get
            Return (moUpdateMessage.Status = OrderStatus.stsWorking)
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            Return moUpdateMessage.UniqueID
        End Get
    End Property

    Public ReadOnly Property ExchangeOrderID() As String
        Get
            Return moUpdateMessage.ExchangeOrderID
        End Get
    End Property

    Public ReadOnly Property SubmitTime() As Date
        Get
            Return moUpdateMessage.SubmitTime
        End Get
    End Property

    Public ReadOnly Property Time() As Date
        Get
            Return moUpdateMessage.Time
        End Get
    End Property

    Public ReadOnly Property TradeDate() As Date
        Get
            Return moUpdateMessage.TradeDate
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            Return moUpdateMessage.UserID
        End Get
    End Property

    Public ReadOnly Property Username() As String
        Get
            Return moUpdateMessage.UserName
        End Get
    End Property

    Public ReadOnly Property RoutingUserID() As String
        Get
            Return moUpdateMessage.RoutingUserID
        End Get
    End Property

    Public ReadOnly Property RoutingUsername() As String
        Get
            Return moUpdateMessage.RoutingUserName
        End Get
    End Property

    Public ReadOnly Property UserAddress() As String
        Get
            Return moUpdateMessage.UserAddress
        End Get
    End Property

    Public ReadOnly Property MarketID() As String
        Get
            Return moUpdateMessage.MarketID
        End Get
    End Property

    Public ReadOnly Property AccountID() As String
        Get
            Return moUpdateMessage.AccountID
        End Get
    End Property

    Public ReadOnly Property BuySell() As BuySell
        Get
            Return moUpdateMessage.BuySell
        End Get
    End Property

    Public ReadOnly Property TimeType() As TimeType
        Get
            Return moUpdateMessage.TimeType
        End Get
    End Property

    Public ReadOnly Property PriceType() As PriceType
        Get
            Return moUpdateMessage.PriceType
        End Get
    End Property

    Public ReadOnly Property CurrentVolume() As Integer
        Get
            Return moUpdateMessage.CurrentVolume
        End Get
    End Property

    Public ReadOnly Property CurrentLimitTicks() As Integer
        Get
            Return moUpdateMessage.CurrentLimitTicks
        End Get
    End Property

    Public ReadOnly Property CurrentStopTicks() As Integer
        Get
            Return moUpdateMessage.CurrentStopTicks
        End Get
    End Property

    Public ReadOnly Property NewVolume() As Integer
        Get
            Return moUpdateMessage.NewVolume
        End Get
    End Property

    Public ReadOnly Property NewLimitTicks() As Integer
        Get
            Return moUpdateMessage.NewLimitTicks
        End Get
    End Property

    Public ReadOnly Property NewStopTicks() As Integer
        Get
            Return moUpdateMessage.NewStopTicks
        End Get
    End Property

    Public ReadOnly Property ResponsePending() As ResponsePending
        Get
            Return moUpdateMessage.ResponsePending
        End Get
    End Property

    Public ReadOnly Property Status() As OrderStatus
        Get
            Return moUpdateMessage.Status
        End Get
    End Property

    Public ReadOnly Property StatusDetail() As String
        Get
            Return moUpdateMessage.StatusDetail
        End Get
    End Property

    Public ReadOnly Property OpenClose() As OpenClose
        Get
            Return moUpdateMessage.OpenClose
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            Return moUpdateMessage.AccountNumber
        End Get
    End Property

    Public ReadOnly Property CTI() As CTI
        Get
            Return moUpdateMessage.CTI
        End Get
    End Property

    Public ReadOnly Property Origin() As Origin
        Get
            Return moUpdateMessage.Origin
        End Get
    End Property

    Public ReadOnly Property AccountCode() As AccountCode
        Get
            Return moUpdateMessage.AccountCode
        End Get
    End Property

    Public ReadOnly Property MemberAllocation() As String
        Get
            Return moUpdateMessage.MemberAllocation
        End Get
    End Property

    Public ReadOnly Property TraderAllocation() As String
        Get
            Return moUpdateMessage.TraderAllocation
        End Get
    End Property

    Public ReadOnly Property CustomerReference() As String
        Get
            Return moUpdateMessage.CustomerReference
        End Get
    End Property

    Public ReadOnly Property BillingFee() As BillingFee
        Get
            Return moUpdateMessage.BillingFee
        End Get
    End Property

    Public ReadOnly Property OmnibusAccount() As String
        Get
            Return moUpdateMessage.OmnibusAccount
        End Get
    End Property

    Public ReadOnly Property Tag() As String
        Get
            Return moUpdateMessage.Tag
        End Get
    End Property

    Public ReadOnly Property TotalFillVolume() As Integer
        Get
            Return moUpdateMessage.TotalFillVolume
        End Get
    End Property

    ''' <summary>
    ''' Looked up lazily from the host's market data by market ID when no market was set from the
    ''' list, then cached.
    ''' </summary>
    Public ReadOnly Property Market() As Market
        Get
            If moMarket Is Nothing Then
                moMarket = moHost.MarketData.Markets.Item(moUpdateMessage.MarketID)
            End If
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' Looked up lazily from the host's accounts by account ID when not set from the list, then
    ''' cached.
    ''' </summary>
    Public ReadOnly Property Account() As Account
        Get
            If moAccount Is Nothing Then
                moAccount = moHost.Accounts.Item(moUpdateMessage.AccountID)
            End If
            Return moAccount
        End Get
    End Property

    Public ReadOnly Property WorkingVolume() As Integer
        Get
            Return moUpdateMessage.WorkingVolume
        End Get
    End Property

    Public ReadOnly Property ExchangeTime() As Date
        Get
            Return moUpdateMessage.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property Change() As OrderChange
        Get
            Return moUpdateMessage.Change
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moUpdateMessage.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ExchangeLoginID() As String
        Get
            Return moUpdateMessage.ExchangeLoginID
        End Get
    End Property

    Public ReadOnly Property ExchangeLocation() As String
        Get
            Return moUpdateMessage.ExchangeLocation
        End Get
    End Property

    Public ReadOnly Property ExecutingLoginID() As String
        Get
            Return moUpdateMessage.ExecutingLoginID
        End Get
    End Property

    Public ReadOnly Property TrailTicks() As Integer
        Get
            Return moUpdateMessage.TrailTicks
        End Get
    End Property

    Public ReadOnly Property TrailRevisionInterval() As Integer
        Get
            Return moUpdateMessage.TrailRevisionInterval
        End Get
    End Property

    Public ReadOnly Property TrailRevisionChange() As Integer
        Get
            Return moUpdateMessage.TrailRevisionChange
        End Get
    End Property

    Public ReadOnly Property OrderLink() As OrderLink
        Get
            Return moUpdateMessage.OrderLink
        End Get
    End Property

    Public ReadOnly Property OrdersLinked() As String
        Get
            Return moUpdateMessage.OrdersLinked
        End Get
    End Property

    Public ReadOnly Property SessionID() As String
        Get
            Return moUpdateMessage.SessionID
        End Get
    End Property

    Public ReadOnly Property AppID() As String
        Get
            Return moUpdateMessage.AppID
        End Get
    End Property

    Public ReadOnly Property AppName() As String
        Get
            Return moUpdateMessage.AppName
        End Get
    End Property

    Public ReadOnly Property ExchangeSvr() As String
        Get
            Return moUpdateMessage.ExchangeSvr
        End Get
    End Property

    Public ReadOnly Property AccountSvr() As String
        Get
            Return moUpdateMessage.AccountSvr
        End Get
    End Property

    Public ReadOnly Property UserSvr() As String
        Get
            Return moUpdateMessage.UserSvr
        End Get
    End Property

    Public ReadOnly Property ActivationType() As T4.ActivationType
        Get
            Return moUpdateMessage.ActivationType
        End Get
    End Property

    Public ReadOnly Property ActivationValue() As String
        Get
            Return moUpdateMessage.ActivationValue
        End Get
    End Property

    Public ReadOnly Property Trades() As Order.TradeData
        Get
            Return moTrades
        End Get
    End Property

    Public ReadOnly Property SubmissionSpeed() As Speed
        Get
            Return moSubmissionSpeed
        End Get
    End Property

    ''' <summary>
    ''' Takes the part of the market's exchange ID before the first underscore and upper-cases it.
    ''' For the listed prefixes, the first exchange tag is converted with CInt and shown in base 36;
    ''' otherwise the exchange order ID is returned. This reads moMarket directly, so the market
    ''' must already be set.
    ''' </summary>
    Public ReadOnly Property ExchangeOrderRef() As String
        Get
            Select Case UCase(Split(moMarket.ExchangeID, "_")(0))
                Case "CME", "DVCME", "L", "DVL"
                    Return ByteUtil.ToBase36(CInt(moUpdateMessage.FirstExchangeTag))
                Case Else
                    Return moUpdateMessage.ExchangeOrderID
            End Select
        End Get
    End Property

    Public ReadOnly Property CurrentMaxShow() As Integer
        Get
            Return moUpdateMessage.CurrentMaxShow
        End Get
    End Property

    Public ReadOnly Property NewMaxShow() As Integer
        Get
            Return moUpdateMessage.NewMaxShow
        End Get
    End Property

    Public ReadOnly Property PrimaryUser() As PrimaryUserType
        Get
            Return moUpdateMessage.PrimaryUser
        End Get
    End Property

    ''' <summary>
    ''' Resolved from the host's users by the stored user ID on each read, so it reflects whoever
    ''' last requested a change.
    ''' </summary>
    Public ReadOnly Property User() As User
        Get
            Return moHost.Users.GetUserByID(moUpdateMessage.UserID)
        End Get
    End Property

    ''' <summary>
    ''' The setter raises OrderUpdate and notifies the list only when the value actually changes.
    ''' </summary>
    Public Property Checked() As Integer
        Get
            Return miChecked
        End Get
        Set(ByVal Value As Integer)
            If Value <> miChecked Then
                miChecked = Value
                RaiseEvent OrderUpdate(Me)
                ' Also notify the List object of the OrderUpdate event
                moList.OnOrderUpdate(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The first exchange tag for the order
    ''' </summary>
    ''' <value>Tag converted to base-36 string for CME, DVCME, L and DVL exchanges</value>
    Public ReadOnly Property FirstExchangeTag() As String
        Get
            Select Case UCase(Split(moMarket.ExchangeID, "_")(0))
                Case "CME", "DVCME", "L", "DVL"
                    Return ByteUtil.ToBase36(CInt(moUpdateMessage.FirstExchangeTag))
                Case Else
                    ' For other exchanges, the stored tag is converted with CStr and not
                    ' reformatted.
                    Return CStr(moUpdateMessage.FirstExchangeTag)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The last exchange tag for the order
    ''' </summary>
    ''' <value>Tag converted to base-36 string for CME, DVCME, L and DVL exchanges</value>
    Public ReadOnly Property LastExchangeTag() As String
        Get
            Select Case UCase(Split(moMarket.ExchangeID, "_")(0))
                Case "CME", "DVCME", "L", "DVL"
                    Return ByteUtil.ToBase36(CInt(moUpdateMessage.LastExchangeTag))
                Case Else
                    Return CStr(moUpdateMessage.LastExchangeTag)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Lets other code announce a change without a lock or list notification.
    ''' </summary>
    Friend Sub RaiseUpdate()
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Order::RaiseUpdate raising OrderUpdate", "API")
        RaiseEvent OrderUpdate(Me)
    End Sub

    ''' <summary>
    ''' Asks the server for this order's history by unique ID and trade date. Nothing here waits for
    ''' or records a reply.
    ''' </summary>
    Public Sub RequestHistory()
        Dim loMsg As New MsgOrderHistoryRequest
        loMsg.UniqueID = moUpdateMessage.UniqueID
        loMsg.TradeDate = moUpdateMessage.TradeDate
        moHost.SendMessage(loMsg, False)
    End Sub
#End Region

#Region " Locking "
    ''' <summary>
    ''' In Host locking mode every order shares the host's lock object; otherwise each order locks
    ''' its own object.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object
        Get
            If moHost.Locking = Host.LockingMode.Host Then
                Return moHost.SyncRoot
            End If
            Return moSyncRoot
        End Get
    End Property
    Private ReadOnly moSyncRoot As New Object

    Public Sub EnterLock()
        EnterLock("")
    End Sub

    ''' <summary>
    ''' Takes the lock through Monitor, which the same thread can re-enter, so a Process method can
    ''' run while its caller already holds the lock. With lock tracing on, it also logs the wait
    ''' time, under the Warning category when the wait exceeds 1 ms.
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("Order::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim loPerformanceTimer As New PerformanceTimer(True)
            Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("Order::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, CInt(loPerformanceTimer.StopMilliseconds)), CStr(IIf(CInt(loPerformanceTimer.StopMilliseconds) > 1, "Warning", "API")))
        Else
            Monitor.Enter(SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' SyncRoot is evaluated again here, so the host's locking mode must not change between
    ''' EnterLock and ExitLock. Otherwise Monitor.Exit targets an object this thread does not hold
    ''' and throws.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("Order::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim loPerformanceTimer As New PerformanceTimer(True)
            Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("Order::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, CInt(loPerformanceTimer.StopMilliseconds)), CStr(IIf(CInt(loPerformanceTimer.StopMilliseconds) > 1, "Warning", "API")))
        Else
            Monitor.Exit(SyncRoot)
        End If
    End Sub
#End Region

End Class
