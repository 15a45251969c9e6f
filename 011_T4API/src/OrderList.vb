' Holds the orders of one account in one market, each stored under its UniqueID. It turns incoming
' order messages into changes on those orders and into batched events for listeners. Messages from
' the receive thread pass through the Process methods, which find or create orders and let each
' Order apply its own change. The touched orders are gathered into UpdateList batches, which are
' raised as OrderAdded, OrderUpdate, OrderRemoved or OrderPerformance. Outgoing work runs the
' other way: the nested Submission, Revision, Pull and StatusRequest builders gather up to 16
' orders, have each order write itself into one message, and send it through SendMessage to the
' host. Locking goes through SyncRoot, whose object depends on the host's locking mode, and the
' Process methods take the lock themselves only in TreeBeneath mode.
Imports System.Threading

Public Class OrderList
    Implements ICollection

    ''' <summary>
    ''' Cap on orders per outgoing message, shared by all four batch builders through their
    ''' MaxBatchOrders fields; with auto-send on, adding a 17th order first sends the 16 already
    ''' queued and starts a new batch.
    ''' </summary>
    Private Const mciMaxBatchOrders As Integer = 16

    Private moHost As Host
    Private moMarket As Market
    Private moAccount As Account
    ''' <summary>
    ''' Every order of this list, reachable both by UniqueID and by position; the indexers, Count,
    ''' Contains, enumeration and copying all read this one store.
    ''' </summary>
    Private moHA As New HashArrayList

    ''' <summary>
    ''' Lock object returned by SyncRoot whenever the host is not in Host locking mode, so each list
    ''' can then be locked on its own.
    ''' </summary>
    Private ReadOnly moSyncRoot As New Object

#Region "Events"
    ''' <summary>
    ''' Collection events carry an UpdateList so one event can report many orders; the two fill
    ''' events carry a single order with its trade or trade leg.
    ''' </summary>
    Friend Event OrderAdded(ByVal poList As OrderList, ByVal poOrders As UpdateList)
    Friend Event OrderUpdate(ByVal poList As OrderList, ByVal poOrders As UpdateList)
    Friend Event OrderRemoved(ByVal poList As OrderList, ByVal poOrders As UpdateList)
    Friend Event OrderFill(ByVal poList As OrderList, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    Friend Event OrderFillLeg(ByVal poList As OrderList, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    Friend Event OrderPerformance(ByVal poList As OrderList, ByVal poOrders As UpdateList)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The account and market supply the IDs stamped on outgoing batch messages and on the
    ''' UpdateLists built here; the host is used for sending, locking mode and message-version
    ''' support.
    ''' </summary>
    Friend Sub New(ByVal poAccount As Account, ByVal poMarket As Market, ByVal poHost As Host)
        MyBase.New()
        moHost = poHost
        moAccount = poAccount
        moMarket = poMarket
    End Sub
#End Region

#Region "Processing"
    ' called by OrderLink to have contents sent
    Friend Sub SendMessage(ByVal poMessage As T4.Messages.Message)
        ' used by OrderLink thread
        moHost.SendMessage(poMessage, False)
    End Sub
    ''' <summary>
    ''' Hands a history message to the order with the message's UniqueID; any exception is traced
    ''' and not rethrown, so the receive thread carries on, and the lock, if taken, is still
    ''' released in Finally.
    ''' </summary>
    Friend Sub ProcessOrderHistory(ByVal poMessage As T4.Messages.MsgOrderHistory2)
        ' used by recovery (receive) thread
        Try
            ' Only TreeBeneath mode makes these methods lock the list themselves; in other modes
            ' no lock is taken here.
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("OrderList::ProcessOrderHistory")
            End If

            Dim loOrder As Order = Me.Item(poMessage.UniqueID)
            loOrder.ProcessOrderHistory(poMessage)
        Catch ex As Exception
            ' Logged only when the error trace switch is on; otherwise the failure passes
            ' silently.
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("OrderList::ProcessOrderHistory Error: {0}", ex.ToString), "Error")

        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("OrderList::ProcessOrderHistory")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies one multi-update message and returns the largest order Time, in ticks, among orders
    ''' created or touched, or 0 when none were. Orders created here are stored without events. Add
    ''' and update events are raised only once the account is complete, except that a failure in the
    ''' batch forces the update event.
    ''' </summary>
    Friend Function ProcessOrderUpdate(ByVal poMessage As T4.Messages.MsgOrderUpdateMulti, ByVal pbAccountComplete As Boolean) As Long
        ' used by recovery (receive) thread
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("OrderList::ProcessOrderUpdate")
            End If
            ' The whole incoming message is serialised to XML only when verbose tracing is on.
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order updates: {0}", poMessage.ToXML), "API")

            ' use max time found 
            Dim llMaxTicks As Long = 0

            ' Two separate batches: loUpdate for existing orders that changed and loAdds for
            ' orders created from this message; both take the message's Historical flag.
            Dim loUpdate As New UpdateList(poMessage.AccountID, poMessage.MarketID)
            loUpdate.Historical = poMessage.Historical

            Dim loAdds As New UpdateList(poMessage.AccountID, poMessage.MarketID)
            loAdds.Historical = poMessage.Historical


            ' Order handlers may append entries to this outgoing performance message; it is sent
            ' only if at least one entry was added.
            Dim loPerformance As New T4.Messages.MsgOrderPerformance3

            loPerformance.AccountID = poMessage.AccountID
            loPerformance.MarketID = poMessage.MarketID

            ' Set when any OrderFailed is seen, so the update event is raised even before the
            ' account is complete.
            Dim lbSendLimit As Boolean = False

            ' Example: A (OrderUpdate, unknown ID), B (OrderTrade, known ID) and C (OrderStatus,
            ' unknown ID) give one new order in loAdds, one order in loUpdate and a warning for C.
            For liIndex As Integer = 0 To poMessage.Count - 1
                ' process message 
                Dim loMessage As T4.Messages.MsgOrderUpdateBase = poMessage(liIndex)

                ' find order
                Dim loOrder As Order = Me.Item(loMessage.UniqueID)

                ' An unknown UniqueID can only be created from a full OrderUpdate; any other
                ' message type for it cannot build an order and is traced and dropped.
                If loOrder Is Nothing Then
                    ' do we create? are we allowed?, if we can't, is this an issue (can we get a non account complete update?)
                    If loMessage.MessageType = T4.Messages.MessageType.OrderUpdate Then
                        ' create
                        loOrder = New Order(moHost, Me, CType(loMessage, T4.Messages.MsgOrderUpdate))
                        ' False suppresses Add's own one-order OrderAdded event; new orders are
                        ' reported together through loAdds below.
                        Me.Add(loOrder, False)
                        loAdds.Add(loOrder)
                        ' llMaxTicks keeps the largest Time seen, e.g. order times of 100, 250 and
                        ' 180 ticks return 250.
                        llMaxTicks = Math.Max(llMaxTicks, loOrder.Time.Ticks)
                    Else
                        ' The dropped message is not counted in either batch and does not affect
                        ' the returned ticks.
                        If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order not found and not a complete update: {0}", loMessage.UniqueID), "Warning")
                    End If

                Else
                    ' Each message type goes to its own Order handler; a type not listed changes
                    ' nothing, yet the order is still counted as updated below.
                    Select Case loMessage.MessageType
                        Case T4.Messages.MessageType.OrderUpdate
                            loOrder.ProcessOrderUpdate(loMessage, loPerformance)
                        Case T4.Messages.MessageType.OrderFailed
                            loOrder.ProcessOrderFailed(loMessage, loPerformance)
                            lbSendLimit = True
                        Case T4.Messages.MessageType.OrderStatus
                            loOrder.ProcessOrderStatus(loMessage, loPerformance)
                        Case T4.Messages.MessageType.OrderTrade
                            loOrder.ProcessOrderTrade(loMessage, loPerformance)
                        Case T4.Messages.MessageType.OrderTradeLeg
                            loOrder.ProcessOrderTradeLeg(loMessage, loPerformance)
                    End Select

                    ' UpdateList.Add ignores a repeated UniqueID, so several messages for one
                    ' order give a single entry.
                    loUpdate.Add(loOrder)
                    llMaxTicks = Math.Max(llMaxTicks, loOrder.Time.Ticks)
                End If
            Next

            If loAdds.Count > 0 Then
                ' Before the account is complete, new orders are stored silently;
                ' ProcessAccountComplete later announces the whole list in one OrderAdded.
                If pbAccountComplete Then
                    ' raise an event
                    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::ProcessOrderUpdate raising OrderAdded", "API")
                    RaiseEvent OrderAdded(Me, loAdds)
                End If
            End If

            If loUpdate.Count > 0 Then
                ' Changes to existing orders are held back until the account is complete, unless a
                ' failure arrived in this same batch.
                If pbAccountComplete Or lbSendLimit Then
                    ' raise an event
                    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::ProcessOrderUpdate raising OrderUpdate", "API")
                    RaiseEvent OrderUpdate(Me, loUpdate)
                End If
            End If

            If loPerformance.Count > 0 Then
                ' The performance reply is sent on a thread-pool thread, so this method returns
                ' and releases its lock without waiting for the send.
                ThreadPool.QueueUserWorkItem(AddressOf SendOrderPerformanceImp, loPerformance)
            End If

            ' The Return sits inside Try, so the Finally below still releases the lock.
            Return llMaxTicks
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("OrderList::ProcessOrderUpdate")
            End If
        End Try
    End Function
    ''' <summary>
    ''' Thread-pool callback; the state is the MsgOrderPerformance3 queued in ProcessOrderUpdate,
    ''' assigned back through an implicit conversion.
    ''' </summary>
    Private Sub SendOrderPerformanceImp(ByVal state As Object)
        Dim loPerformance As T4.Messages.MsgOrderPerformance3 = state
        SendMessage(loPerformance)
    End Sub
    ''' <summary>
    ''' Applies a performance message to the orders it names; IDs not held here are skipped, and an
    ''' order joins the batch only when its own handler returns True.
    ''' </summary>
    Friend Sub ProcessOrderPerformance(ByVal poMessage As T4.Messages.MsgOrderPerformance3, ByVal pbAccountComplete As Boolean)
        ' used by recovery (receive) thread
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("OrderList::ProcessOrderPerformance")
            End If
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("OrderList::ProcessOrderPerformance Orders: {0}", poMessage.ToXML), "API")

            Dim loUpdate As New UpdateList(poMessage.AccountID, poMessage.MarketID)
            ' Performance batches are always reported as non-historical, whatever the source
            ' message says.
            loUpdate.Historical = False

            For liIndex As Integer = 0 To poMessage.Count - 1
                Dim loPerformance As T4.Messages.MsgOrderPerformance3.Order = poMessage(liIndex)

                ' find order
                Dim loOrder As Order = Me.Item(loPerformance.UniqueID)

                ' Unlike ProcessOrderUpdate, an unknown ID here is neither created nor traced.
                If loOrder IsNot Nothing Then
                    If loOrder.ProcessOrderPerformance(poMessage, loPerformance) Then
                        loUpdate.Add(loOrder)
                    End If
                End If
            Next

            If loUpdate.Count > 0 Then
                ' As with order updates, the event is raised only once the account is complete.
                If pbAccountComplete Then
                    ' raise an event
                    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::ProcessOrderPerformance raising OrderPerformance", "API")
                    RaiseEvent OrderPerformance(Me, loUpdate)
                End If
            End If
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("OrderList::ProcessOrderPerformance")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reports every order now held as one OrderAdded batch, announcing the orders that
    ''' ProcessOrderUpdate stored without events while the account was loading.
    ''' </summary>
    Friend Sub ProcessAccountComplete()
        ' used by recovery (receive) thread
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("OrderList::ProcessAccountComplete")
            End If
            ' post an update
            Dim loUpdate As New UpdateList(moAccount.AccountID, moMarket.MarketID)
            ' This batch is always marked Historical, and it uses the list's own account and
            ' market IDs.
            loUpdate.Historical = True

            ' Walks by position through the indexer; on an empty list no event is raised.
            For liIndex As Integer = 0 To moHA.Count - 1
                ' process message 
                Dim loOrder As Order = Me.Item(liIndex)
                loUpdate.Add(loOrder)
            Next

            If loUpdate.Count > 0 Then
                ' raise an event
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::ProcessAccountComplete raising OrderAdded", "API")
                RaiseEvent OrderAdded(Me, loUpdate)
            End If
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("OrderList::ProcessAccountComplete")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Removes orders that are no longer working and whose trade date falls before the message's,
    ''' then reports them in one OrderRemoved event.
    ''' </summary>
    Friend Sub ProcessDayChange(ByVal poMessage As T4.Messages.MsgAccountDayChange)
        ' used by recovery (receive) thread
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("OrderList::ProcessDayChange")
            End If
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("OrderList::ProcessDayChange: {0}", poMessage.ToXML), "API")

            Dim loUpdate As New UpdateList(poMessage.AccountID, poMessage.MarketID)

            ' Walks backwards because entries are removed by index; going forward, removing index
            ' 2 of 5 would shift the old index 3 into 2 and skip it.
            For liIndex As Integer = moHA.Count - 1 To 0 Step -1
                ' process message 
                Dim loOrder As Order = moHA(liIndex)

                ' Working orders are always kept, whatever their trade date.
                If Not (loOrder.IsWorking) Then
                    ' A TradeDate of zero ticks removes every non-working order; otherwise an
                    ' order dated one day before the message's date is removed and one on the same
                    ' date is kept.
                    If poMessage.TradeDate.Ticks = 0 OrElse loOrder.TradeDate < poMessage.TradeDate Then
                        loUpdate.Add(loOrder)
                        ' Removal happens before the event, so listeners receive orders the list
                        ' no longer holds.
                        moHA.Remove(liIndex)
                    End If
                End If
            Next

            If loUpdate.Count > 0 Then
                ' raise an event
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::ProcessDayChange raising OrderRemoved", "API")
                RaiseEvent OrderRemoved(Me, loUpdate)
            End If
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("OrderList::ProcessDayChange")
            End If
        End Try
    End Sub
#End Region

#Region "Submit Orders"
    ''' <summary>
    ''' Price-based entry point: converts the limit and stop prices with the market's ConvertPrice
    ''' and passes everything else unchanged to the tick overload.
    ''' </summary>
    Friend Function SubmitNewOrder(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, Optional ByVal pdblStopPrice As Double = 0, Optional ByVal penOpenClose As OpenClose = OpenClose.Unknown, Optional ByVal psTag As String = "", Optional ByVal piTrailTicks As Integer = 0, Optional ByVal penActivationType As ActivationType = 0, Optional ByVal psActivationValue As String = "", Optional ByVal poUserRouting As UserRouting = Nothing, Optional ByVal poAccountRouting As AccountRouting = Nothing) As Order
        Return SubmitNewOrder(penBuySell, penPriceType, penTimeType, piVolume, moMarket.ConvertPrice(pdblLimitPrice), moMarket.ConvertPrice(pdblStopPrice), penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
    End Function

    ''' <summary>
    ''' Builds, stores and sends a single order in one step, outside any batch builder, and returns
    ''' it so the caller can follow its state.
    ''' </summary>
    Friend Function SubmitNewOrder(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, Optional ByVal piStopTicks As Integer = 0, Optional ByVal penOpenClose As OpenClose = OpenClose.Unknown, Optional ByVal psTag As String = "", Optional ByVal piTrailTicks As Integer = 0, Optional ByVal penActivationType As ActivationType = 0, Optional ByVal psActivationValue As String = "", Optional ByVal poUserRouting As UserRouting = Nothing, Optional ByVal poAccountRouting As AccountRouting = Nothing) As Order
        Dim loOrder As Order

        ' Trailing revision interval and change and max show are fixed at 0, the order is for the
        ' primary user, and no User is given.
        loOrder = CreateNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, 0, 0, penActivationType, psActivationValue, poUserRouting, poAccountRouting, True, 0, Nothing)

        ' Adding first raises OrderAdded and makes the order findable by UniqueID here before
        ' Submit is called.
        Me.Add(loOrder)
        loOrder.Submit()

        Return loOrder
    End Function
#End Region

#Region "Create Orders"
    ''' <summary>
    ''' Shared factory for SubmitNewOrder and Submission.Add: makes an Order tied to this list and
    ''' host and has it fill in its submit fields for this list's market and account; the order is
    ''' neither stored nor sent here.
    ''' </summary>
    Private Function CreateNewOrder(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal piTrailRevisionInterval As Integer, ByVal piTrailRevisionChange As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As UserRouting, ByVal poAccountRouting As AccountRouting, ByVal pbPrimaryUser As Boolean, ByVal piMaxShow As Integer, ByVal poUser As User) As Order
        Dim loOrder As New Order(moHost, Me)

        loOrder.CreateSubmit(moMarket, moAccount, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, piTrailRevisionInterval, piTrailRevisionChange, penActivationType, psActivationValue, poUserRouting, poAccountRouting, pbPrimaryUser, piMaxShow, poUser)
        Return loOrder
    End Function
#End Region

#Region "Submit"
    ''' <summary>
    ''' Each of these four returns a fresh, empty batch builder bound to this list; nothing is sent
    ''' until the builder's send method runs.
    ''' </summary>
    Friend Function SubmitOrders() As Submission
        Return New Submission(Me)
    End Function
    Friend Function ReviseOrders() As Revision
        Return New Revision(Me)
    End Function
    Friend Function PullOrders() As Pull
        Return New Pull(Me)
    End Function
    Friend Function RequestStatusOrders() As StatusRequest
        Return New StatusRequest(Me)
    End Function
#End Region

    Friend Sub DeInitialiseConnectionData()
    End Sub

#Region "ICollection Methods"
    ''' <summary>
    ''' Stores one order under its UniqueID and, unless told not to, raises OrderAdded with a
    ''' one-order batch that uses the order's own account and market IDs.
    ''' </summary>
    Friend Overloads Sub Add(ByVal poOrder As Order, Optional ByVal pbRaiseEvent As Boolean = True)
        moHA.Add(poOrder, poOrder.UniqueID)
        If pbRaiseEvent Then
            Dim loUpdate As New UpdateList(poOrder.AccountID, poOrder.MarketID)
            loUpdate.Add(poOrder)
            ' raise an event
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::Add raising OrderAdded", "API")
            RaiseEvent OrderAdded(Me, loUpdate)
        End If
    End Sub

    ''' <summary>
    ''' Stores each order of the ArrayList; with events on, all of them go out in one OrderAdded
    ''' batch tagged with this list's account and market, and an empty ArrayList raises nothing.
    ''' </summary>
    Friend Overloads Sub Add(ByVal poCol As ArrayList, Optional ByVal pbRaiseEvent As Boolean = True)
        Dim loUpdate As UpdateList
        Dim loOrder As Order

        If pbRaiseEvent Then
            loUpdate = New UpdateList(moAccount.AccountID, moMarket.MarketID)

            For Each loOrder In poCol
                moHA.Add(loOrder, loOrder.UniqueID)
                loUpdate.Add(loOrder)
            Next

            If loUpdate.Count > 0 Then
                ' raise an event
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::Add raising OrderAdded", "API")
                RaiseEvent OrderAdded(Me, loUpdate)
            End If
        Else
            For Each loOrder In poCol
                moHA.Add(loOrder, loOrder.UniqueID)
            Next
        End If
    End Sub

#Region "Getters"
    ' index
    Default ReadOnly Property Item(ByVal index As Integer) As Order
        Get
            ' Position lookup, used by ProcessAccountComplete's loop from 0 to Count - 1.
            Return moHA(index)
        End Get
    End Property

    ' key
    Default ReadOnly Property Item(ByVal UniqueID As String) As Order
        Get
            ' UniqueID lookup used by the Process methods, which treat a Nothing result as an
            ' unknown order.
            Return moHA(UniqueID)
        End Get
    End Property
#End Region

    Function Contains(ByVal UniqueID As String) As Boolean
        Return moHA.Contains(UniqueID)
    End Function
    ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' uses IEnumerator methods of underlying hashtable
        Dim loEnum As IEnumerator

        loEnum = moHA.GetEnumerator
        Return loEnum
    End Function

    Function Clone() As Hashtable
        Return moHA.CloneHash
    End Function
    Overloads Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub
    ''' <summary>
    ''' Reports False; callers that need exclusive access lock SyncRoot, as EnterLock does.
    ''' </summary>
    ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Properties"
    ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property
    ReadOnly Property Account() As Account
        Get
            Return moAccount
        End Get
    End Property
#End Region

#Region "Events"
    Friend Sub OnOrderFill(ByVal poOrder As Order, ByVal poTrade As Order.Trade)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::OnOrderFill raising OrderFill", "API")
        RaiseEvent OrderFill(Me, poOrder, poTrade)
    End Sub
    Friend Sub OnOrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::OnOrderFillLeg raising OrderFillLeg", "API")
        RaiseEvent OrderFillLeg(Me, poOrder, poTradeLeg)
    End Sub
    Friend Sub OnOrderUpdate(ByVal poOrder As Order)
        Dim loUpdate As New UpdateList(moAccount.AccountID, moMarket.MarketID)
        loUpdate.Add(poOrder)

        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("OrderList::OnOrderUpdate raising OrderUpdate", "API")
        RaiseEvent OrderUpdate(Me, loUpdate)
    End Sub
#End Region

#Region "Locking"
    ''' <summary>
    ''' In Host locking mode every list shares the host's lock object; in any other mode each list
    ''' locks its own moSyncRoot, so EnterLock and ExitLock must see the same mode to pair up.
    ''' </summary>
    ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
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
    ''' With lock tracing on, logs before and after Monitor.Enter and reports the wait in whole
    ''' milliseconds, using the Warning category above 1 ms, e.g. a 3 ms wait logs as Warning and a
    ''' 1 ms wait as API.
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim loTimer As New PerformanceTimer(True)
            Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("OrderList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds)), CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
        Else
            Monitor.Enter(SyncRoot)
        End If
    End Sub
    Public Sub ExitLock()
        ExitLock("")
    End Sub
    ''' <summary>
    ''' Mirrors EnterLock and must run on the thread that entered, since Monitor.Exit only releases
    ''' the calling thread's hold.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim loTimer As New PerformanceTimer(True)
            Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("OrderList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds)), CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
        Else
            Monitor.Exit(SyncRoot)
        End If
    End Sub
#End Region

#Region "Submission"
    ''' <summary>
    ''' Collects new orders for one submission message to this list's market and account; OrderLink,
    ''' set before Submit, decides how the orders' activation is linked, and the orders live only in
    ''' this builder until Submit stores and sends them.
    ''' </summary>
    Public Class Submission
        Private moList As OrderList

        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders

        Private moCol As New ArrayList
        ''' <summary>
        ''' Unknown means unlinked; when any link is set, a full batch refuses further orders
        ''' instead of auto-sending, so a linked group is not split across messages.
        ''' </summary>
        Private menOrderLink As OrderLink = OrderLink.Unknown

        Friend Sub New(ByVal poList As OrderList)
            moList = poList
        End Sub
        Public Function Add(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal piMaxShow As Integer, ByVal poUserRouting As UserRouting, ByVal poAccountRouting As AccountRouting, ByVal pbPrimaryUser As Boolean, ByVal poUser As User, ByVal pbAutoSendOnMaxSize As Boolean) As Order
            ' Price overloads convert limit and stop prices through the market's ConvertPrice; the
            ' shorter forms default to no routings, primary user, no User and auto-send on.
            Return Add(penBuySell, penPriceType, penTimeType, piVolume, moList.Market.ConvertPrice(pdblLimitPrice), Me.Market.ConvertPrice(pdblStopPrice), penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, piMaxShow, poUserRouting, poAccountRouting, pbPrimaryUser, poUser, pbAutoSendOnMaxSize)
        End Function
        Public Function Add(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal piMaxShow As Integer) As Order
            Return Add(penBuySell, penPriceType, penTimeType, piVolume, moList.Market.ConvertPrice(pdblLimitPrice), Me.Market.ConvertPrice(pdblStopPrice), penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, piMaxShow, Nothing, Nothing, True, Nothing, True)
        End Function
        Public Function Add(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double) As Order
            Return Add(penBuySell, penPriceType, penTimeType, piVolume, moList.Market.ConvertPrice(pdblLimitPrice), 0, OpenClose.Unknown, "", 0, 0, "", 0, Nothing, Nothing, True, Nothing, True)
        End Function

        Public Function Add(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal piMaxShow As Integer, ByVal poUserRouting As UserRouting, ByVal poAccountRouting As AccountRouting, ByVal pbPrimaryUser As Boolean, ByVal poUser As User, ByVal pbAutoSendOnMaxSize As Boolean) As Order
            ' At 16 queued orders: with auto-send on and no link, the batch is sent and emptied
            ' and the new order starts the next one; otherwise Nothing is returned and no order is
            ' created.
            If moCol.Count >= MaxBatchOrders Then
                If pbAutoSendOnMaxSize AndAlso menOrderLink = OrderLink.Unknown Then
                    Submit()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            ' The order is only created here; it joins the list and is sent in Submit.
            Dim loOrder As Order = moList.CreateNewOrder(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, 0, 0, penActivationType, psActivationValue, poUserRouting, poAccountRouting, pbPrimaryUser, piMaxShow, poUser)
            moCol.Add(loOrder)
            Return loOrder
        End Function
        Public Function Add(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal piMaxShow As Integer) As Order
            Return Add(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, piMaxShow, Nothing, Nothing, True, Nothing, True)
        End Function
        Public Function Add(ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer) As Order
            Return Add(penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, 0, OpenClose.Unknown, "", 0, 0, "", 0, Nothing, Nothing, True, Nothing, True)
        End Function

        ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Builds one submission message, has each order write itself into it, stores the orders in
        ''' the list (one OrderAdded), then sends; returns True even for an empty batch, where
        ''' nothing is sent.
        ''' </summary>
        Public Function Submit() As Boolean
            If moCol.Count > 0 Then
                Dim loMsg As New T4.Messages.MsgOrderSubmission2

                loMsg.AccountID = moList.Account.AccountID
                loMsg.MarketID = moList.Market.MarketID
                loMsg.ExchangeID = moList.Market.ExchangeID
                loMsg.Time = Now

                ' The link type and a new GUID, shared by every order in this message, are stamped
                ' before the orders are written.
                loMsg.OrderLink = Me.menOrderLink
                ' linking work
                loMsg.OrdersLinked = Guid.NewGuid.ToString

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)

                    ' For IfThen and OneCancelsOther, each order after the first is written as
                    ' Available; the first is written as None if its own type is Available or
                    ' LinkedAvailable, else Unknown. E.g. three linked orders whose first has type
                    ' Available are written as None, Available, Available.
                    Select Case menOrderLink
                        Case OrderLink.IfThen, OrderLink.OneCancelsOther
                            ' first one available (including none)
                            If liIndex > 0 Then
                                ' not first one
                                ' if this order is available or not, the second is available
                                loOrder.AddSubmissionOrder(loMsg, ActivationType.Available)
                            Else
                                ' first order, activation type dictates activation (either none or user specified)
                                If loOrder.ActivationType = ActivationType.Available OrElse loOrder.ActivationType = ActivationType.LinkedAvailable Then
                                    ' first order, if this order is available
                                    loOrder.AddSubmissionOrder(loMsg, ActivationType.None)
                                Else
                                    ' first order, not available, whatever value we have (which should be unknown)
                                    loOrder.AddSubmissionOrder(loMsg, ActivationType.Unknown)
                                End If
                            End If
                        Case Else
                            loOrder.AddSubmissionOrder(loMsg, ActivationType.Unknown)
                    End Select
                Next

                ' Stored before sending, so replies for these UniqueIDs find their orders.
                moList.Add(moCol)

                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("OrderList::Submission::Submit Submitting orders: " & loMsg.ToXML, "API")
                ' Hosts without Submission2 support get the older message, built from the new one.
                If moList.moHost.SupportsSubmission2 Then
                    moList.SendMessage(loMsg)
                Else
                    moList.SendMessage(New T4.Messages.MsgOrderSubmission(loMsg))
                End If

                Return True
            Else
                Return True
            End If
        End Function

        ReadOnly Property Market() As Market
            Get
                Return moList.Market
            End Get
        End Property
        ReadOnly Property Account() As Account
            Get
                Return moList.Account
            End Get
        End Property
        Public Property OrderLink() As OrderLink
            Get
                Return Me.menOrderLink
            End Get
            Set(ByVal Value As OrderLink)
                Me.menOrderLink = Value
            End Set
        End Property
    End Class
#End Region

#Region "Revision"
    ''' <summary>
    ''' Collects revisions of existing orders into one message, keeping each batch to this list's
    ''' market and account and to one executing login.
    ''' </summary>
    Public Class Revision
        Private moList As OrderList

        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders

        Private moCol As New ArrayList
        ' used to check we don't attempt to submit a revision for two different user routings
        Private msExecutingLoginID As String

        Friend Sub New(ByVal poList As OrderList)
            moList = poList
        End Sub

        Public Function AddPrice(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal piTrailTicks As Integer, ByVal psActivationValue As String, ByVal piMaxShow As Integer, ByVal poUser As User, ByVal pbAutoSendOnMaxSize As Boolean) As Order
            Return AddTicks(poOrder, piVolume, moList.Market.ConvertPrice(pdblLimitPrice), moList.Market.ConvertPrice(pdblStopPrice), piTrailTicks, psActivationValue, piMaxShow, poUser, pbAutoSendOnMaxSize)
        End Function
        Public Function AddPrice(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal piTrailTicks As Integer, ByVal psActivationValue As String, ByVal piMaxShow As Integer) As Order
            Return AddTicks(poOrder, piVolume, moList.Market.ConvertPrice(pdblLimitPrice), moList.Market.ConvertPrice(pdblStopPrice), piTrailTicks, psActivationValue, piMaxShow, Nothing, True)
        End Function
        ''' <summary>
        ''' Nothing passed for trail ticks, activation value, max show and User reaches the Integer
        ''' parameters as 0.
        ''' </summary>
        Public Function AddPrice(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double) As Order
            Return AddTicks(poOrder, piVolume, moList.Market.ConvertPrice(pdblLimitPrice), 0, Nothing, Nothing, Nothing, Nothing, True)
        End Function
        ''' <summary>
        ''' Sends the current batch first when it holds 16 orders, when the order belongs to another
        ''' market or account, or when its executing login differs from the batch's. With auto-send
        ''' off, any of these returns Nothing and CreateRevise is not called. The order joins only
        ''' if CreateRevise returns True.
        ''' </summary>
        Public Function AddTicks(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal piTrailTicks As Integer, ByVal psActivationValue As String, ByVal piMaxShow As Integer, ByVal poUser As User, ByVal pbAutoSendOnMaxSize As Boolean) As Order
            Dim lbSendBatch As Boolean = False

            If moCol.Count >= MaxBatchOrders Then
                lbSendBatch = True
            End If

            If poOrder.MarketID <> moList.Market.MarketID OrElse poOrder.AccountID <> moList.Account.AccountID Then
                lbSendBatch = True
            End If
            ' The login check starts from the second order; the first order sets
            ' msExecutingLoginID below.
            If moCol.Count > 0 AndAlso poOrder.ExecutingLoginID <> msExecutingLoginID Then
                lbSendBatch = True
            End If

            If lbSendBatch Then
                If pbAutoSendOnMaxSize Then
                    ' Revise leaves the batch in place, so it is cleared here before the new order
                    ' is added.
                    Revise()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            If poOrder.CreateRevise(piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, piMaxShow, poUser) Then
                moCol.Add(poOrder)
                msExecutingLoginID = poOrder.ExecutingLoginID
                Return poOrder
            Else
                Return Nothing
            End If
        End Function
        Public Function AddTicks(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal piTrailTicks As Integer, ByVal psActivationValue As String, ByVal piMaxShow As Integer) As Order
            Return AddTicks(poOrder, piVolume, piLimitTicks, piStopTicks, piTrailTicks, psActivationValue, piMaxShow, Nothing, True)
        End Function
        Public Function AddTicks(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal piLimitTicks As Integer) As Order
            Return AddTicks(poOrder, piVolume, piLimitTicks, 0, Nothing, Nothing, Nothing, Nothing, True)
        End Function

        ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Writes each queued order into one revision message, sends it, then has each order raise
        ''' its own update; returns True even for an empty batch, where nothing is sent.
        ''' </summary>
        Public Function Revise() As Boolean
            If moCol.Count > 0 Then
                Dim loMsg As New T4.Messages.MsgOrderRevision2

                loMsg.AccountID = moList.Account.AccountID
                loMsg.MarketID = moList.Market.MarketID
                loMsg.ExchangeID = moList.Market.ExchangeID
                loMsg.Time = Now

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)
                    loOrder.AddRevisionOrder(loMsg)
                Next

                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("OrderList::Revision::Revise Revising order: " & loMsg.ToXML, "API")
                ' Hosts without Submission2 support get the older revision message, built from the
                ' new one.
                If moList.moHost.SupportsSubmission2 Then
                    moList.SendMessage(loMsg)
                Else
                    moList.SendMessage(New T4.Messages.MsgOrderRevision(loMsg))
                End If

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)
                    loOrder.RaiseUpdate()
                Next

                Return True
            Else
                Return True
            End If
        End Function

        ReadOnly Property Market() As Market
            Get
                Return moList.Market
            End Get
        End Property
        ReadOnly Property Account() As Account
            Get
                Return moList.Account
            End Get
        End Property
    End Class
#End Region

#Region "Pull"
    ''' <summary>
    ''' Same batching rules as Revision, but each order is prepared by CreatePull and written by
    ''' AddPullOrder into a pull message.
    ''' </summary>
    Public Class Pull
        Private moList As OrderList

        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders

        Private moCol As New ArrayList
        ' used to check we don't attempt to submit a pull for two different user routings
        Private msExecutingLoginID As String

        Friend Sub New(ByVal poList As OrderList)
            moList = poList
        End Sub

        Public Function Add(ByVal poOrder As Order) As Order
            Return Add(poOrder, Nothing, True)
        End Function
        ''' <summary>
        ''' Sends the current batch first on the same three triggers as Revision.AddTicks: 16 orders
        ''' queued, a different market or account, or a different executing login.
        ''' </summary>
        Public Function Add(ByVal poOrder As Order, ByVal poUser As User, ByVal pbAutoSendOnMaxSize As Boolean) As Order
            Dim lbSendBatch As Boolean = False

            If moCol.Count >= MaxBatchOrders Then
                lbSendBatch = True
            End If

            If poOrder.MarketID <> moList.Market.MarketID OrElse poOrder.AccountID <> moList.Account.AccountID Then
                lbSendBatch = True
            End If
            If moCol.Count > 0 AndAlso poOrder.ExecutingLoginID <> msExecutingLoginID Then
                lbSendBatch = True
            End If

            If lbSendBatch Then
                If pbAutoSendOnMaxSize Then
                    PullOrders()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            ' A False from CreatePull leaves the batch and its login unchanged and returns
            ' Nothing.
            If poOrder.CreatePull(poUser) Then
                moCol.Add(poOrder)
                msExecutingLoginID = poOrder.ExecutingLoginID
                Return poOrder
            Else
                Return Nothing
            End If
        End Function

        ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Sends one pull message, falling back to the older type on hosts without Submission2,
        ''' then raises each order's update; returns True even for an empty batch.
        ''' </summary>
        Public Function PullOrders() As Boolean
            If moCol.Count > 0 Then
                Dim loMsg As New T4.Messages.MsgOrderPull2

                loMsg.AccountID = moList.Account.AccountID
                loMsg.MarketID = moList.Market.MarketID
                loMsg.ExchangeID = moList.Market.ExchangeID
                loMsg.Time = Now

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)
                    loOrder.AddPullOrder(loMsg)
                Next

                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("OrderList::Pull::Pull Pulling order: " & loMsg.ToXML, "API")
                If moList.moHost.SupportsSubmission2 Then
                    moList.SendMessage(loMsg)
                Else
                    moList.SendMessage(New T4.Messages.MsgOrderPull(loMsg))
                End If

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)
                    loOrder.RaiseUpdate()
                Next

                Return True
            Else
                Return True
            End If
        End Function

        ReadOnly Property Market() As Market
            Get
                Return moList.Market
            End Get
        End Property
        ReadOnly Property Account() As Account
            Get
                Return moList.Account
            End Get
        End Property
    End Class
#End Region

#Region "Status Request"
    ''' <summary>
    ''' Batches status requests under the same rules as Pull; RequestStatus always sends a single
    ''' MsgOrderStatusRequest, with no older fallback.
    ''' </summary>
    Public Class StatusRequest
        Private moList As OrderList

        Public ReadOnly MaxBatchOrders As Integer = mciMaxBatchOrders

        Private moCol As New ArrayList
        ' used to check we don't attempt to submit a status request for two different user routings
        Private msExecutingLoginID As String

        Friend Sub New(ByVal poList As OrderList)
            moList = poList
        End Sub

        Public Function Add(ByVal poOrder As Order) As Order
            Return Add(poOrder, Nothing, True)
        End Function
        Public Function Add(ByVal poOrder As Order, ByVal poUser As User, ByVal pbAutoSendOnMaxSize As Boolean) As Order
            Dim lbSendBatch As Boolean = False

            If moCol.Count >= MaxBatchOrders Then
                lbSendBatch = True
            End If

            If poOrder.MarketID <> moList.Market.MarketID OrElse poOrder.AccountID <> moList.Account.AccountID Then
                lbSendBatch = True
            End If
            If moCol.Count > 0 AndAlso poOrder.ExecutingLoginID <> msExecutingLoginID Then
                lbSendBatch = True
            End If

            If lbSendBatch Then
                If pbAutoSendOnMaxSize Then
                    RequestStatus()
                    moCol.Clear()
                Else
                    Return Nothing
                End If
            End If

            ' A False from CreateStatusRequest leaves the batch unchanged and returns Nothing.
            If poOrder.CreateStatusRequest(poUser) Then
                moCol.Add(poOrder)
                msExecutingLoginID = poOrder.ExecutingLoginID
                Return poOrder
            Else
                Return Nothing
            End If
        End Function

        ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        Public Function RequestStatus() As Boolean
            If moCol.Count > 0 Then
                Dim loMsg As New T4.Messages.MsgOrderStatusRequest

                loMsg.AccountID = moList.Account.AccountID
                loMsg.MarketID = moList.Market.MarketID
                loMsg.ExchangeID = moList.Market.ExchangeID
                loMsg.Time = Now

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)
                    loOrder.AddStatusRequestOrder(loMsg)
                Next

                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("OrderList::StatusRequest::RequestStatus order: " & loMsg.ToXML, "API")
                ' No Submission2 check here: every host gets the same status request type.
                moList.SendMessage(loMsg)

                For liIndex As Integer = 0 To Me.moCol.Count - 1
                    Dim loOrder As Order = Me.moCol(liIndex)
                    loOrder.RaiseUpdate()
                Next

                Return True
            Else
                Return True
            End If
        End Function

        ReadOnly Property Market() As Market
            Get
                Return moList.Market
            End Get
        End Property
        ReadOnly Property Account() As Account
            Get
                Return moList.Account
            End Get
        End Property
    End Class
#End Region

#Region "Updates"
    ''' <summary>
    ''' Event payload: a set of orders without duplicates, with the account and market IDs of the
    ''' batch, readable by UniqueID or position; Historical is copied from the incoming message or
    ''' set by the method that built the batch.
    ''' </summary>
    Public Class UpdateList
        Private moHa As New HashArrayList

        Public ReadOnly AccountID As String
        Public ReadOnly MarketID As String
        Public Historical As Boolean

        Friend Sub New(ByVal psAccountID As String, ByVal psMarketID As String)
            MyBase.New()
            AccountID = psAccountID
            MarketID = psMarketID
        End Sub

        ''' <summary>
        ''' A repeated UniqueID is ignored, so the first reference is kept and Count does not grow.
        ''' </summary>
        Friend Sub Add(ByVal poOrder As Order)
            If Not moHa.Contains(poOrder.UniqueID) Then
                moHa.Add(poOrder, poOrder.UniqueID)
            End If
        End Sub


#Region "Getters"
        ' key
        Default ReadOnly Property Item(ByVal OrderID As String) As Order
            Get
                Return DirectCast(moHa(OrderID), Order)
            End Get
        End Property

        ' index
        Default ReadOnly Property Item(ByVal index As Integer) As Order
            Get
                Return CType(moHa(index), Order)
            End Get
        End Property
#End Region

        Public Function Contains(ByVal OrderID As String) As Boolean
            Return moHa.Contains(OrderID)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moHa.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator
            ' uses IEnumerator methods of underlying hashtable
            Dim loEnum As IEnumerator

            loEnum = moHa.GetEnumerator
            Return loEnum
        End Function
    End Class
#End Region

#Region "Routings"
    ''' <summary>
    ''' The parameterless form leaves both fields empty; the other sets only the login ID and an
    ''' empty location.
    ''' </summary>
    Public Class UserRouting
        Public ExchangeLoginID As String
        Public ExchangeLocation As String

        Public Sub New(ByVal psExchangeLoginID As String)
            ExchangeLoginID = psExchangeLoginID
            ExchangeLocation = ""
        End Sub

        Public Sub New()
            ExchangeLoginID = ""
            ExchangeLocation = ""
        End Sub
    End Class
    ''' <summary>
    ''' The parameterless form sets every text field to empty and every enum field to Unknown.
    ''' </summary>
    Public Class AccountRouting
        Public AccountNumber As String
        Public CTI As CTI
        Public Origin As Origin
        Public AccountCode As AccountCode
        Public MemberAllocation As String
        Public TraderAllocation As String
        Public CustomerReference As String
        Public BillingFee As BillingFee
        Public OmnibusAccount As String

        Public Sub New(ByVal psAccountNumber As String, ByVal penCTI As CTI, ByVal penOrigin As Origin, ByVal penAccountCode As AccountCode, ByVal penBillingFee As BillingFee, ByVal psMemberAllocation As String, ByVal psTraderAllocation As String, ByVal psCustomerReference As String, ByVal psOmnibusAccount As String)
            AccountNumber = psAccountNumber
            CTI = penCTI
            Origin = penOrigin
            AccountCode = penAccountCode
            BillingFee = penBillingFee
            MemberAllocation = psMemberAllocation
            TraderAllocation = psTraderAllocation
            CustomerReference = psCustomerReference
            OmnibusAccount = psOmnibusAccount
        End Sub

        Public Sub New()
            AccountNumber = ""
            CTI = CTI.Unknown
            Origin = Origin.Unknown
            AccountCode = AccountCode.Unknown
            BillingFee = BillingFee.Unknown
            MemberAllocation = ""
            TraderAllocation = ""
            CustomerReference = ""
            OmnibusAccount = ""
        End Sub
    End Class
#End Region

End Class
