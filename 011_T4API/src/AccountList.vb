' Keeps the Account objects known to a host connection, keyed by account ID, and turns incoming
' account and order messages into calls on the matching Account and into events for listeners.
' Message is the entry point: it switches on MessageType to a Process routine, which either
' creates accounts or looks up the account by ID and forwards the message to it, tracing an error
' when the ID is unknown. Each account added is wired so that its own events are re-raised from
' this list, with account and position events wrapped in an UpdateList or PositionUpdateList and
' order events passed on unchanged. Built without a user, the list also batches subscribe and
' unsubscribe requests and runs a one-second timer that sends any partial batch. Built with a
' user, it takes its accounts from, and sends subscriptions to, the host's Accounts list. Access
' is serialised through SyncRoot, whose object depends on the host's locking mode.
Imports System.Collections
Imports T4.Messages

Public Class AccountList
    Implements System.Collections.ICollection
    Implements IDisposable

#Region "Events"
    Public Event AccountListComplete(ByVal poAccounts As AccountList)

    Public Event AccountDetails(ByVal poAccounts As AccountList.UpdateList)
    Public Event AccountComplete(ByVal poAccounts As AccountList.UpdateList)
    Public Event AccountUpdate(ByVal poAccounts As AccountList.UpdateList)
    Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
    Public Event PositionUpdate(ByVal poPositions As AccountList.PositionUpdateList)

    Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
    Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
    Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
#End Region

    ''' <summary>
    ''' Accounts held by this list, reachable both by position and by AccountID; Add keys every
    ''' entry by its AccountID.
    ''' </summary>
    Private moHA As New HashArrayList

    Private moHost As Host

    ''' <summary>
    ''' Pending subscription batch. Subscribe appends to it, and it is sent and replaced when it
    ''' reaches 20 entries or on the next timer tick. It is created only when the list has no user,
    ''' so Subscribe and the timer handler rely on that case.
    ''' </summary>
    Private moSubscribe As MsgAccountSubscribe
    ''' <summary>
    ''' Pending unsubscription batch, always created with AccountBuffer.None as its Subscribe value
    ''' and flushed by the same rules as moSubscribe.
    ''' </summary>
    Private moUnsubscribe As MsgAccountSubscribe
    ''' <summary>
    ''' Buffer copied into each new subscription batch. For example, setting AccountBuffer after
    ''' construction leaves the first batch at Month1, because the constructor already copied this
    ''' value; only batches created after a send pick up the new setting.
    ''' </summary>
    Private menAccountBuffer As AccountBuffer = AccountBuffer.Month1
    Private WithEvents moTimer As System.Timers.Timer
    ''' <summary>
    ''' Re-entry guard for the timer handler, so a tick that arrives while the previous one is still
    ''' running does nothing.
    ''' </summary>
    Private mbInTimer As Boolean = False
    ''' <summary>
    ''' Set when the AccountListComplete message is processed and exposed through Complete; nothing
    ''' in this class clears it again.
    ''' </summary>
    Private mbComplete As Boolean = False

    ''' <summary>
    ''' Nothing marks the host-level list, which builds its own Account objects, batches
    ''' subscriptions and runs the timer. Otherwise accounts are obtained from moHost.Accounts and
    ''' the same Account instances are added here, and subscriptions are sent through the host's
    ''' list.
    ''' </summary>
    Private moUser As User

    ''' <summary>
    ''' The timer exists and starts only for a list without a user, so ticks can fire as soon as the
    ''' constructor returns; Dispose releases it.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poUser As User)
        moHost = poHost
        moUser = poUser

        If moUser Is Nothing Then
            moSubscribe = New MsgAccountSubscribe()
            moUnsubscribe = New MsgAccountSubscribe()
            moSubscribe.Subscribe = menAccountBuffer
            moUnsubscribe.Subscribe = AccountBuffer.None

            moTimer = New System.Timers.Timer
            ' One-second interval bounds how long a partial batch of fewer than 20 entries waits
            ' before it is sent.
            moTimer.Interval = 1000.0
            moTimer.Start()
        End If
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If moTimer IsNot Nothing Then
                    moTimer.Dispose()
                    moTimer = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' A new value applies only to subscription batches created after the change; the batch already
    ''' pending keeps the buffer it was created with.
    ''' </summary>
    Public Property AccountBuffer() As AccountBuffer
        Get
            Return menAccountBuffer
        End Get
        Set(ByVal penAccountBuffer As AccountBuffer)
            menAccountBuffer = penAccountBuffer
        End Set
    End Property

#Region "Connection Status"
    Friend Sub InitialiseConnectionData()

    End Sub
    ''' <summary>
    ''' Only a list without a user forwards the reset to each of its accounts. The lock is taken
    ''' only in TreeBeneath mode, and the Finally releases it even if an account throws part way
    ''' through the loop.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        If moUser Is Nothing Then
            Try
                If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("AccountList::DeInitialiseConnectionData")

                For Each loAccount As Account In moHA
                    loAccount.DeInitialiseConnectionData()
                Next
            Finally
                If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("AccountList::DeInitialiseConnectionData")
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' In TreeBeneath mode the lock is held across the whole dispatch, so every event raised while
    ''' processing runs under it. Message types not listed fall through the Select and are ignored.
    ''' ProcessAccountSnapshot calls back into this method; Monitor is re-entrant for the owning
    ''' thread, so the nested EnterLock does not deadlock.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Message)
        Try
            If moHost.Locking = Host.LockingMode.TreeBeneath Then EnterLock("AccountList::Message")

            With poMessage
                Select Case .MessageType
                    Case MessageType.AccountList
                        ProcessAccountList(poMessage)

                    Case MessageType.AccountList2
                        ProcessAccountList2(poMessage)

                    Case MessageType.AccountListComplete
                        ProcessAccountListComplete(poMessage)

                    Case MessageType.AccountComplete
                        ProcessAccountComplete(poMessage)

                    Case MessageType.AccountSnapshot
                        ProcessAccountSnapshot(poMessage)

                    Case MessageType.AccountDetails, MessageType.AccountDetails2
                        ProcessAccountDetails(poMessage)

                    Case MessageType.AccountUpdate
                        ProcessAccountUpdate(poMessage)

                    Case MessageType.AccountPosition
                        ProcessAccountPosition(poMessage)

                    Case MessageType.AccountDayChange
                        ProcessAccountDayChange(poMessage)

                    Case MessageType.AccountNotify
                        ProcessAccountNotify(poMessage)

                    Case MessageType.OrderUpdate, MessageType.OrderUpdate2
                        ProcessOrderUpdate(poMessage)

                    Case MessageType.OrderHistory
                        ' OrderHistory carries its payload in History, which is handed to the same
                        ' routine as OrderHistory2 and must therefore cast to MsgOrderHistory2.
                        ProcessOrderHistory(DirectCast(poMessage, MsgOrderHistory).History)

                    Case MessageType.OrderHistory2
                        ProcessOrderHistory(poMessage)

                    Case MessageType.OrderPerformance
                        ProcessOrderPerformance(poMessage)
                End Select
            End With
        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("AccountList::Message")
        End Try
    End Sub

#Region "Message Processes"
    ''' <summary>
    ''' Plain ID list: new accounts get an empty name, and an account that already exists is kept as
    ''' it is because Add returns the stored instance. For a user list, the host list creates or
    ''' finds the account and this list adds that same instance. No event is raised here, unlike
    ''' ProcessAccountList2.
    ''' </summary>
    Private Sub ProcessAccountList(ByVal poMessage As Message)
        Dim loMsg As MsgAccountList = DirectCast(poMessage, MsgAccountList)
        Dim lsAccountID As String
        For Each lsAccountID In loMsg.AccountIDs
            If moUser Is Nothing Then
                Add(lsAccountID, "")
            Else
                Dim loAccount As Account = moHost.Accounts.Add(lsAccountID, "")
                Add(loAccount)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same flow as ProcessAccountList but with names, and one AccountDetails event carries every
    ''' account in the message. UpdateList is a Hashtable keyed by ID, so an ID repeated within one
    ''' message makes loUpdate.Add throw ArgumentException. An empty message raises nothing.
    ''' </summary>
    Private Sub ProcessAccountList2(ByVal poMessage As Message)
        Dim loUpdate As New UpdateList
        Dim loMsg As MsgAccountList2 = DirectCast(poMessage, MsgAccountList2)
        Dim loAccount As Account
        For Each loAccountMsg As MsgAccountList2.Account In loMsg
            If moUser Is Nothing Then
                loAccount = Add(loAccountMsg.AccountID, loAccountMsg.Account)
            Else
                loAccount = moHost.Accounts.Add(loAccountMsg.AccountID, loAccountMsg.Account)
                Add(loAccount)
            End If
            loUpdate.Add(loAccount)
        Next

        If loUpdate.Count > 0 Then
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::ProcessAccountList2 raising AccountDetails", "API")
            RaiseEvent AccountDetails(loUpdate)
        End If
    End Sub
    ''' <summary>
    ''' mbComplete is set before any event so that handlers already see Complete as True. Accounts
    ''' whose Subscribed flag is set are queued for subscription again, into this list's batch for
    ''' the host-level list or through the host list otherwise. AccountListComplete is then raised
    ''' here, and for a master user the host list raises its own as well.
    ''' </summary>
    Private Sub ProcessAccountListComplete(ByVal poMessage As Message)
        mbComplete = True
        Dim loUpdate As New UpdateList

        For Each loAccount As Account In moHA
            loUpdate.Add(loAccount)
            If loAccount.Subscribed Then
                If moUser Is Nothing Then
                    Subscribe(loAccount)
                Else
                    moHost.Accounts.Subscribe(loAccount)
                End If
            End If
        Next

        RaiseAccountListComplete(loUpdate)
        If moUser IsNot Nothing Then
            If moUser.Master Then
                moHost.Accounts.RaiseAccountListComplete(loUpdate)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The event carries this list itself, so handlers read the accounts from it directly.
    ''' </summary>
    Private Sub RaiseAccountListComplete(ByVal poUpdate As UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::RaiseAccountListComplete raising AccountListComplete", "API")
        RaiseEvent AccountListComplete(Me)
    End Sub

    ''' <summary>
    ''' One completion message may name several accounts. Each account found is completed, and an
    ''' unknown ID is traced and skipped without stopping the rest.
    ''' </summary>
    Private Sub ProcessAccountComplete(ByVal poMessage As Message)
        Dim loMsg As MsgAccountComplete = DirectCast(poMessage, MsgAccountComplete)
        Dim loAccount As Account
        Dim lsAccountID As String
        For Each lsAccountID In loMsg
            loAccount = Me(lsAccountID)
            If loAccount IsNot Nothing Then
                loAccount.ProcessAccountComplete()
            Else
                If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessAccountComplete Account [" & lsAccountID & "] not found.", "Error")
            End If
        Next
    End Sub
    ''' <summary>
    ''' A snapshot bundles the messages for one account. Each inner message goes back through
    ''' Message, and the account is marked complete only after all of them, so completion follows
    ''' the data. If the account is unknown, none of the inner messages are processed.
    ''' </summary>
    Private Sub ProcessAccountSnapshot(ByVal poMessage As Message)
        Dim loMsg As MsgAccountSnapshot = DirectCast(poMessage, MsgAccountSnapshot)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            Dim loArrayMsg As Message
            For Each loArrayMsg In loMsg
                Message(loArrayMsg)
            Next
            loAccount.ProcessAccountComplete()
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessAccountSnapshot Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub
    ''' <summary>
    ''' Unlike the other per-account routines, details create the account if it is absent, always
    ''' directly in this list, even for a user list. The details are applied first, and
    ''' AccountDetails is raised only once the account then reports Complete.
    ''' </summary>
    Private Sub ProcessAccountDetails(ByVal poMessage As Message)
        Dim loUpdate As New UpdateList
        Dim loDetails As MsgAccountDetails
        If poMessage.MessageType = MessageType.AccountDetails2 Then
            loDetails = DirectCast(poMessage, MsgAccountDetails2).Details
        Else
            loDetails = DirectCast(poMessage, MsgAccountDetails)
        End If
        ' Find-or-create; an account already known keeps the name it was created with, because Add
        ' does not change an existing entry.
        Dim loAccount As Account = Add(loDetails.AccountID, loDetails.Account)
        loUpdate.Add(loAccount)
        loAccount.ProcessAccountDetails(loDetails)

        If loUpdate.Count > 0 Then
            If loAccount.Complete Then
                If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::ProcessAccountDetails raising AccountDetails", "API")
                RaiseEvent AccountDetails(loUpdate)
            End If
        End If
    End Sub
    ''' <summary>
    ''' This routine and the ones below share a pattern: cast, look the account up by AccountID, and
    ''' forward the message. A message for an unknown account is only traced at error level and is
    ''' otherwise dropped.
    ''' </summary>
    Private Sub ProcessAccountUpdate(ByVal poMessage As Message)
        Dim loMsg As MsgAccountUpdate2 = DirectCast(poMessage, MsgAccountUpdate2)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessAccountUpdate(loMsg)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessAccountUpdate Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub
    Private Sub ProcessAccountPosition(ByVal poMessage As Message)
        Dim loMsg As MsgAccountPosition2 = DirectCast(poMessage, MsgAccountPosition2)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessAccountPosition(loMsg)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessAccountPosition Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub
    Private Sub ProcessAccountDayChange(ByVal poMessage As Message)
        Dim loMsg As MsgAccountDayChange = DirectCast(poMessage, MsgAccountDayChange)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessAccountDayChange(loMsg)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessAccountDayChange Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub
    Private Sub ProcessAccountNotify(ByVal poMessage As Message)
        Dim loMsg As MsgAccountNotify = DirectCast(poMessage, MsgAccountNotify)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessAccountNotify(loMsg)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessAccountNotify Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub

    ''' <summary>
    ''' OrderUpdate2 wraps a MsgOrderUpdateMulti in Update, so both forms reach
    ''' Account.ProcessOrderUpdate as the same type.
    ''' </summary>
    Private Sub ProcessOrderUpdate(ByVal poMessage As Message)
        Dim loUpdate As MsgOrderUpdateMulti
        If poMessage.MessageType = MessageType.OrderUpdate2 Then
            loUpdate = DirectCast(poMessage, MsgOrderUpdateMulti2).Update
        Else
            loUpdate = DirectCast(poMessage, MsgOrderUpdateMulti)
        End If
        Dim loAccount As Account = Me(loUpdate.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessOrderUpdate(loUpdate)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessOrderUpdate Account [" & loUpdate.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessOrderPerformance(ByVal poMessage As Message)
        Dim loMsg As MsgOrderPerformance3 = DirectCast(poMessage, MsgOrderPerformance3)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessOrderPerformance(loMsg)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessOrderPerformance Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessOrderHistory(ByVal poMessage As Message)
        Dim loMsg As MsgOrderHistory2 = DirectCast(poMessage, MsgOrderHistory2)
        Dim loAccount As Account = Me(loMsg.AccountID)
        If loAccount IsNot Nothing Then
            loAccount.ProcessOrderHistory(loMsg)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("AccountList::ProcessOrderHistory Account [" & loMsg.AccountID & "] not found.", "Error")
        End If
    End Sub
#End Region

#Region "Account List"
    ''' <summary>
    ''' Find-or-create. An existing account is returned unchanged and psAccount is ignored. For
    ''' example, an account created by ProcessAccountList with an empty name is returned as it is
    ''' when ProcessAccountDetails later calls Add with a name.
    ''' </summary>
    Private Function Add(ByVal psAccountID As String, ByVal psAccount As String) As Account
        Dim loAccount As Account = Me(psAccountID)

        If loAccount Is Nothing Then
            loAccount = New Account(moHost, psAccountID, psAccount)
            Add(loAccount)
        End If

        Return loAccount
    End Function
    ''' <summary>
    ''' The Contains check makes adding idempotent: the account's eleven events are hooked only on
    ''' its first insertion, so listeners never receive the same change twice. The handlers are
    ''' attached before the account becomes visible in moHA.
    ''' </summary>
    Private Sub Add(ByVal poAccount As Account)
        If Not moHA.Contains(poAccount.AccountID) Then
            AddHandler poAccount.OrderFill, AddressOf OrderFillHandler
            AddHandler poAccount.OrderFillLeg, AddressOf OrderFillLegHandler
            AddHandler poAccount.OrderAdded, AddressOf OrderAddedHandler
            AddHandler poAccount.OrderRemoved, AddressOf OrderRemovedHandler
            AddHandler poAccount.OrderUpdate, AddressOf OrderUpdateHandler
            AddHandler poAccount.AccountNotify, AddressOf AccountNotifyHandler

            AddHandler poAccount.AccountComplete, AddressOf AccountCompleteHandler
            AddHandler poAccount.AccountDetails, AddressOf AccountDetailsHandler
            AddHandler poAccount.AccountUpdate, AddressOf AccountUpdateHandler
            AddHandler poAccount.PositionUpdate, AddressOf PositionUpdateHandler

            AddHandler poAccount.OrderPerformance, AddressOf OrderPerformanceHandler

            moHA.Add(poAccount, poAccount.AccountID)
        End If
    End Sub

    ''' <summary>
    ''' Positional access in the order moHA keeps its entries.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Account
        Get
            Return DirectCast(moHA(index), Account)
        End Get
    End Property
    ''' <summary>
    ''' Lookup by ID; every routine in this class treats a Nothing result as an unknown account.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal AccountID As String) As Account
        Get
            Return DirectCast(moHA(AccountID), Account)
        End Get
    End Property
    Public Function Contains(ByVal AccountID As String) As Boolean
        Return moHA.Contains(AccountID)
    End Function
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property

    ''' <summary>
    ''' Yields the Account objects held in moHA, which is why the For Each loops in this class type
    ''' their variable as Account.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim loEnumerator As IEnumerator = moHA.GetEnumerator()
        Return loEnumerator
    End Function

    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Delegates to moHA.CloneHash and returns a Hashtable rather than another AccountList.
    ''' </summary>
    Public Function Clone() As Hashtable
        Return moHA.CloneHash()
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub
    ''' <summary>
    ''' Reports False, so a caller enumerating from another thread must hold EnterLock or SyncRoot
    ''' itself.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Account-level events from one account are wrapped in a new one-entry UpdateList, so
    ''' listeners handle the same type as for multi-account events such as the one from
    ''' ProcessAccountList2.
    ''' </summary>
    Private Sub AccountCompleteHandler(ByVal poAccount As Account)
        Dim loUpdate As New UpdateList
        loUpdate.Add(poAccount)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::AccountCompleteHandler raising AccountComplete", "API")
        RaiseEvent AccountComplete(loUpdate)
    End Sub
    Private Sub AccountDetailsHandler(ByVal poAccount As Account)
        Dim loUpdate As New UpdateList
        loUpdate.Add(poAccount)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::AccountDetailsHandler raising AccountDetails", "API")
        RaiseEvent AccountDetails(loUpdate)
    End Sub
    Private Sub AccountUpdateHandler(ByVal poAccount As Account)
        Dim loUpdate As New UpdateList
        loUpdate.Add(poAccount)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::AccountUpdateHandler raising AccountUpdate", "API")
        RaiseEvent AccountUpdate(loUpdate)
    End Sub
    ''' <summary>
    ''' Position events are wrapped in the same way, as a one-entry PositionUpdateList holding the
    ''' account and position pair.
    ''' </summary>
    Private Sub PositionUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position)
        Dim loUpdate As New PositionUpdateList
        loUpdate.Add(poAccount, poPosition)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::PositionUpdateHandler raising PositionUpdate", "API")
        RaiseEvent PositionUpdate(loUpdate)
    End Sub
    Private Sub AccountNotifyHandler(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::AccountNotifyHandler raising AccountNotify", "API")
        RaiseEvent AccountNotify(poAccount, psText, pbImportant)
    End Sub

    ''' <summary>
    ''' Order events are forwarded with their original arguments, so a listener on this list sees
    ''' every account's order events without hooking each account.
    ''' </summary>
    Private Sub OrderAddedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::OrderAddedHandler raising OrderAdded", "API")
        RaiseEvent OrderAdded(poAccount, poPosition, poOrders)
    End Sub
    Private Sub OrderUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::OrderUpdateHandler raising OrderUpdate", "API")
        RaiseEvent OrderUpdate(poAccount, poPosition, poOrders)
    End Sub
    Private Sub OrderRemovedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::OrderRemovedHandler raising OrderRemoved", "API")
        RaiseEvent OrderRemoved(poAccount, poPosition, poOrders)
    End Sub

    Private Sub OrderFillHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Order.Trade)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::OrderFillHandler raising OrderFill", "API")
        RaiseEvent OrderFill(poAccount, poPosition, poOrder, poTrade)
    End Sub
    Private Sub OrderFillLegHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As Order.TradeLeg)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::OrderFillLegHandler raising OrderFillLeg", "API")
        RaiseEvent OrderFillLeg(poAccount, poPosition, poOrder, poTradeLeg)
    End Sub
    Private Sub OrderPerformanceHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("AccountList::OrderPerformanceHandler raising OrderPerformance", "API")
        RaiseEvent OrderPerformance(poAccount, poPosition, poOrders)
    End Sub

#Region "Order Routing"
    ''' <summary>
    ''' The account is resolved by ID in this list instead of using poAccount directly, so the order
    ''' goes through this list's instance. An account not in the list yields Nothing rather than an
    ''' exception. A Nothing poAccount throws NullReferenceException on the AccountID read.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Dim loAccount As Account = Me(poAccount.AccountID)
        If loAccount Is Nothing Then
            Return Nothing
        Else
            Return loAccount.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
        End If
    End Function
    ''' <summary>
    ''' The shorter price overloads fill in defaults: no routing objects, OpenClose cast from -1, an
    ''' empty tag, zero trail ticks, ActivationType.None, an empty activation value and, where
    ''' omitted, a stop price of 0.0.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String) As Order
        Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double, ByVal pdblStopPrice As Double) As Order
        Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, pdblStopPrice, CType(-1, OpenClose), "", 0, ActivationType.None, "", Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal pdblLimitPrice As Double) As Order
        Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, pdblLimitPrice, 0.0, CType(-1, OpenClose), "", 0, ActivationType.None, "", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Tick-based family. VB picks the family by argument types: a limit argument of 100 (Integer)
    ''' selects these overloads, while 100.0 (Double) selects the price overloads above.
    ''' </summary>
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String, ByVal poUserRouting As OrderList.UserRouting, ByVal poAccountRouting As OrderList.AccountRouting) As Order
        Dim loAccount As Account = Me(poAccount.AccountID)
        If loAccount Is Nothing Then
            Return Nothing
        Else
            Return loAccount.SubmitNewOrder(poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, poUserRouting, poAccountRouting)
        End If
    End Function
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer, ByVal penOpenClose As OpenClose, ByVal psTag As String, ByVal piTrailTicks As Integer, ByVal penActivationType As ActivationType, ByVal psActivationValue As String) As Order
        Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, penOpenClose, psTag, piTrailTicks, penActivationType, psActivationValue, Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer, ByVal piStopTicks As Integer) As Order
        Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, piStopTicks, CType(-1, OpenClose), "", 0, ActivationType.None, "", Nothing, Nothing)
    End Function
    Public Function SubmitNewOrder(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, ByVal piLimitTicks As Integer) As Order
        Return SubmitNewOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, piLimitTicks, 0, CType(-1, OpenClose), "", 0, ActivationType.None, "", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Batch operations use the same lookup and return Nothing when the account is not in this
    ''' list.
    ''' </summary>
    Public Function SubmitOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.Submission
        Dim loAccount As Account = Me(poAccount.AccountID)
        If loAccount Is Nothing Then
            Return Nothing
        Else
            Return loAccount.SubmitOrders(poMarket)
        End If
    End Function
    Public Function ReviseOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.Revision
        Dim loAccount As Account = Me(poAccount.AccountID)
        If loAccount Is Nothing Then
            Return Nothing
        Else
            Return loAccount.ReviseOrders(poMarket)
        End If
    End Function
    Public Function PullOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.Pull
        Dim loAccount As Account = Me(poAccount.AccountID)
        If loAccount Is Nothing Then
            Return Nothing
        Else
            Return loAccount.PullOrders(poMarket)
        End If
    End Function
    Public Function RequestStatusOrders(ByVal poAccount As Account, ByVal poMarket As Market) As OrderList.StatusRequest
        Dim loAccount As Account = Me(poAccount.AccountID)
        If loAccount Is Nothing Then
            Return Nothing
        Else
            Return loAccount.RequestStatusOrders(poMarket)
        End If
    End Function
#End Region

#Region "Subscription"
    ''' <summary>
    ''' Always takes the lock, whatever the locking mode, because the timer thread replaces
    ''' moSubscribe under the same lock. For example, 45 calls in a row send two packets of 20 from
    ''' here, and the remaining 5 go out on the next timer tick. This needs moSubscribe, which
    ''' exists only in a list without a user.
    ''' </summary>
    Friend Sub Subscribe(ByVal poAccount As Account)
        Try
            EnterLock("AccountList::Subscribe")
            moSubscribe.Add(poAccount.AccountID, poAccount.LastUpdate)

            If moSubscribe.Count >= 20 Then
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("AccountList::Subscribe Sending Subscription Packet", "API")
                moHost.SendMessage(moSubscribe, False)

                ' The replacement batch takes the buffer setting current at this moment.
                moSubscribe = New MsgAccountSubscribe
                moSubscribe.Subscribe = menAccountBuffer
            End If
        Finally
            ExitLock("AccountList::Subscribe")
        End Try
    End Sub
    Friend Sub Unsubscribe(ByVal poAccount As Account)
        Try
            EnterLock("AccountList::Unsubscribe")
            ' Unsubscribe entries carry 0 where subscriptions carry the account's LastUpdate.
            moUnsubscribe.Add(poAccount.AccountID, 0L)

            If moUnsubscribe.Count >= 20 Then
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("AccountList::Unsubscribe Sending Unsubscription Packet", "API")
                moHost.SendMessage(moUnsubscribe, False)

                moUnsubscribe = New MsgAccountSubscribe
                moUnsubscribe.Subscribe = AccountBuffer.None
            End If
        Finally
            ExitLock("AccountList::Unsubscribe")
        End Try
    End Sub
#End Region

#Region "Timer"
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. The empty Catch swallows any
    ''' exception from naming that thread.
    ''' </summary>
    Private Sub moTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moTimer.Elapsed
        Try : Threading.Thread.CurrentThread.Name = "AccountList-Timer" : Catch ex As Exception : End Try
        If Not mbInTimer Then
            mbInTimer = True
            ' Non-blocking attempt: if Message or Subscribe holds the lock, this tick does nothing
            ' and the pending batches wait for the next second, so the timer thread never blocks
            ' here.
            If TryEnterLock("AccountList::moTimer_Elapsed") Then
                Try
                    ' Within one tick, the subscription batch is sent before the unsubscription
                    ' batch.
                    If moSubscribe.Count > 0 Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("AccountList::moTimer_Elapsed Sending Subscription Packet", "API")
                        moHost.SendMessage(moSubscribe, False)
                        moSubscribe = New MsgAccountSubscribe
                        moSubscribe.Subscribe = menAccountBuffer
                    End If

                    If moUnsubscribe.Count > 0 Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("AccountList::moTimer_Elapsed Sending Unsubscription Packet", "API")
                        moHost.SendMessage(moUnsubscribe, False)
                        moUnsubscribe = New MsgAccountSubscribe
                        moUnsubscribe.Subscribe = AccountBuffer.None
                    End If
                Finally
                    ExitLock("AccountList::moTimer_Elapsed")
                End Try
            End If
            ' Cleared outside the lock, so a tick that failed to get the lock also releases the
            ' guard.
            mbInTimer = False
        End If
    End Sub
#End Region

#Region "lock"
    ''' <summary>
    ''' Private lock object, used unless the host's locking mode is Host.
    ''' </summary>
    Private ReadOnly moSyncRoot As New Object
    ''' <summary>
    ''' In Host mode one lock is shared with everything that uses moHost.SyncRoot; otherwise each
    ''' list has its own. Every enter and exit reads this property again, so the locking mode must
    ''' stay the same between EnterLock and ExitLock.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            If moHost.Locking = Host.LockingMode.Host Then
                Return moHost.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property

    Private Overloads Function TryEnterLock() As Boolean
        Return TryEnterLock("")
    End Function
    ''' <summary>
    ''' Both paths return at once: the verbose path passes a zero timeout, and the single-argument
    ''' TryEnter does not wait. The verbose path also times the attempt and logs under Warning when
    ''' it took more than 1 ms.
    ''' </summary>
    Private Overloads Function TryEnterLock(ByVal psTag As String) As Boolean
        If goSwitchTrace_Locks.TraceVerbose Then
            Dim loTimer As New PerformanceTimer(True)

            Trace.WriteLine(String.Format("AccountList::TryEnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")
            Dim lbEntered As Boolean = Threading.Monitor.TryEnter(SyncRoot, 0)
            If lbEntered Then
                Trace.WriteLine(String.Format("AccountList::TryEnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds)), IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API"))
            Else
                Trace.WriteLine(String.Format("AccountList::TryEnterLock Thread [{0}, {1}] Tag [{2}] Failed Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds)), "Warning")
            End If
            Return lbEntered
        Else
            Return Threading.Monitor.TryEnter(SyncRoot)
        End If
    End Function
    Public Overloads Sub EnterLock()
        EnterLock("")
    End Sub
    ''' <summary>
    ''' Blocks until the lock is held. Each call must be matched by ExitLock on the same thread,
    ''' because Monitor.Exit from a thread that does not own the lock throws
    ''' SynchronizationLockException.
    ''' </summary>
    Public Overloads Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Dim loTimer As New PerformanceTimer(True)
            Trace.WriteLine(String.Format("AccountList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")
            Threading.Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("AccountList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds)), IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub
    Public Overloads Sub ExitLock()
        ExitLock("")
    End Sub
    ''' <summary>
    ''' The verbose path logs and times the release the same way EnterLock times acquisition, using
    ''' the Warning category above 1 ms.
    ''' </summary>
    Public Overloads Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Dim loTimer As New PerformanceTimer(True)

            Trace.WriteLine(String.Format("AccountList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")
            Threading.Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("AccountList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds)), IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            Threading.Monitor.Exit(SyncRoot)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Shows the single-account picker dialog. Any exception, including one from creating the form,
    ''' returns poDefault instead, and the form is disposed on every path. poDefault is ByRef but is
    ''' not reassigned here.
    ''' </summary>
    Public Function AccountPicker(ByRef poDefault As Account) As Account
        Dim loPicker As frmAccountPicker = Nothing
        Try
            loPicker = New frmAccountPicker
            AccountPicker = loPicker.DisplaySingle(moHost, poDefault)
        Catch loEx As Exception
            AccountPicker = poDefault
        Finally
            If loPicker IsNot Nothing Then loPicker.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Multi-select version with the same fallback to poDefault and the same disposal on every
    ''' path.
    ''' </summary>
    Public Function AccountPickerMulti(ByRef poDefault As ArrayList) As ArrayList
        Dim loPicker As frmAccountPicker = Nothing
        Try
            loPicker = New frmAccountPicker
            AccountPickerMulti = loPicker.DisplayMultiple(moHost, poDefault)
        Catch loEx As Exception
            AccountPickerMulti = poDefault
        Finally
            If loPicker IsNot Nothing Then loPicker.Dispose()
        End Try
    End Function

#Region "AccountList.UpdateList"
    ''' <summary>
    ''' Keyed by AccountID, so it holds one entry per account and Add throws on a repeated ID.
    ''' Enumeration runs over the Hashtable values, whose order is not defined and need not match
    ''' insertion order.
    ''' </summary>
    Public Class UpdateList
        Private moHash As New System.Collections.Hashtable
        Friend Sub New()

        End Sub
        Friend Sub Add(ByVal poAccount As Account)
            moHash.Add(poAccount.AccountID, poAccount)
        End Sub
        ''' <summary>
        ''' A missing ID returns Nothing, because the Hashtable indexer returns Nothing for an
        ''' absent key.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal AccountID As String) As Account
            Get
                Return DirectCast(moHash.Item(AccountID), Account)
            End Get
        End Property
        Public Function Contains(ByVal AccountID As String) As Boolean
            Return moHash.Contains(AccountID)
        End Function
        Public ReadOnly Property Count() As Integer
            Get
                Return moHash.Count
            End Get
        End Property
        Public Function GetEnumerator() As System.Collections.IEnumerator
            Dim loEnumerator As IEnumerator = moHash.Values.GetEnumerator()
            Return loEnumerator
        End Function
    End Class
#End Region

#Region "AccountList.PositionUpdateList"
    ''' <summary>
    ''' Backed by an ArrayList, so entries keep their insertion order, can be read by index and may
    ''' repeat the same account or position.
    ''' </summary>
    Public Class PositionUpdateList
        Private moCol As New System.Collections.ArrayList
        Friend Sub New()

        End Sub
        Friend Sub Add(ByVal poAccount As Account, ByVal poPosition As Position)
            moCol.Add(New PositionUpdate(poAccount, poPosition))
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As PositionUpdate
            Get
                Return DirectCast(moCol.Item(index), PositionUpdate)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property
        Public Function GetEnumerator() As System.Collections.IEnumerator
            Dim loEnumerator As IEnumerator = moCol.GetEnumerator()
            Return loEnumerator
        End Function

        ''' <summary>
        ''' Pairs an account with a position; both fields are ReadOnly and set only by the Friend
        ''' constructor.
        ''' </summary>
        Public Class PositionUpdate
            Public ReadOnly Account As Account
            Public ReadOnly Position As Position
            Friend Sub New(ByVal poAccount As Account, ByVal poPosition As Position)
                Account = poAccount
                Position = poPosition
            End Sub
        End Class
    End Class
#End Region

End Class
