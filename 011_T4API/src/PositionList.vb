' Keeps one Position per market for an account, keyed by MarketID, and creates each Position the
' first time a lookup, message or order call names its market. Incoming account messages are
' routed by their MarketID to the matching Position, and order requests go to that Position or its
' order list. On creation, each Position's events are wired to private handlers that trace and
' re-raise them, so one subscriber to this list hears about all markets. Locking follows the
' host's mode: in TreeBeneath mode each message method holds this list's monitor for the whole
' call. In Host mode SyncRoot switches to the host's own lock.
Option Explicit On

Imports T4.Messages

Public Class PositionList
    Implements System.Collections.ICollection

    'PositionList events
    Friend Event PositionUpdate(ByVal poPosition As Position)                                   '# PositionUpdate event  
    Friend Event OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)               '# OrderAdded event
    Friend Event OrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)              '# OrderUpdate event
    Friend Event OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)             '# OrderRemoved event
    Friend Event OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)                  '# OrderFill event
    Friend Event OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)               '# OrderFillLeg event
    Friend Event OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)         '# OrderPerformance event

    ''' <summary>
    ''' Holds the positions both by insertion index (for Item(Integer)) and by MarketID; the code in
    ''' this class only adds entries and never removes them.
    ''' </summary>
    Dim moHA As New HashArrayList
    ''' <summary>
    ''' The account and host are handed to every Position this list creates; the host also decides
    ''' the locking mode and supplies the market data.
    ''' </summary>
    Dim moAccount As Account
    Dim moHost As Host

    Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account)
        moAccount = poAccount
        moHost = poHost
    End Sub


    Default Public ReadOnly Property Item(ByVal index As Integer) As Position
        Get
            Return moHA(index)
        End Get
    End Property

    '# Return a position from its MarketID
    Default Public ReadOnly Property Item(ByVal MarketID As String) As Position
        Get
            ' Unlike Contains, this goes through GetPosition, so asking for a market with no
            ' position creates, stores and wires a new one instead of returning Nothing.
            Return GetPosition(MarketID)
        End Get
    End Property

    '# Returns a position from a Market Object
    Default Public ReadOnly Property Item(ByVal poMarket As Market) As Position
        Get
            ' Behaves like the MarketID lookup; poMarket must not be Nothing, since its MarketID
            ' is read first.
            Return GetPosition(poMarket.MarketID)
        End Get
    End Property

    '# Tests the position exists, for a given MarketID
    Public Function Contains(ByVal MarketID As String) As Boolean

        ' Only checks the key and creates no Position, so call this before an Item lookup to avoid
        ' adding one.
        Return moHA.Contains(MarketID)

    End Function

    '# Returns the number of positions in the account
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count

        Get
            Return moHA.Count
        End Get

    End Property

    '# Gets the iterator for the positions in the account
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Dim oIEnumerator As System.Collections.IEnumerator

        oIEnumerator = moHA.GetEnumerator
        Return oIEnumerator

    End Function

    Public Function Clone() As System.Collections.Hashtable

        Return moHA.CloneHash

    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

        moHA.CopyTo(array, index)

    End Sub

    ''' <summary>
    ''' Reports False because these collection members take no lock themselves; a caller enumerating
    ''' from another thread should hold EnterLock or SyncRoot around the loop.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized

        Get
            Return False
        End Get

    End Property

    '# Process AcccountPosition
    Friend Function ProcessPosition(ByVal poMessage As MsgAccountPosition2, ByVal pbAccountComplete As Boolean) As Position
        Try
            ' The lock is taken only in TreeBeneath mode; in other modes callers serialise these
            ' calls themselves. The Finally re-reads the mode, so ExitLock pairs with EnterLock
            ' only while the mode stays the same for the whole call.
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::ProcessPosition")
            End If

            Dim oPosition As Position
            ' The first message for a market creates its Position here and fills it on the next
            ' line. Under TreeBeneath, GetPosition locks the same monitor again, which Monitor
            ' allows on the owning thread.
            oPosition = GetPosition(poMessage.MarketID)

            oPosition.ProcessPosition(poMessage, pbAccountComplete)
            Return oPosition
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::ProcessPosition")
            End If
        End Try
    End Function

    '# Process AcccountComplete
    Friend Sub ProcessAccountComplete()
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::ProcessAccountComplete")
            End If

            Dim oPosition As Position

            '# Find the Position to process the position for
            For Each oPosition In moHA
                ' Every stored Position gets the call in enumeration order, and with no positions
                ' the loop does nothing. In TreeBeneath mode the lock covers the whole loop, and
                ' GetPosition needs that same lock to add, so no Position can be added while the
                ' loop runs.
                oPosition.ProcessAccountComplete()
            Next
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::ProcessAccountComplete")
            End If
        End Try
    End Sub

    '# Process position message
    Friend Sub ProcessDayChange(ByVal poMessage As MsgAccountDayChange)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::ProcessDayChange")
            End If

            Dim oPosition As Position
            ' A day change for an unseen market also creates its Position before forwarding.
            oPosition = GetPosition(poMessage.MarketID)

            oPosition.ProcessDayChange(poMessage)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::ProcessDayChange")
            End If
        End Try
    End Sub


    '# Process position message
    Friend Function ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMulti, ByVal pbAccountComplete As Boolean) As Long
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::ProcessOrderUpdate")
            End If

            Dim oPosition As Position
            oPosition = GetPosition(poMessage.MarketID)

            ' Returns whatever the Position's ProcessOrderUpdate returns; the Finally still
            ' releases the lock after that value is computed.
            Return oPosition.ProcessOrderUpdate(poMessage, pbAccountComplete)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::ProcessOrderUpdate")
            End If
        End Try
    End Function

    '# Process position message
    Friend Sub ProcessOrderPerformance(ByVal poMessage As MsgOrderPerformance3, ByVal pbAccountComplete As Boolean)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::ProcessOrderPerformance")
            End If

            Dim oPosition As Position
            oPosition = GetPosition(poMessage.MarketID)

            oPosition.ProcessOrderPerformance(poMessage, pbAccountComplete)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::ProcessOrderPerformance")
            End If
        End Try
    End Sub

    '# Process position message
    Friend Sub ProcessOrderHistory(ByVal poMessage As MsgOrderHistory2)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::ProcessOrderHistory")
            End If

            Dim oPosition As Position
            oPosition = GetPosition(poMessage.MarketID)

            oPosition.ProcessOrderHistory(poMessage)
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::ProcessOrderHistory")
            End If
        End Try
    End Sub

    '# Get a Position for a MarketID
    Private Function GetPosition(ByVal psMarketID As String) As Position

        ' The first lookup runs without the lock, so the common case of an existing Position costs
        ' no locking.
        GetPosition = moHA.Item(psMarketID)
        If GetPosition Is Nothing Then
            Try
                ' The lock is taken whatever the locking mode, because two threads can both miss
                ' above. The second lookup inside it ensures only one of them creates the
                ' Position. Monitor is re-entrant, so a caller already holding it in TreeBeneath
                ' mode re-enters rather than blocks.
                EnterLock("PositionList::GetPosition")

                '# Check Again as things may have changed
                GetPosition = moHA.Item(psMarketID)

                '# Cerate a new position
                If GetPosition Is Nothing Then
                    ' The new Position is bound to the host's market entry for this MarketID, the
                    ' owning account and the host.
                    GetPosition = New Position(moHost.MarketData.Markets(psMarketID), moAccount, moHost)
                    ' Stored under the MarketID string, the same key that Contains and the lookups
                    ' use.
                    moHA.Add(GetPosition, psMarketID)

                    ' Handlers are attached only here, when the Position is created, so each
                    ' Position's events reach this list once; all seven Position events are
                    ' forwarded.
                    AddHandler GetPosition.OrderAdded, AddressOf OrderAddedHandler
                    AddHandler GetPosition.OrderFill, AddressOf OrderFillHandler
                    AddHandler GetPosition.OrderFillLeg, AddressOf OrderFillLegHandler
                    AddHandler GetPosition.OrderRemoved, AddressOf OrderRemovedHandler
                    AddHandler GetPosition.OrderUpdate, AddressOf OrderUpdateHandler
                    AddHandler GetPosition.PositionUpdate, AddressOf PositionUpdateHandler
                    AddHandler GetPosition.OrderPerformance, AddressOf OrderPerformanceHandler

                End If
            Finally
                ExitLock("PositionList::GetPosition")
            End Try

        End If

    End Function

    ''' <summary>
    ''' Forwards to every stored Position; the positions themselves stay in the list, so later
    ''' messages find the same objects.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("PositionList::DeInitialiseConnectionData")
            End If

            Dim oPosition As Position
            '# Find the Position to process the position for
            For Each oPosition In moHA
                oPosition.DeInitialiseConnectionData()
            Next
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("PositionList::DeInitialiseConnectionData")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each handler writes a trace line when the events switch is verbose, then re-raises the
    ''' Position's arguments unchanged. Subscribers to this list therefore see the same Position,
    ''' order lists, trades and legs the Position raised.
    ''' </summary>
    Private Sub PositionUpdateHandler(ByVal poPosition As Position)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::PositionUpdateHandler raising PositionUpdate", "API")
        RaiseEvent PositionUpdate(poPosition)
    End Sub

    Private Sub OrderAddedHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::OrderAddedHandler raising OrderAdded", "API")
        RaiseEvent OrderAdded(poPosition, poOrders)
    End Sub

    Private Sub OrderUpdateHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::OrderUpdateHandler raising OrderUpdate", "API")
        RaiseEvent OrderUpdate(poPosition, poOrders)
    End Sub

    Private Sub OrderRemovedHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::OrderRemovedHandler raising OrderRemoved", "API")
        RaiseEvent OrderRemoved(poPosition, poOrders)
    End Sub

    Private Sub OrderFillHandler(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::OrderFillHandler raising OrderFill", "API")
        RaiseEvent OrderFill(poPosition, poOrder, poTrade)
    End Sub

    Private Sub OrderFillLegHandler(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::OrderFillLegHandler raising OrderFilleg", "API")
        RaiseEvent OrderFillLeg(poPosition, poOrder, poTradeLeg)
    End Sub

    Private Sub OrderPerformanceHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then System.Diagnostics.Trace.WriteLine("PositionList::OrderPerformanceHandler raising OrderPerformance", "API")
        RaiseEvent OrderPerformance(poPosition, poOrders)
    End Sub

    '# Create a new Order, Reports it IF a new order has been created.
    '# If an existing order has been modified, the Order will be reported through the OrderUpdate event
    '# AS WELL
    Friend Function SubmitNewOrder(ByVal poMarket As Market, _
                                    ByVal penBuySell As BuySell, _
                                    ByVal penPriceType As PriceType, _
                                    ByVal penTimeType As TimeType, _
                                    ByVal piVolume As Integer, _
                                    ByVal pdblLimitPrice As Double, _
                                    ByVal pdblStopPrice As Double, _
                                    ByVal penOpenClose As OpenClose, _
                                    ByVal psTag As String, _
                                    ByVal piTrailTicks As Integer, _
                                    ByVal penActivationType As ActivationType, _
                                    ByVal psActivationValue As String, _
                                    ByVal poUserRouting As OrderList.UserRouting, _
                                    ByVal poAccountRouting As OrderList.AccountRouting) As Order

        Dim oPosition As Position

        ' Creates the Position if the market has none yet, then passes every argument except the
        ' market through; in this overload limit and stop are prices held as Double.
        oPosition = GetPosition(poMarket.MarketID)

        Return oPosition.SubmitNewOrder(penBuySell, penPriceType, penTimeType, _
                                        piVolume, pdblLimitPrice, pdblStopPrice, _
                                        penOpenClose, psTag, piTrailTicks, penActivationType, _
                                        psActivationValue, poUserRouting, poAccountRouting)

    End Function

    '# Create a new Order, Reports it IF a new order has been created.
    '# If an existing order has been modified, the Order will be reported through the OrderUpdate event
    '# AS WELL
    Friend Function SubmitNewOrder(ByVal poMarket As Market, _
                                    ByVal penBuySell As BuySell, _
                                    ByVal penPriceType As PriceType, _
                                    ByVal penTimeType As TimeType, _
                                    ByVal piVolume As Integer, _
                                    ByVal piLimitTicks As Integer, _
                                    ByVal piStopTicks As Integer, _
                                    ByVal penOpenClose As OpenClose, _
                                    ByVal psTag As String, _
                                    ByVal piTrailTicks As Integer, _
                                    ByVal penActivationType As ActivationType, _
                                    ByVal psActivationValue As String, _
                                    ByVal poUserRouting As OrderList.UserRouting, _
                                    ByVal poAccountRouting As OrderList.AccountRouting) As Order

        Dim oPosition As Position

        ' Differs from the overload above only in taking limit and stop as Integer tick counts.
        ' Visual Basic picks this overload when both are passed as Integer, so a call passing 5
        ' and 0 for them submits 5 ticks, not a limit price of 5.
        oPosition = GetPosition(poMarket.MarketID)

        Return oPosition.SubmitNewOrder(penBuySell, penPriceType, penTimeType, _
                                        piVolume, piLimitTicks, piStopTicks, _
                                        penOpenClose, psTag, piTrailTicks, _
                                        penActivationType, psActivationValue, _
                                        poUserRouting, poAccountRouting)

    End Function

    Friend Function SubmitOrders(ByVal poMarket As Market) As OrderList.Submission

        ' Each of these four calls gets or creates the market's Position and returns the batch
        ' object from its order list; no lock is held beyond GetPosition's creation lock.
        Return GetPosition(poMarket.MarketID).Orders.SubmitOrders()

    End Function

    Friend Function ReviseOrders(ByVal poMarket As Market) As OrderList.Revision

        Return GetPosition(poMarket.MarketID).Orders.ReviseOrders()

    End Function

    Friend Function PullOrders(ByVal poMarket As Market) As OrderList.Pull

        Return GetPosition(poMarket.MarketID).Orders.PullOrders()

    End Function

    Friend Function RequestStatusOrders(ByVal poMarket As Market) As OrderList.StatusRequest

        Return GetPosition(poMarket.MarketID).Orders.RequestStatusOrders()

    End Function

    Private ReadOnly moSyncRoot As New Object()
    ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            ' In Host mode the host's own lock object is used, so locking this list also blocks
            ' everything else locked on the host; in every other mode the list uses its private
            ' lock object.
            If moHost.Locking = Host.LockingMode.Host Then
                Return moHost.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property

    Public Sub EnterLock()
        ' The untagged forms pass an empty tag, which only affects trace output.
        EnterLock("")
    End Sub

    Public Sub EnterLock(ByVal psTag As String)
        ' With lock tracing verbose, a line is written before and after Monitor.Enter and the wait
        ' is timed. A wait over 1 ms is logged under the Warning category instead of API; for
        ' example, a 3 ms wait is traced as Warning.
        If goSwitchTrace_Locks.TraceVerbose = True Then
            System.Diagnostics.Trace.WriteLine(System.String.Format("{0}::{1} Thread [{2}, {3}] Tag [{4}] Entering Lock", "PositionList", "EnterLock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")
            Dim oPerfTimer As New PerformanceTimer(True)
            ' SyncRoot is read on each call, so the object locked depends on the host's locking
            ' mode at that moment.
            System.Threading.Monitor.Enter(SyncRoot)
            System.Diagnostics.Trace.WriteLine(System.String.Format("{0}::{1} Thread [{2}, {3}] Tag [{4}] Entered Lock, wait: {5}ms", "PositionList", "EnterLock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, CInt(oPerfTimer.StopMilliseconds)), IIf(CInt(oPerfTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    Public Sub ExitLock(ByVal psTag As String)
        ' Times the Monitor.Exit call itself and traces it like EnterLock, with the same 1 ms
        ' Warning threshold.
        If goSwitchTrace_Locks.TraceVerbose = True Then
            System.Diagnostics.Trace.WriteLine(System.String.Format("{0}::{1} Thread [{2}, {3}] Tag [{4}] Exiting Lock", "PositionList", "ExitLock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")
            Dim oPerfTimer As New PerformanceTimer(True)
            ' Exit must target the object Enter used. Both read SyncRoot, so the host's locking
            ' mode must not change while the lock is held, or Monitor.Exit throws for a lock this
            ' thread does not own.
            System.Threading.Monitor.Exit(SyncRoot)
            System.Diagnostics.Trace.WriteLine(System.String.Format("{0}::{1} Thread [{2}, {3}] Tag [{4}] Exited Lock, wait: {5}ms", "PositionList", "ExitLock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, CInt(oPerfTimer.StopMilliseconds)), IIf(CInt(oPerfTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Exit(SyncRoot)
        End If
    End Sub

End Class
