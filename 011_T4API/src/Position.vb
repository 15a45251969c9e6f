' Keeps the latest account position message for one account and market, derives unrealised profit
' and loss from live market prices, and relays order activity for that market. Incoming messages
' arrive through the Process methods, which take this position's lock only in TreeBeneath locking
' mode and then either store the position message and recompute UPL or hand the message to the
' owned OrderList. When UPL is enabled, the market depth subscription follows the position: it is
' requested while the position is open and dropped when it is flat. Market depth and settlement
' events trigger a fresh UPL calculation, and OrderList events are re-raised with this Position as
' the sender. SyncRoot points at the host's lock in Host locking mode and at a per-position object
' otherwise, so every EnterLock must be matched by an ExitLock made under the same mode.
Option Explicit On
Option Strict On

Imports System.Threading
Imports T4.Messages

Public Class Position


    ' Events
    Public Event PositionUpdate(poPosition As Position)
    ''' <summary>
    ''' The three list events and OrderPerformance carry the OrderList's batch of changed orders
    ''' unchanged. They are raised from the moOrders handlers near the end of the class.
    ''' </summary>
    Public Event OrderAdded(poPosition As Position, poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(poPosition As Position, poOrders As OrderList.UpdateList)
    Public Event OrderRemoved(poPosition As Position, poOrders As OrderList.UpdateList)
    ''' <summary>
    ''' Raised for each fill the order list reports. OrderFillLeg below does the same for a single
    ''' leg of a fill.
    ''' </summary>
    Public Event OrderFill(poPosition As Position, poOrder As Order, poTrade As Order.Trade)
    Public Event OrderFillLeg(poPosition As Position, poOrder As Order, poTradeLeg As Order.TradeLeg)
    Public Event OrderPerformance(poPosition As Position, poOrders As OrderList.UpdateList)
    ''' <summary>
    ''' Raised from ProcessDayChange only after the order list has handled the day change.
    ''' </summary>
    Public Event PositionDayChange(poPosition As Position)


    ' Position message
    Private moMessage As New MsgAccountPosition2


    ' Owners
    Private WithEvents moMarket As Market
    ''' <summary>
    ''' Used only for its EnableUPL switch, its WideMarket value and its AccountID. It is not
    ''' WithEvents because no account events are handled here.
    ''' </summary>
    Private moAccount As Account
    ''' <summary>
    ''' Created once in the constructor and never replaced, so the WithEvents handlers below stay
    ''' attached for the life of the position.
    ''' </summary>
    Private WithEvents moOrders As OrderList
    Private moHost As Host


    ''' <summary>
    ''' UPL valued at the bid when long and at the offer when short, in market currency. It is
    ''' written only by CalculateUPL and stays 0 until that runs.
    ''' </summary>
    Private mdblUPL As Double
    ''' <summary>
    ''' UPL valued at the market's trade value, in market currency. It is likewise written only by
    ''' CalculateUPL.
    ''' </summary>
    Private mdblUPLT As Double


    ''' <summary>
    ''' The order list is built from the same account, market and host, so every order call routed
    ''' through this position shares that context.
    ''' </summary>
    Friend Sub New(poMarket As Market, poAccount As Account, poHost As Host)
        moAccount = poAccount
        moMarket = poMarket
        moHost = poHost
        moOrders = New OrderList(poAccount, poMarket, poHost)
    End Sub

    ''' <summary>
    ''' Replaces the stored message wholesale rather than merging it. The event is deferred when the
    ''' account snapshot is still loading, and ProcessAccountComplete raises it later instead.
    ''' </summary>
    Friend Sub ProcessPosition(poMessage As MsgAccountPosition2, pbAccountComplete As Boolean)
        Try
            ' In any other locking mode this method takes no lock of its own.
            If (moHost.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::ProcessPosition")

            moMessage = poMessage
            If (moAccount.EnableUPL) Then
                CalculateUPL()
                ' A flat position (for example Buys 5, Sells 5, so Net is 0) needs no prices, so
                ' depth is dropped. Any open quantity requests depth, because CalculateUPL reads
                ' bid and offer values.
                If (Net() = 0) Then
                    moMarket.DepthUnsubscribe()
                Else
                    moMarket.DepthSubscribe(DepthBuffer.Optimal, DepthLevels.Auto)
                End If
            End If
            ' PositionUpdate is raised here even when CalculateUPL reports no change, because the
            ' message itself may have changed fills, working orders or RPL.
            If (pbAccountComplete) Then
                If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::ProcessPosition raising PositionUpdate", "API")
                RaiseEvent PositionUpdate(Me)
            End If

        Finally
            If (moHost.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::ProcessPosition")
        End Try
    End Sub

    ''' <summary>
    ''' Subscribers get PositionUpdate before the order list finishes its own account-complete
    ''' processing, so they see the position ahead of any order events that processing raises.
    ''' </summary>
    Friend Sub ProcessAccountComplete()
        Try
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::ProcessAccountComplete")

            If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::ProcessAccountComplete raising PositionUpdate", "API")
            RaiseEvent PositionUpdate(Me)

            moOrders.ProcessAccountComplete()
        Finally
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::ProcessAccountComplete")
        End Try
    End Sub

    ''' <summary>
    ''' Orders are processed first, so PositionDayChange handlers already see the day-changed
    ''' orders.
    ''' </summary>
    Friend Sub ProcessDayChange(poMessage As MsgAccountDayChange)
        Try
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::ProcessDayChange")

            moOrders.ProcessDayChange(poMessage)
            RaiseEvent PositionDayChange(Me)
        Finally
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::ProcessDayChange")
        End Try
    End Sub

    ''' <summary>
    ''' Returns whatever count or code the order list produces. The Return inside Try still runs
    ''' Finally, so the lock is released after the value has been computed.
    ''' </summary>
    Friend Function ProcessOrderUpdate(poMessage As MsgOrderUpdateMulti, pbAccountComplete As Boolean) As Long
        Try
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::ProcessOrderUpdate")

            Return moOrders.ProcessOrderUpdate(poMessage, pbAccountComplete)
        Finally
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::ProcessOrderUpdate")
        End Try
    End Function

    Friend Sub ProcessOrderPerformance(poMessage As MsgOrderPerformance3, pbAccountComplete As Boolean)
        Try
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::ProcessOrderPerformance")

            moOrders.ProcessOrderPerformance(poMessage, pbAccountComplete)
        Finally
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::ProcessOrderPerformance")
        End Try
    End Sub

    Friend Sub ProcessOrderHistory(poMessage As MsgOrderHistory2)
        Try
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::ProcessOrderHistory")

            moOrders.ProcessOrderHistory(poMessage)
        Finally
            If (moMarket.Host.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::ProcessOrderHistory")
        End Try
    End Sub

    ''' <summary>
    ''' Net quantity is Buys minus Sells, which is negative when short. Multiplying it by (price -
    ''' AverageOpenTicks) therefore gives a gain when a short position's price falls. If a price is
    ''' unavailable, that figure stays 0. Returns True only when either cached value changes, which
    ''' lets the event handlers skip redundant PositionUpdate events.
    ''' </summary>
    Friend Function CalculateUPL() As Boolean
        Dim blnChange = False
        Dim dblUPL = 0.0
        Dim dblUPLT = 0.0

        ' Long example: Buys 3 and Sells 1 give 2 lots; a bid of 105 against an average of 100
        ' gives CalcValue(2 * 5 = 10). A flat position skips both branches, so both values become
        ' 0.
        If (moMessage.Buys > moMessage.Sells) Then
            ' Long
            If (moMarket.HasBidValue) Then
                ' A long position is marked at the bid, looked up with the account's WideMarket
                ' converted from USD into the market's currency.
                dblUPL = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.GetBidValue(FromUSD(moAccount.WideMarket)) - moMessage.AverageOpenTicks))
            End If
            If (moMarket.HasTradeValue) Then
                ' UPLT uses the trade value on both sides, so it does not depend on the bid/offer
                ' spread.
                dblUPLT = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.TradeValue() - moMessage.AverageOpenTicks))
            End If

        ElseIf (moMessage.Buys < moMessage.Sells) Then
            ' Short
            If (moMarket.HasOfferValue) Then
                ' Short example: Buys 0 and Sells 2 give -2; an offer of 98 against an average of
                ' 100 gives CalcValue(-2 * -2 = 4).
                dblUPL = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.GetOfferValue(FromUSD(moAccount.WideMarket)) - moMessage.AverageOpenTicks))
            End If
            If (moMarket.HasTradeValue) Then
                dblUPLT = moMarket.CalcValue((moMessage.Buys - moMessage.Sells) * (moMarket.TradeValue - moMessage.AverageOpenTicks))
            End If
        End If

        ' This is an exact Double comparison, so any difference counts as a change and both cached
        ' values are replaced together.
        If (mdblUPL <> dblUPL Or mdblUPLT <> dblUPLT) Then
            mdblUPL = dblUPL
            mdblUPLT = dblUPLT
            blnChange = True
        End If

        Return blnChange
    End Function


    ' Properties
    Public ReadOnly Property AccountID As String
        Get
            Return moAccount.AccountID
        End Get
    End Property

    Public ReadOnly Property MarketID As String
        Get
            Return moMarket.MarketID
        End Get
    End Property

    ''' <summary>
    ''' Buys, Sells and the working counts read straight from the last stored message. They are 0
    ''' until the first ProcessPosition.
    ''' </summary>
    Public ReadOnly Property Buys As Integer
        Get
            Return moMessage.Buys
        End Get
    End Property

    Public ReadOnly Property Sells As Integer
        Get
            Return moMessage.Sells
        End Get
    End Property

    Public ReadOnly Property WorkingBuys As Integer
        Get
            Return moMessage.WorkingBuys
        End Get
    End Property

    Public ReadOnly Property WorkingSells As Integer
        Get
            Return moMessage.WorkingSells
        End Get
    End Property

    ''' <summary>
    ''' Within this class the value is recomputed only when the account's EnableUPL is set.
    ''' Otherwise it keeps its last value, which is 0 if CalculateUPL has never run.
    ''' </summary>
    Public ReadOnly Property UPL As Double
        Get
            Return mdblUPL
        End Get
    End Property

    ''' <summary>
    ''' RPL, overnight UPL, fill ticks, margin and fees all come from the server message, not from
    ''' local calculation.
    ''' </summary>
    Public ReadOnly Property RPL As Double
        Get
            Return moMessage.RPL
        End Get
    End Property

    Public ReadOnly Property UPLTrade As Double
        Get
            Return mdblUPLT
        End Get
    End Property

    Public ReadOnly Property OvernightUPL As Double
        Get
            Return moMessage.OvernightUPL
        End Get
    End Property

    Public ReadOnly Property AverageOpenTicks As Double
        Get
            Return moMessage.AverageOpenTicks
        End Get
    End Property

    Public ReadOnly Property TotalBuyFillTicks As Double
        Get
            Return moMessage.TotalBuyFillTicks
        End Get
    End Property

    Public ReadOnly Property TotalSellFillTicks As Double
        Get
            Return moMessage.TotalSellFillTicks
        End Get
    End Property

    Public ReadOnly Property Margin As Double
        Get
            Return moMessage.Margin
        End Get
    End Property

    ''' <summary>
    ''' Positive means long and negative means short. Every UPL decision in this class branches on
    ''' this value.
    ''' </summary>
    Public ReadOnly Property Net As Integer
        Get
            Return moMessage.Buys - moMessage.Sells
        End Get
    End Property

    ''' <summary>
    ''' Takes whichever outcome is larger: all working buys filling (Net + WorkingBuys) or all
    ''' working sells filling (Net - WorkingSells, compared by magnitude). For example, Net 2,
    ''' WorkingBuys 3 and WorkingSells 6 give 5 against |−4| = 4, so the result is 5. Net -1,
    ''' WorkingBuys 1 and WorkingSells 4 give 0 against 5, so the result is -5.
    ''' </summary>
    Public ReadOnly Property Worst As Integer
        Get
            Return CInt(IIf(Net + moMessage.WorkingBuys > Math.Abs(Net - moMessage.WorkingSells), Net + moMessage.WorkingBuys, Net - moMessage.WorkingSells))
        End Get
    End Property

    ''' <summary>
    ''' Adds the realised amount from the server to the bid/offer-based UPL. PLTrade below uses the
    ''' trade-based UPL instead.
    ''' </summary>
    Public ReadOnly Property PL As Double
        Get
            Return moMessage.RPL + mdblUPL
        End Get
    End Property

    Public ReadOnly Property PLTrade As Double
        Get
            Return moMessage.RPL + mdblUPLT
        End Get
    End Property

    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Orders As OrderList
        Get
            Return moOrders
        End Get
    End Property

    ''' <summary>
    ''' These USD views convert the cached market-currency UPL using the rate carried in the
    ''' position message.
    ''' </summary>
    Friend ReadOnly Property UPLUSD As Double
        Get
            Return ToUSD(mdblUPL)
        End Get
    End Property

    Friend ReadOnly Property UPLTUSD As Double
        Get
            Return ToUSD(mdblUPLT)
        End Get
    End Property

    ''' <summary>
    ''' A USD market returns the value unchanged. Otherwise the value is multiplied by the message's
    ''' CurrencyRate: 100 at a rate of 1.25 gives 125. If the catch runs, the function ends without
    ''' a Return, so VB returns the Double default of 0.
    ''' </summary>
    Private Function ToUSD(pdblValue As Double) As Double
        If (moMarket.Currency = "USD") Then Return pdblValue

        Try
            Return pdblValue * moMessage.CurrencyRate

        Catch ex As Exception
            If (goSwitchTrace.TraceError) Then Trace.WriteLine("Position::ToUSD Error converting " & moMarket.Currency & " " & pdblValue & " using rate " & moMessage.CurrencyRate, "Error")
        End Try
    End Function

    ''' <summary>
    ''' This is the inverse of ToUSD (125 / 1.25 gives 100). Here it converts the account's
    ''' WideMarket into market currency before the bid and offer lookups.
    ''' </summary>
    Private Function FromUSD(pdblValue As Double) As Double
        If (moMarket.Currency = "USD") Then Return pdblValue

        Try
            Return pdblValue / moMessage.CurrencyRate

        Catch ex As Exception
            If (goSwitchTrace.TraceError) Then Trace.WriteLine("Position::FromUSD Error converting " & moMarket.Currency & " " & pdblValue & " using rate " & moMessage.CurrencyRate, "Error")
        End Try
    End Function

    Public ReadOnly Property FeesAndCommissions As Double
        Get
            Return moMessage.FeesAndCommissions
        End Get
    End Property

    ''' <summary>
    ''' Only the order list's connection data is cleared. The stored message and the cached UPL
    ''' values are left as they are.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        Try
            If (moHost.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("Position::DeInitialiseConnectionData")

            moOrders.DeInitialiseConnectionData()
        Finally
            If (moHost.Locking = Host.LockingMode.TreeBeneath) Then ExitLock("Position::DeInitialiseConnectionData")
        End Try
    End Sub

    ''' <summary>
    ''' Each of these handlers re-raises an OrderList event with this Position replacing the list as
    ''' the sender, so clients can subscribe per position rather than per list.
    ''' </summary>
    Private Sub moOrders_OrderAdded(poList As OrderList, poOrders As OrderList.UpdateList) Handles moOrders.OrderAdded
        If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moOrders_OrderAdded raising OrderAdded", "API")
        RaiseEvent OrderAdded(Me, poOrders)
    End Sub

    Private Sub moOrders_OrderRemoved(poList As OrderList, poOrders As OrderList.UpdateList) Handles moOrders.OrderRemoved
        If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moOrders_OrderRemoved raising OrderRemoved", "API")
        RaiseEvent OrderRemoved(Me, poOrders)
    End Sub

    Private Sub moOrders_OrderUpdate(poList As OrderList, poOrders As OrderList.UpdateList) Handles moOrders.OrderUpdate
        If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moOrders_OrderUpdate raising OrderUpdate", "API")
        RaiseEvent OrderUpdate(Me, poOrders)
    End Sub

    ''' <summary>
    ''' The Order and Trade objects are passed through as received from the order list.
    ''' </summary>
    Private Sub moOrders_OrderFill(poList As OrderList, poOrder As Order, poTrade As Order.Trade) Handles moOrders.OrderFill
        If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moOrders_OrderFill raising OrderFill", "API")
        RaiseEvent OrderFill(Me, poOrder, poTrade)
    End Sub

    Private Sub moOrders_OrderFillLeg(poList As OrderList, poOrder As Order, poTradeLeg As Order.TradeLeg) Handles moOrders.OrderFillLeg
        If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moOrders_OrderFillLeg raising OrderFillLeg", "API")
        RaiseEvent OrderFillLeg(Me, poOrder, poTradeLeg)
    End Sub

    Private Sub moOrders_OrderPerformance(poList As OrderList, poOrders As OrderList.UpdateList) Handles moOrders.OrderPerformance
        If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moOrders_OrderPerformance raising OrderPerformance", "API")
        RaiseEvent OrderPerformance(Me, poOrders)
    End Sub


    ' Submit new order
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   pdblLimitPrice As Double, _
                                   pdblStopPrice As Double, _
                                   penOpenClose As OpenClose, _
                                   psTag As String, _
                                   piTrailTicks As Integer, _
                                   penActivationType As ActivationType, _
                                   psActivationValue As String, _
                                   poUserRouting As OrderList.UserRouting, _
                                   poAccountRouting As OrderList.AccountRouting) As Order

        ' Price-based overloads take Double limit and stop prices, while tick-based overloads take
        ' Integer ticks. This full form forwards every argument unchanged.
        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       pdblLimitPrice, _
                                       pdblStopPrice, _
                                       penOpenClose, _
                                       psTag, _
                                       piTrailTicks, _
                                       penActivationType, _
                                       psActivationValue, _
                                       poUserRouting, _
                                       poAccountRouting)
    End Function

    ''' <summary>
    ''' Uses no user or account routing, passing Nothing for both.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   pdblLimitPrice As Double, _
                                   pdblStopPrice As Double, _
                                   penOpenClose As OpenClose, _
                                   psTag As String, _
                                   piTrailTicks As Integer, _
                                   penActivationType As ActivationType, _
                                   psActivationValue As String) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       pdblLimitPrice, _
                                       pdblStopPrice, _
                                       penOpenClose, _
                                       psTag, _
                                       piTrailTicks, _
                                       penActivationType, _
                                       psActivationValue, _
                                       Nothing, _
                                       Nothing)
    End Function

    ''' <summary>
    ''' Fills in the defaults: OpenClose.Undefined, an empty tag, an empty activation value and no
    ''' routing. Nothing for the Integer trail ticks becomes 0, and Nothing for the activation type
    ''' becomes that enum's zero value.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   pdblLimitPrice As Double, _
                                   pdblStopPrice As Double) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       pdblLimitPrice, _
                                       pdblStopPrice, _
                                       OpenClose.Undefined, _
                                       "", _
                                       Nothing, _
                                       Nothing, _
                                       "", _
                                       Nothing, _
                                       Nothing)
    End Function

    ''' <summary>
    ''' The stop price is fixed at 0, with the other defaults as in the six-argument form. Passing
    ''' an Integer literal as the last argument selects the tick overload below instead, because VB
    ''' prefers the exact type match.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   pdblLimitPrice As Double) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       pdblLimitPrice, _
                                       0, _
                                       OpenClose.Undefined, _
                                       "", _
                                       Nothing, _
                                       Nothing, _
                                       "", _
                                       Nothing, _
                                       Nothing)
    End Function

    ''' <summary>
    ''' Tick-based counterpart of the full price overload, forwarded unchanged.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   piLimitTicks As Integer, _
                                   piStopTicks As Integer, _
                                   penOpenClose As OpenClose, _
                                   psTag As String, _
                                   piTrailTicks As Integer, _
                                   penActivationType As ActivationType, _
                                   psActivationValue As String, _
                                   poUserRouting As OrderList.UserRouting, _
                                   poAccountRouting As OrderList.AccountRouting) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       piLimitTicks, _
                                       piStopTicks, _
                                       penOpenClose, _
                                       psTag, _
                                       piTrailTicks, _
                                       penActivationType, _
                                       psActivationValue, _
                                       poUserRouting, _
                                       poAccountRouting)
    End Function

    ''' <summary>
    ''' Same as the full tick form, but with no routing.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   piLimitTicks As Integer, _
                                   piStopTicks As Integer, _
                                   penOpenClose As OpenClose, _
                                   psTag As String, _
                                   piTrailTicks As Integer, _
                                   penActivationType As ActivationType, _
                                   psActivationValue As String) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       piLimitTicks, _
                                       piStopTicks, _
                                       penOpenClose, _
                                       psTag, _
                                       piTrailTicks, _
                                       penActivationType, _
                                       psActivationValue, _
                                       Nothing, _
                                       Nothing)
    End Function

    ''' <summary>
    ''' Same defaults as the six-argument price form, but the limit and stop are given in ticks.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   piLimitTicks As Integer, _
                                   piStopTicks As Integer) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       piLimitTicks, _
                                       piStopTicks, _
                                       OpenClose.Undefined, _
                                       "", _
                                       Nothing, _
                                       Nothing, _
                                       "", _
                                       Nothing, _
                                       Nothing)
    End Function

    ''' <summary>
    ''' Limit in ticks, with the stop ticks fixed at 0 and everything else defaulted.
    ''' </summary>
    Public Function SubmitNewOrder(penBuySell As BuySell, _
                                   penPriceType As PriceType, _
                                   penTimeType As TimeType, _
                                   piVolume As Integer, _
                                   piLimitTicks As Integer) As Order

        Return moOrders.SubmitNewOrder(penBuySell, _
                                       penPriceType, _
                                       penTimeType, _
                                       piVolume, _
                                       piLimitTicks, _
                                       0, _
                                       OpenClose.Undefined, _
                                       "", _
                                       Nothing, _
                                       Nothing, _
                                       "", _
                                       Nothing, _
                                       Nothing)
    End Function


    ' Submit orders
    Public Function SubmitOrders() As OrderList.Submission
        ' Batch submit, revise, pull and status objects all come from the owned order list, so
        ' every order operation on this position goes through moOrders.
        Return moOrders.SubmitOrders
    End Function

    ' Revise orders
    Public Function ReviseOrders() As OrderList.Revision
        Return moOrders.ReviseOrders
    End Function

    ' Pull orders
    Public Function PullOrders() As OrderList.Pull
        Return moOrders.PullOrders
    End Function

    ' Request order status
    Public Function RequestStatusOrders() As OrderList.StatusRequest
        Return moOrders.RequestStatusOrders
    End Function

    ' Used to sync access from multiple threads
    Private ReadOnly moSyncRoot As New Object

    ''' <summary>
    ''' In Host mode every position under the host serialises on one shared object. Otherwise each
    ''' position has its own. The mode must not change between EnterLock and ExitLock, or the exit
    ''' would target a different object from the one entered.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object
        Get
            If (moHost.Locking = Host.LockingMode.Host) Then
                Return moHost.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property

    Public Sub EnterLock()
        EnterLock("")
    End Sub

    ''' <summary>
    ''' Monitor.Enter is reentrant on the same thread, so nested Process calls are fine, but each
    ''' call must be matched by one ExitLock. With lock tracing on, the wait is timed and logged as
    ''' a Warning when it exceeds 1 ms.
    ''' </summary>
    Public Sub EnterLock(psTag As String)
        If Not goSwitchTrace_Locks.TraceVerbose Then
            Monitor.Enter(SyncRoot)
        Else
            Dim clsTimer As PerformanceTimer
            Trace.WriteLine(String.Format("Position::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            clsTimer = New PerformanceTimer(True)
            Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("Position::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(clsTimer.StopMilliseconds)), CStr(IIf(Convert.ToInt32(clsTimer.StopMilliseconds) > 1, "Warning", "API")))
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' Monitor.Exit throws if the calling thread does not hold SyncRoot, so this must run on the
    ''' thread that called EnterLock. Trace output mirrors EnterLock.
    ''' </summary>
    Public Sub ExitLock(psTag As String)
        If Not goSwitchTrace_Locks.TraceVerbose Then
            Monitor.Exit(SyncRoot)
        Else
            Dim clsTimer As PerformanceTimer
            Trace.WriteLine(String.Format("Position::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            clsTimer = New PerformanceTimer(True)
            Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("Position::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(clsTimer.StopMilliseconds)), CStr(IIf(Convert.ToInt32(clsTimer.StopMilliseconds) > 1, "Warning", "API")))
        End If
    End Sub

    ''' <summary>
    ''' The ByRef arguments let this position raise the requested depth buffer and levels to at
    ''' least Optimal and Auto while it holds an open position. When flat, or when UPL is disabled,
    ''' the caller's values pass through untouched.
    ''' </summary>
    Private Sub moMarket_MarketCheckSubscription(poMarket As Market, ByRef penDepthBuffer As T4.DepthBuffer, ByRef penDepthLevels As T4.DepthLevels) Handles moMarket.MarketCheckSubscription
        ' ensure market subscription will provide an optimal result in conjuction with any existing subscription
        If (moAccount.EnableUPL) Then
            If Not (Net() = 0) Then
                penDepthBuffer = moMarket.DepthSubscribeAtLeast(DepthBuffer.Optimal, penDepthBuffer)
                penDepthLevels = moMarket.DepthSubscribeAtLeast(DepthLevels.Auto, penDepthLevels)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A nonzero cached UPL lets a position that has just gone flat recompute once down to 0. After
    ''' that, all three tests are false and depth updates are ignored. No lock is taken here.
    ''' </summary>
    Private Sub moMarket_MarketDepthUpdate(poMarket As Market) Handles moMarket.MarketDepthUpdate
        If (moAccount.EnableUPL) Then
            If (Net() <> 0 OrElse mdblUPL <> 0 OrElse mdblUPLT <> 0) Then
                If (CalculateUPL()) Then
                    If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moMarket_MarketDepthUpdate raising PositionUpdate", "API")
                    RaiseEvent PositionUpdate(Me)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Settlement uses the same rule as depth updates: recompute while the position is open or the
    ''' cached UPL is nonzero, and raise PositionUpdate only when CalculateUPL reports a change.
    ''' </summary>
    Private Sub moMarket_MarketSettlement(poMarket As Market) Handles moMarket.MarketSettlement
        If (moAccount.EnableUPL) Then
            If (Net() <> 0 OrElse mdblUPL <> 0 OrElse mdblUPLT <> 0) Then
                If (CalculateUPL()) Then
                    If (goSwitchTrace_Events.TraceVerbose) Then Trace.WriteLine("Position::moMarket_MarketSettlement raising PositionUpdate", "API")
                    RaiseEvent PositionUpdate(Me)
                End If
            End If
        End If
    End Sub

End Class
