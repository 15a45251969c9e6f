' Keeps the client-side state of one trading account: the latest account-details message, the
' latest account-update message, a position list, and the unrealised P/L totals and warning
' percentages derived from them. Host-side code feeds incoming messages through the Friend Process
' methods. In TreeBeneath locking mode each of these holds this account's monitor while it stores
' the message, recomputes totals and raises events. Events from the position list are re-raised
' with the account added as the first argument. Subscribe clears completeness and registers with
' the host, ProcessAccountComplete sets it again, and most update events are raised only while
' complete.
Option Explicit On

Imports T4.Messages
Imports T4.Connection

Public Class Account

    ''' <summary>
    ''' Raised once when the account completes, then again for each details message that arrives
    ''' while complete.
    ''' </summary>
    Public Event AccountDetails(ByVal poAccount As Account)
    Public Event AccountComplete(ByVal poAccount As Account)
    ''' <summary>
    ''' Raised on completion, for every update message while complete, on a local disconnect, and
    ''' from details or position changes only when the UPL totals or warning levels actually moved.
    ''' </summary>
    Public Event AccountUpdate(ByVal poAccount As Account)
    Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
    Public Event PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position)
    ''' <summary>
    ''' The order and fill events from here down are never raised by this class directly; each one
    ''' is a relay of the matching position-list event, with this account added as the first
    ''' argument.
    ''' </summary>
    Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    ''' <summary>
    ''' Until the first details message arrives this holds only the two identifiers set by the
    ''' constructor. Each details message then replaces the whole object, so every property reading
    ''' it reflects the latest message.
    ''' </summary>
    Private moAccountMessage As New MsgAccountDetails
    ''' <summary>
    ''' Replaced whole by each update message. Status, Balance, RPL, Margin, OvernightUPL and
    ''' FeesAndCommissions are read from it, and DeInitialiseConnectionData overwrites its Status.
    ''' </summary>
    Private moUpdateMessage As New MsgAccountUpdate2
    Private mbSubscribed As Boolean = False
    Private WithEvents moPositions As PositionList
    Private moHost As Host
    Private mbHasOrders As Boolean = False
    ''' <summary>
    ''' Subscribe, Unsubscribe, a local disconnect and the resubscribe path in ProcessAccountDetails
    ''' clear this flag; only ProcessAccountComplete sets it. It gates the update events and is
    ''' passed to the position list with each position or order message.
    ''' </summary>
    Private mbComplete As Boolean = False
    ''' <summary>
    ''' Only ever raised, never lowered: ProcessOrderUpdate keeps the larger of this and the tick
    ''' count the position list returns.
    ''' </summary>
    Private mlLastUpdate As Long = 0 '# TickCount of last update from position
    ''' <summary>
    ''' Set by Subscribe and cleared by Unsubscribe. While false no UPL or warning calculation runs,
    ''' so UPL, PL, AvailableCash and the warning levels keep their last values.
    ''' </summary>
    Private mbEnableUPL As Boolean = False
    Private mdblUPL As Double      'Sum of converted position Unrealised PLs
    Private mdblUPLT As Double    'Sum of converted position Unrealised PLs calculated on a Traded Risk basis
    ''' <summary>
    ''' All three levels come from CalcPC, which clamps at 0 below but not at 100 above, so a loss
    ''' larger than its limit yields a value over 100.
    ''' </summary>
    Private miWarningPL As Integer          'Warning level 0-100% for Profit/Loss target reached
    Private miWarningLossLimit As Integer   'Warning level 0-100% for Loss Limit Reached
    Private miWarningMargin As Integer      'Warning level 0-100% for Margin at risk
    ''' <summary>
    ''' Used as the lock object unless the host runs in Host locking mode; see SyncRoot.
    ''' </summary>
    Private ReadOnly moSyncRoot As New Object

    Friend Sub New(ByVal poHost As Host, ByVal psAccountID As String, ByVal psAccount As String)
        moHost = poHost
        moAccountMessage.AccountID = psAccountID
        moAccountMessage.Account = psAccount

        ' The list is given both the host and this account so that positions can refer back to
        ' their owner.
        moPositions = New PositionList(moHost, Me)

    End Sub

    ''' <summary>
    ''' Order matters here. Completeness is set first, so handlers see Complete as True. UPL is
    ''' summed before AccountDetails and AccountUpdate, so those handlers read current totals.
    ''' Positions are completed before AccountComplete, so its subscribers find the positions
    ''' already processed.
    ''' </summary>
    Friend Sub ProcessAccountComplete()

        Try
            ' The Finally block tests the same mode, so the lock is released even when an event
            ' handler throws.
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessAccountComplete")

            mbComplete = True

            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Account::ProcessAccountComplete [" + moAccountMessage.Account + "] raising Events", "API")

            If mbEnableUPL Then CalculateUPL()

            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountComplete raising AccountDetails", "API")
            RaiseEvent AccountDetails(Me)

            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountComplete raising AccountUpdate", "API")
            RaiseEvent AccountUpdate(Me)

            moPositions.ProcessAccountComplete()

            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountComplete raising AccountComplete", "API")
            RaiseEvent AccountComplete(Me)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessAccountComplete")
        End Try

    End Sub

    Friend Sub ProcessAccountDetails(ByVal poMessage As MsgAccountDetails)

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessAccountDetails")

            ' The message is stored even before completion; only the events below wait for
            ' completeness.
            moAccountMessage = poMessage

            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Account::ProcessAccountDetails Account: " + moAccountMessage.Account + ", " + moAccountMessage.AccountID, "API")

            If mbComplete Then

                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountDetails raising AccountDetails", "API")
                RaiseEvent AccountDetails(Me)

                ' The stored update status is checked, not anything in the new details message, so
                ' this branch depends on an earlier update having reported NotAccessible.
                If moUpdateMessage.Status = AccountStatus.NotAccessible Then
                    '# Indicates that we (may) have just been granted permission for the account,
                    '# and so we need to resubscribe for the source to start sending data.
                    If Subscribed Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Account::ProcessAccountDetails Resubscribing to [{0}], EnableUPL: {1} due to Status=NotAccessible and received AccountDetails", moAccountMessage.AccountID, mbEnableUPL), "API")
                        ' Completeness is cleared so the resubscription's own completion raises
                        ' the full event sequence again. The host list is called directly because
                        ' Subscribe() would do nothing while mbSubscribed is already True, and it
                        ' would also count the account a second time.
                        mbComplete = False
                        moHost.Accounts.Subscribe(Me)
                    End If
                End If


                If mbEnableUPL Then
                    ' True asks every position to recompute its own UPL before summing, because
                    ' new details may change it. AccountUpdate follows only if the totals or a
                    ' warning level changed, unlike ProcessAccountUpdate, which always raises it.
                    If CalculateUPL(True) Then
                        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountDetails raising AccountUpdate", "API")
                        RaiseEvent AccountUpdate(Me)
                    End If
                End If

            End If
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessAccountDetails")
        End Try

    End Sub

    Friend Sub ProcessAccountUpdate(ByVal poMessage As MsgAccountUpdate2)

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessAccountUpdate")

            moUpdateMessage = poMessage

            If mbComplete Then

                ' No position recalculation here; the cached position UPLs are summed again, and
                ' the warning levels are recomputed against the new Balance, RPL and Margin.
                If mbEnableUPL Then CalculateUPL()

                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountUpdate raising AccountUpdate", "API")
                RaiseEvent AccountUpdate(Me)

                Select Case moUpdateMessage.Status
                    Case AccountStatus.NotAccessible
                        ' NotConnected has the same value. Position connection data is reset, but
                        ' completeness is kept so a later AccountDetails can resubscribe; a local
                        ' disconnect drops completeness in DeInitialiseConnectionData. The account
                        ' UPL totals and warning levels keep their last values.
                        moPositions.DeInitialiseConnectionData()
                End Select

            End If
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessAccountUpdate")
        End Try

    End Sub

    ''' <summary>
    ''' Notifications go out whether or not the account is complete, and even when it is not
    ''' subscribed.
    ''' </summary>
    Friend Sub ProcessAccountNotify(ByVal poMessage As MsgAccountNotify)
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Account::ProcessAccountNotify [{0}] Text: {1}", moAccountMessage.Account, poMessage.Text), "API")

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessAccountNotify")

            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::ProcessAccountNotify raising AccountNotify", "API")
            RaiseEvent AccountNotify(Me, poMessage.Text, poMessage.Important)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessAccountNotify")
        End Try

    End Sub

    Friend Function ProcessAccountPosition(ByVal poMessage As MsgAccountPosition2) As Position

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessAccountPosition")
            ' Completeness is passed down so the position list can treat snapshot data arriving
            ' before completion differently from live updates; the processed position is returned
            ' to the caller.
            Return moPositions.ProcessPosition(poMessage, mbComplete)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessAccountPosition")
        End Try

    End Function

    Friend Sub ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMulti)

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessOrderUpdate")

            ' Any order update marks the account as having orders; only a day change (via
            ' UpdateHasOrdersFills) can clear the flag.
            mbHasOrders = True
            Dim lTicks As Long = moPositions.ProcessOrderUpdate(poMessage, mbComplete)
            ' Example: a stored 5000 and a returned 4000 keep 5000, so LastUpdate never moves
            ' backwards.
            mlLastUpdate = Math.Max(mlLastUpdate, lTicks)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessOrderUpdate")
        End Try

    End Sub

    Friend Sub ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3)

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessOrderPerformance")
            moPositions.ProcessOrderPerformance(poMessage, mbComplete)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessOrderPerformance")
        End Try

    End Sub

    Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessOrderHistory")
            ' Unlike the order and performance paths, history is forwarded without the
            ' completeness flag.
            moPositions.ProcessOrderHistory(poMessage)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessOrderHistory")
        End Try

    End Sub

    Friend Sub ProcessAccountDayChange(ByVal poMessage As MsgAccountDayChange)

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::ProcessAccountDayChange")
            moPositions.ProcessDayChange(poMessage)
            ' Run after the day change because that processing may remove orders; this is the one
            ' place HasOrders can return to False.
            UpdateHasOrdersFills()
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::ProcessAccountDayChange")
        End Try

    End Sub

    ''' <summary>
    ''' Sums each position's USD-converted UPL and traded-risk UPL into the account totals, then
    ''' refreshes the warning levels. It returns True if either total or any warning level changed,
    ''' which callers use to decide whether to raise AccountUpdate.
    ''' </summary>
    Private Function CalculateUPL(Optional ByVal pbRecalcPositions As Boolean = False) As Boolean
        '# Recalculate unrealised PL for the account from constituent positions
        Dim bChanged As Boolean = False
        Dim dblUPL As Double, dblUPLT As Double
        Dim oPosition As Position

        For Each oPosition In moPositions
            If pbRecalcPositions Then oPosition.CalculateUPL()

            Select Case oPosition.Market.ContractType
                Case ContractType.CallOption, ContractType.MarginFX, ContractType.ProRata
                    '# Only net if in 2 different contract months
                    If oPosition.Net > 0 Then
                        dblUPL += Math.Max(0, oPosition.UPLUSD)
                        dblUPLT += Math.Max(0, oPosition.UPLTUSD)
                    ElseIf oPosition.Net < 0 Then
                        dblUPL += Math.Min(0, oPosition.UPLUSD)
                        dblUPLT += Math.Min(0, oPosition.UPLTUSD)
                    Else
                        dblUPL += oPosition.UPLUSD
                        dblUPLT += oPosition.UPLTUSD
                    End If
                ' Every other contract type adds its UPL unchanged whatever its net position.
                Case Else
                    dblUPL += oPosition.UPLUSD
                    dblUPLT += oPosition.UPLTUSD
            End Select
        Next oPosition

        ' An exact comparison of doubles, so any difference, however small, counts as a change.
        If dblUPL <> mdblUPL OrElse dblUPLT <> mdblUPLT Then
            mdblUPL = dblUPL
            mdblUPLT = dblUPLT
            bChanged = True
        End If

        ' CalcWarning is called first and so runs every time, because the levels also depend on
        ' balance, margin and fees, which can change while the UPL totals stay the same.
        bChanged = CalcWarning() Or bChanged

        CalculateUPL = bChanged

    End Function

    Public ReadOnly Property AccountID() As String
        Get
            AccountID = moAccountMessage.AccountID
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            ' Example: DisplayName "Main" and AccountName "ACC1" give "Main (ACC1)"; an empty or
            ' null DisplayName gives "ACC1".
            If String.IsNullOrEmpty(moAccountMessage.DisplayName) Then
                Description = moAccountMessage.AccountName
            Else
                Description = String.Format("{0} ({1})", moAccountMessage.DisplayName, moAccountMessage.AccountName)
            End If
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            AccountNumber = moAccountMessage.Account
        End Get
    End Property

    Public ReadOnly Property Enabled() As AccountEnabled
        Get
            Enabled = moAccountMessage.Enabled
        End Get
    End Property

    Public ReadOnly Property Deleted() As Boolean
        Get
            Deleted = moAccountMessage.Deleted
        End Get
    End Property

    Public ReadOnly Property MaxClipSize() As Integer
        Get
            MaxClipSize = moAccountMessage.MaxClipSize
        End Get
    End Property

    Public ReadOnly Property MaxPosition() As Integer
        Get
            MaxPosition = moAccountMessage.MaxPosition
        End Get
    End Property

    Public ReadOnly Property MaxAccountPosition() As Integer
        Get
            MaxAccountPosition = moAccountMessage.MaxAccountPosition
        End Get
    End Property

    Public ReadOnly Property StrategyMaxClipSize() As Integer
        Get
            StrategyMaxClipSize = moAccountMessage.StrategyMaxClipSize
        End Get
    End Property

    Public ReadOnly Property StrategyMaxPosition() As Integer
        Get
            StrategyMaxPosition = moAccountMessage.StrategyMaxPosition
        End Get
    End Property

    Public ReadOnly Property PreTradeDisabled() As Boolean
        Get
            PreTradeDisabled = moAccountMessage.PreTradeDisabled
        End Get
    End Property

    Public ReadOnly Property PositionRollover() As Boolean
        Get
            PositionRollover = moAccountMessage.PositionRollover
        End Get
    End Property

    Public ReadOnly Property PLRollover() As Boolean
        Get
            PLRollover = moAccountMessage.PLRollover
        End Get
    End Property

    Public ReadOnly Property MinBalance() As Double
        Get
            MinBalance = moAccountMessage.MinBalance
        End Get
    End Property

    Public ReadOnly Property MarginPC() As Integer
        Get
            MarginPC = moAccountMessage.MarginPC
        End Get
    End Property

    Public ReadOnly Property OvernightMarginPC() As Integer
        Get
            OvernightMarginPC = moAccountMessage.OvernightMarginPC
        End Get
    End Property

    Public ReadOnly Property LossLimit() As Double
        Get
            LossLimit = moAccountMessage.LossLimit
        End Get
    End Property

    Public ReadOnly Property DayLossLimit() As Double
        Get
            DayLossLimit = moAccountMessage.DayLossLimit
        End Get
    End Property

    Public ReadOnly Property LossLimitPC() As Integer
        Get
            LossLimitPC = moAccountMessage.LossLimitPC
        End Get
    End Property

    Public ReadOnly Property Status() As AccountStatus
        Get
            Status = moUpdateMessage.Status
        End Get
    End Property

    Public ReadOnly Property Balance() As Double
        Get
            Balance = moUpdateMessage.Balance
        End Get
    End Property

    Public ReadOnly Property PL() As Double
        Get
            ' Realised P/L comes from the server, and unrealised P/L is summed locally; with UPL
            ' disabled the second part stays at its last value.
            PL = moUpdateMessage.RPL + mdblUPL
        End Get
    End Property

    Public ReadOnly Property RPL() As Double
        Get
            RPL = moUpdateMessage.RPL
        End Get
    End Property

    Public ReadOnly Property UPL() As Double
        Get
            UPL = mdblUPL
        End Get
    End Property

    '# Return Overnight UPL
    Public ReadOnly Property OvernightUPL() As Double
        Get
            ' Taken from the server's update message rather than summed locally; CalcWarning
            ' subtracts it to get the intraday part of P/L.
            OvernightUPL = moUpdateMessage.OvernightUPL
        End Get
    End Property

    Public ReadOnly Property PLTrade() As Double
        Get
            '# Total P/L calculated on a Traded Risk basis
            PLTrade = moUpdateMessage.RPL + mdblUPLT
        End Get
    End Property

    Public ReadOnly Property UPLTrade() As Double
        Get
            '# Total Unrealised P/L calculated on a Traded Risk basis
            UPLTrade = mdblUPLT
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Margin = moUpdateMessage.Margin
        End Get
    End Property

    Public ReadOnly Property Positions() As PositionList
        Get
            Positions = moPositions
        End Get
    End Property

    Public ReadOnly Property HasOrders() As Boolean
        Get
            HasOrders = mbHasOrders
        End Get
    End Property

    Public ReadOnly Property AvailableCash() As Double
        Get
            ' Example: Balance 10000, RPL -500, UPL 200 and Margin 3000 give 6700. Fees are not
            ' subtracted here, though CalcWarning subtracts them.
            AvailableCash = moUpdateMessage.Balance + moUpdateMessage.RPL + mdblUPL - moUpdateMessage.Margin
        End Get
    End Property

    Public ReadOnly Property Subscribed() As Boolean
        Get
            Subscribed = mbSubscribed
        End Get
    End Property

    Public ReadOnly Property EnableUPL() As Boolean
        Get
            EnableUPL = mbEnableUPL
        End Get
    End Property

    Public ReadOnly Property Complete() As Boolean
        Get
            Complete = mbComplete
        End Get
    End Property

    Friend ReadOnly Property LastUpdate() As Long
        Get
            LastUpdate = mlLastUpdate
        End Get
    End Property

    Public ReadOnly Property OrderRouting() As Boolean
        Get
            OrderRouting = moAccountMessage.OrderRouting
        End Get
    End Property

    Public ReadOnly Property ActiveTimeStart() As String
        Get
            ActiveTimeStart = moAccountMessage.ActiveTimeStart
        End Get
    End Property

    Public ReadOnly Property ActiveTimeStop() As String
        Get
            ActiveTimeStop = moAccountMessage.ActiveTimeStop
        End Get
    End Property

    Public ReadOnly Property WarningThresholdPL() As Integer
        Get
            WarningThresholdPL = moAccountMessage.WarningThresholdPL
        End Get
    End Property

    Public ReadOnly Property WarningThresholdLossLimit() As Integer
        Get
            WarningThresholdLossLimit = moAccountMessage.WarningThresholdLossLimit
        End Get
    End Property

    Public ReadOnly Property WarningThresholdMargin() As Integer
        Get
            WarningThresholdMargin = moAccountMessage.WarningThresholdMargin
        End Get
    End Property

    ''' <summary>
    ''' Returns True if any of the three stored levels changed. Worked figures used below: Balance
    ''' 10000, MinBalance 2000, RPL -300, UPL -100 and fees 20 give a total P/L of -420, so the
    ''' P&amp;L level is CalcPC(420, 8000) = 5.25, which rounds to 5.
    ''' </summary>
    Private Function CalcWarning() As Boolean

        '
        'Calculates warning levels:-

        'PL
        'Return the loss of the current performance as a % of the
        'balance above the minimum balance

        'Loss Limit
        'Only triggers level if a loss limit has been set: return the
        'greater of the % loss against the loss limit and the % intraday
        'loss against the day loss limit, or the % loss against the loss
        'limit percentage of the balance above the minimum balance

        'Margin
        'Return the margin in use as a % of the balance above the minimum
        'balance plus the current P/L
        Dim bChanged As Boolean = False
        Dim dblPL As Double        'Total P/L
        Dim lngValue As Integer    'Scratch etc...
        Dim lngLossLimitA As Integer
        Dim lngLossLimitB As Integer
        Dim lngLossLimit2 As Integer
        Dim lngThisCalc As Integer

        '# Total Profit / Loss
        dblPL = moUpdateMessage.RPL + mdblUPL - moUpdateMessage.FeesAndCommissions

        '// P&L
        lngThisCalc = CalcPC(-dblPL, moUpdateMessage.Balance - moAccountMessage.MinBalance)
        If miWarningPL <> lngThisCalc Then
            miWarningPL = lngThisCalc
            bChanged = True
        End If

        '// Loss Limit
        If moAccountMessage.LossLimit > 0 Then
            ' A loss is passed as a positive amount. With LossLimit 1000 this gives CalcPC(420,
            ' 1000) = 42. The day figure drops OvernightUPL and excludes fees: with OvernightUPL
            ' -50 it is 350, against a DayLossLimit of 500 giving 70, so the larger value, 70, is
            ' kept.
            lngLossLimitA = CalcPC(-dblPL, moAccountMessage.LossLimit)
            ' DayLossLimit is only consulted when LossLimit is positive.
            lngLossLimitB = CalcPC(-(moUpdateMessage.RPL + mdblUPL - moUpdateMessage.OvernightUPL), moAccountMessage.DayLossLimit)
            lngLossLimit2 = Math.Max(lngLossLimitA, lngLossLimitB)
        Else
            lngLossLimit2 = 0
        End If
        If moAccountMessage.LossLimitPC > 0 Then
            ' Example: LossLimitPC 10 makes the limit 10% of 8000, which is 800; CalcPC(420, 800)
            ' = 52.5, which Convert.ToInt32 rounds to the even 52. The stored level is the larger
            ' of this and the loss-limit figure.
            lngValue = CalcPC(-dblPL, (moUpdateMessage.Balance - moAccountMessage.MinBalance) * moAccountMessage.LossLimitPC / 100.0R)
        Else
            lngValue = 0
        End If
        lngThisCalc = Math.Max(lngLossLimit2, lngValue)
        If miWarningLossLimit <> lngThisCalc Then
            miWarningLossLimit = lngThisCalc
            bChanged = True
        End If

        '// Margin
        lngThisCalc = CalcPC(moUpdateMessage.Margin, (moUpdateMessage.Balance - moAccountMessage.MinBalance) + dblPL)
        If miWarningMargin <> lngThisCalc Then
            miWarningMargin = lngThisCalc
            bChanged = True
        End If

        CalcWarning = bChanged

    End Function

    ''' <summary>
    ''' Gives pdblAmount as a whole percentage of pdblTotal. The total's sign is dropped and any
    ''' magnitude below 1 is raised to 1. A negative amount, such as a profit passed as -P/L,
    ''' returns 0. Values are capped at Int32.MaxValue before conversion, and Convert.ToInt32 rounds
    ''' halves to the even number. NaN input makes the conversion throw, and the Catch returns 0.
    ''' </summary>
    Private Function CalcPC(ByVal pdblAmount As Double, ByVal pdblTotal As Double) As Integer
        Dim dblPC As Double
        Try
            Dim dblTotal As Double = Math.Max(1, Math.Abs(pdblTotal))
            dblPC = pdblAmount / dblTotal * 100.0R
            CalcPC = Math.Max(0, Convert.ToInt32(Math.Min(dblPC, Convert.ToDouble(Int32.MaxValue))))
        Catch ex As Exception
            'Ignore errors...
            CalcPC = 0
        End Try
    End Function


    Public ReadOnly Property WarningPL() As Integer
        Get
            WarningPL = miWarningPL
        End Get
    End Property

    Public ReadOnly Property WarningLossLimit() As Integer
        Get
            WarningLossLimit = miWarningLossLimit
        End Get
    End Property

    Public ReadOnly Property WarningMargin() As Integer
        Get
            WarningMargin = miWarningMargin
        End Get
    End Property

    Public ReadOnly Property Firm() As String
        Get
            Firm = moAccountMessage.Firm
        End Get
    End Property

    Public ReadOnly Property Mode() As AccountMode
        Get
            Mode = moAccountMessage.Mode
        End Get
    End Property

    Public ReadOnly Property FeesAndCommissions() As Double
        Get
            FeesAndCommissions = moUpdateMessage.FeesAndCommissions
        End Get
    End Property

    Friend ReadOnly Property WideMarket() As Integer
        Get
            WideMarket = moAccountMessage.WideMarket
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Trim removes the separating space when either part is empty, so an account with no
        ' description shows just its number.
        ToString = String.Format("{0} {1}", AccountNumber, Description).Trim()
    End Function

    Public Sub Subscribe()
        ' The parameterless form always turns UPL calculation on.
        Subscribe(True)
    End Sub

    Public Sub Subscribe(ByVal pbEnableUPL As Boolean)
        ' Calls are ignored while already subscribed, so changing EnableUPL takes an Unsubscribe
        ' first. The performance count is raised once for each real subscription, balanced by
        ' Unsubscribe.
        If Not mbSubscribed Then
            mbSubscribed = True
            mbComplete = False
            mbEnableUPL = pbEnableUPL
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Account::Subscribe2 Subscribing to [{0}], EnableUPL: {1}", moAccountMessage.AccountID, pbEnableUPL), "API")
            moHost.Accounts.Subscribe(Me)
            moHost.Performance.IncrementAccountCount()
        End If
    End Sub

    Public Sub Unsubscribe()
        ' Clearing the flags leaves the UPL totals, warning levels and HasOrders at their last
        ' values.
        If mbSubscribed Then
            mbSubscribed = False
            mbComplete = False
            mbEnableUPL = False
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("Account::Unsubscribe Unsubscribing from " & moAccountMessage.AccountID, "API")
            moHost.Accounts.Unsubscribe(Me)
            moHost.Performance.DecrementAccountCount()
        End If
    End Sub

    ''' <summary>
    ''' A local disconnect: only a subscribed account gets its status forced and AccountUpdate
    ''' raised, but its positions are reset in every case.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()

        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Account::DeInitialiseConnectionData")

            If mbSubscribed Then
                ' Written into the stored update message, so Status reads NotConnected until the
                ' next update replaces the message.
                moUpdateMessage.Status = AccountStatus.NotConnected
                mbComplete = False
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::DeInitialiseConnectionData raising AccountUpdate", "API")
                RaiseEvent AccountUpdate(Me)
            End If

            moPositions.DeInitialiseConnectionData()
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Account::DeInitialiseConnectionData")
        End Try

    End Sub

    Private Sub moPositions_OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderAdded
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_OrderAdded raising OrderAdded", "API")
        RaiseEvent OrderAdded(Me, poPosition, poOrders)
    End Sub

    Private Sub moPositions_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade) Handles moPositions.OrderFill
        ' Fills are relayed straight through; unlike position updates they trigger no UPL
        ' recalculation here.
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_OrderFillLeg raising OrderFill", "API")
        RaiseEvent OrderFill(Me, poPosition, poOrder, poTrade)
    End Sub

    Private Sub moPositions_OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg) Handles moPositions.OrderFillLeg
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_OrderFillLeg raising OrderFillLeg", "API")
        RaiseEvent OrderFillLeg(Me, poPosition, poOrder, poTradeLeg)
    End Sub

    Private Sub moPositions_OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderRemoved
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_OrderRemoved raising OrderRemoved", "API")
        RaiseEvent OrderRemoved(Me, poPosition, poOrders)
    End Sub

    Private Sub moPositions_OrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderUpdate
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_OrderUpdate raising OrderUpdate", "API")
        RaiseEvent OrderUpdate(Me, poPosition, poOrders)
    End Sub

    Private Sub moPositions_PositionUpdate(ByVal poPosition As Position) Handles moPositions.PositionUpdate
        ' AndAlso skips the calculation entirely when UPL is disabled. When a change is found,
        ' AccountUpdate is raised before PositionUpdate, so position handlers see current account
        ' totals. The cached UPLs of the other positions are reused rather than recomputed.
        If mbEnableUPL AndAlso CalculateUPL() Then
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_PositionUpdate raising AccountUpdate", "API")
            RaiseEvent AccountUpdate(Me)
        End If
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_PositionUpdate raising PositonUpdate", "API")
        RaiseEvent PositionUpdate(Me, poPosition)
    End Sub

    Private Sub moPositions_OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderPerformance
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Account::moPositions_OrderPerformance raising OrderPerformance", "API")
        RaiseEvent OrderPerformance(Me, poPosition, poOrders)
    End Sub

    ''' <summary>
    ''' Every overload forwards to the position list. Double limit and stop arguments choose
    ''' price-based orders, and Integer arguments choose tick-based orders; because VB resolves
    ''' overloads by argument type, integer literals such as 100 land on the tick overloads. The
    ''' shorter forms fill in OpenClose None, an empty tag, 0 trail ticks, ActivationType None, an
    ''' empty activation value and no routing.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String) As Order
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double) As Order
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, DealingInstructions.OpenClose.None, "", 0, DealingInstructions.ActivationType.None, "", Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double) As Order
        ' The stop price defaults to 0.0 when only a limit price is given.
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, 0.0R, DealingInstructions.OpenClose.None, "", 0, DealingInstructions.ActivationType.None, "", Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String) As Order
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer) As Order
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, DealingInstructions.OpenClose.None, "", 0, DealingInstructions.ActivationType.None, "", Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer) As Order
        ' The stop offset defaults to 0 ticks when only a limit offset is given.
        Return moPositions.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, 0, DealingInstructions.OpenClose.None, "", 0, DealingInstructions.ActivationType.None, "", Nothing, Nothing)
    End Function
    ''' <summary>
    ''' This and the three functions below return batch objects from the position list for the given
    ''' market; nothing is sent by these calls themselves.
    ''' </summary>
    Public Function SubmitOrders(ByVal poMarket As Market) As OrderList.Submission
        SubmitOrders = moPositions.SubmitOrders(poMarket)
    End Function
    Public Function ReviseOrders(ByVal poMarket As Market) As OrderList.Revision
        ReviseOrders = moPositions.ReviseOrders(poMarket)
    End Function
    Public Function PullOrders(ByVal poMarket As Market) As OrderList.Pull
        PullOrders = moPositions.PullOrders(poMarket)
    End Function
    Public Function RequestStatusOrders(ByVal poMarket As Market) As OrderList.StatusRequest
        RequestStatusOrders = moPositions.RequestStatusOrders(poMarket)
    End Function

    Private Sub UpdateHasOrdersFills()

        Dim bHasOrders As Boolean = False
        ' In TreeBeneath mode the position list's lock is taken, not this account's lock.
        Dim bDoEvents As Boolean = (moHost.Locking = Host.LockingMode.TreeBeneath)

        Try
            If bDoEvents Then moPositions.EnterLock("Account::UpdateHasOrdersFills")

            ' The loop stops at the first position with any orders; an empty list leaves the
            ' result False.
            For Each oPosition As Position In moPositions
                bHasOrders = (oPosition.Orders.Count > 0)
                If bHasOrders Then Exit For
            Next
        Finally
            If bDoEvents Then moPositions.ExitLock("Account::UpdateHasOrdersFills")
        End Try

        '# Assign after we've given up the moPositions locks
        mbHasOrders = bHasOrders

    End Sub


    Public ReadOnly Property SyncRoot() As Object
        Get
            ' Host mode makes every account share the host's lock object, so locking one account
            ' blocks all of them; any other mode gives each account its own.
            If moHost.Locking = Host.LockingMode.Host Then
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
    ''' Monitor.Enter is reentrant on one thread, which lets a Process method's lock nest with a
    ''' caller's. Each call must be matched by ExitLock on the same thread, and SyncRoot must
    ''' resolve to the same object at both ends.
    ''' </summary>
    Public Sub EnterLock(psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then

            Trace.WriteLine(String.Format("Account::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")

            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Enter(SyncRoot)

            ' With lock tracing on, the wait for the monitor is logged under the "Warning"
            ' category when it exceeds 1 ms, otherwise under "API".
            Trace.WriteLine(String.Format("Account::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))

        Else
            System.Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' Monitor.Exit needs the calling thread to own the lock on SyncRoot, so this must follow a
    ''' matching EnterLock on the same thread.
    ''' </summary>
    Public Sub ExitLock(psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then

            Trace.WriteLine(String.Format("Account::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")

            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Exit(SyncRoot)

            Trace.WriteLine(String.Format("Account::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))

        Else
            System.Threading.Monitor.Exit(SyncRoot)
        End If
    End Sub

End Class
