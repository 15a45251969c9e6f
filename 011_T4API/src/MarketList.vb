' Keeps a set of Market objects keyed by market ID and relays each member market's events to the
' list's own subscribers. A list is either the master list or a filtered subset built from
' exchange, contract, expiry, contract type and strategy criteria. A filtered list registers a
' filter ID with MarketData, adopts matching markets from MarketData's MarketDetails event, and
' can ask the server for the full set through Refresh. Incoming market messages reach the member
' market through the Process methods, found either by market ID or by a short ident that
' ProcessIdent must map first. Index access and CopyTo use a sorted list that is built lazily and
' dropped on every add. Callers coordinate access through EnterLock and ExitLock on a SyncRoot
' chosen by the host's locking mode.
Imports System.Threading
Imports T4.Messages

Public Class MarketList
    Implements ICollection

#Region "Events"

    ''' <summary>
    ''' Raised only by a filtered list, each time MarketData reports details for a market that
    ''' passes this list's criteria, even when that market is already a member.
    ''' </summary>
    Public Delegate Sub FilterMarketDetailsEventHandler(ByVal poMarketList As MarketList, ByVal poMarket As Market)
    Public Event FilterMarketDetails As FilterMarketDetailsEventHandler

    ''' <summary>
    ''' Raised when a list's contents are known: by a filtered list after a multi-market details
    ''' message or a filter result, and by the master list only through RaiseMarketListComplete,
    ''' which may pass a different list as the argument.
    ''' </summary>
    Public Delegate Sub MarketListCompleteEventHandler(ByVal poMarketList As MarketList)
    Public Event MarketListComplete As MarketListCompleteEventHandler

    ''' <summary>
    ''' This and the remaining events are re-raised unchanged from the member markets, whose own
    ''' events are wired to the private relay handlers when a market is added.
    ''' </summary>
    Public Delegate Sub MarketDetailsEventHandler(ByVal poMarket As Market)
    Public Event MarketDetails As MarketDetailsEventHandler

    Public Delegate Sub MarketDepthUpdateEventHandler(ByVal poMarket As Market)
    Public Event MarketDepthUpdate As MarketDepthUpdateEventHandler

    Public Delegate Sub MarketDepthTradeEventHandler(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As Date)
    Public Event MarketDepthTrade As MarketDepthTradeEventHandler

    Public Delegate Sub MarketSettlementEventHandler(ByVal poMarket As Market)
    Public Event MarketSettlement As MarketSettlementEventHandler

    Public Delegate Sub MarketHighLowEventHandler(ByVal poMarket As Market)
    Public Event MarketHighLow As MarketHighLowEventHandler

    Public Delegate Sub MarketTradeVolumeEventHandler(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)
    Public Event MarketTradeVolume As MarketTradeVolumeEventHandler

    Public Delegate Sub MarketTradeHistoryEventHandler(ByVal poMarket As Market)
    Public Event MarketTradeHistory As MarketTradeHistoryEventHandler

    ''' <summary>
    ''' Depth buffer and levels are ByRef, so values a subscriber assigns flow back through the
    ''' relay handler to the market that raised its own MarketCheckSubscription.
    ''' </summary>
    Public Delegate Sub MarketCheckSubscriptionEventHandler(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
    Public Event MarketCheckSubscription As MarketCheckSubscriptionEventHandler

    Public Delegate Sub MarketTickDataEventHandler(ByVal poMarket As Market, ByVal poTickData As Market.TickData)
    Public Event MarketTickData As MarketTickDataEventHandler

    Public Delegate Sub MarketBarDataEventHandler(ByVal poMarket As Market, ByVal poBarData As Market.BarData)
    Public Event MarketBarData As MarketBarDataEventHandler

    Public Delegate Sub ChartDataRequestFailedEventHandler(ByVal poMarket As Market, ByVal psRequestID As String)
    Public Event ChartDataRequestFailed As ChartDataRequestFailedEventHandler

#End Region

    ''' <summary>
    ''' Builds a list without filter criteria; pbMaster marks the master list, which skips the
    ''' filter checks, completion handling and Refresh that only non-master lists perform.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, ByVal pbMaster As Boolean)
        moData = poData
        mbMaster = pbMaster
    End Sub

    ''' <summary>
    ''' Filtered list: it stays empty until matching markets arrive from MarketData events or from a
    ''' Refresh result.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, _
                   ByVal psExchangeID As String, _
                   ByVal psContractID As String, _
                   ByVal piExpiryDate As Integer, _
                   ByVal penContractType As ContractType, _
                   ByVal penStrategyType As StrategyType, _
                   ByVal pbIncludeExpired As Boolean)

        moData = poData
        mbMaster = False
        ' A fresh upper-case GUID identifies this filter; it is registered with MarketData below
        ' and sent in every Refresh request, so each filtered list has its own ID.
        msFilterID = UCase(System.Guid.NewGuid.ToString)
        msExchangeID = psExchangeID
        msContractID = psContractID
        miExpiryDate = piExpiryDate
        menContractType = penContractType
        menStrategyType = penStrategyType
        mbIncludeExpired = pbIncludeExpired

        moData.AddFilter(Me, msFilterID)

    End Sub

    ''' <summary>
    ''' WithEvents lets moData_MarketDetails receive MarketData's MarketDetails event through its
    ''' Handles clause.
    ''' </summary>
    Private WithEvents moData As MarketData

#Region "Container functions"

    ''' <summary>
    ''' Position refers to the sorted order from GetSortedList, not insertion order; an index
    ''' outside 0 to Count-1 throws from the ArrayList.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Market
        Get
            Return GetSortedList.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than throwing when the market ID is not a member.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal MarketID As String) As Market
        Get
            Dim poMarket As Market = Nothing

            moHash.TryGetValue(MarketID, poMarket)

            Return poMarket

        End Get
    End Property

    Public Function Contains(ByVal MarketID As String) As Boolean
        Return moHash.ContainsKey(MarketID)
    End Function

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHash.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the dictionary's values directly, so the order need not match the sorted order
    ''' used by Item(index) and CopyTo.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements ICollection.GetEnumerator

        GetEnumerator = moHash.Values.GetEnumerator

    End Function

    ''' <summary>
    ''' Returns a new Hashtable holding the same market ID to Market entries; adding to or removing
    ''' from it does not change this list.
    ''' </summary>
    Public Function Clone() As Hashtable
        Return New Hashtable(CType(moHash, IDictionary))
    End Function

    Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
        Dim poList As ArrayList
        poList = GetSortedList()
        poList.CopyTo(array, index)
    End Sub

    ''' <summary>
    ''' Reports False because members are not guarded internally; callers lock SyncRoot through
    ''' EnterLock and ExitLock.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Primary store keyed by MarketID; Count, Contains and the string indexer read it directly.
    ''' </summary>
    Private moHash As New System.Collections.Generic.Dictionary(Of String, Market)
    ''' <summary>
    ''' Cached copy of the members sorted by MarketComparer; Nothing means stale, and Add resets it
    ''' so the next GetSortedList rebuilds it.
    ''' </summary>
    Private moSortedMarketList As ArrayList = Nothing
    ''' <summary>
    ''' Maps a MarketIdent, as sent in MsgMarketIdent, to its Market so the Depth2, Settlement2 and
    ''' HighLow2 messages can be routed; only ProcessIdent fills it.
    ''' </summary>
    Private moMarketIdents As New Hashtable

    ''' <summary>
    ''' Returns the cached list itself, not a copy, so a caller holding it keeps an older snapshot
    ''' once a new market is added and the cache is rebuilt.
    ''' </summary>
    Public Function GetSortedList() As ArrayList

        If moSortedMarketList Is Nothing Then
            moSortedMarketList = New ArrayList(moHash.Values)
            moSortedMarketList.Sort(New MarketComparer)
        End If

        Return moSortedMarketList

    End Function

#End Region

    ''' <summary>
    ''' Resolves this list's ExchangeID and then ContractID through MarketData; returns Nothing when
    ''' the exchange is unknown or any lookup throws, the exception being traced.
    ''' </summary>
    Friend Function GetContract() As Contract

        Dim poContract As Contract = Nothing

        Try

            Dim poExchange As Exchange = moData.Exchanges(ExchangeID)

            If poExchange IsNot Nothing Then
                poContract = poExchange.Contracts(ContractID)
            End If

        Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("MarketList::GetContract Error: {0}", ex.ToString), "Error")
        End Try

        Return poContract

    End Function

    ''' <summary>
    ''' Scans in sorted order for the first enabled market with the given strategy type and details
    ''' text; the default empty text matches only markets whose Details is empty. With no match,
    ''' pbReturnSomething returns the first sorted market regardless of Enabled, strategy or
    ''' details, so sorted markets A (disabled) and B (enabled, other strategy) give A. An empty
    ''' list, or pbReturnSomething False with no match, gives Nothing.
    ''' </summary>
    Friend Function GetFirstMarket(ByVal penStrategyType As StrategyType, Optional ByVal psMarketDetails As String = "", Optional ByVal pbReturnSomething As Boolean = True) As Market

        Dim poMarkets = GetSortedList()

        For Each poMarket As Market In poMarkets
            If poMarket.Enabled AndAlso poMarket.StrategyType = penStrategyType AndAlso poMarket.Details = psMarketDetails Then
                Return poMarket
            End If
        Next

        If poMarkets.Count > 0 Then

            If pbReturnSomething Then
                Return poMarkets.Item(0)
            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Collects enabled call and put markets of the given strategy type that share one expiry. With
    ''' piExpiry 0 the expiry is taken from the first such market in sorted order, so sorted
    ''' expiries 5, 5, 7 return the first two markets; a non-zero piExpiry is used as given. Any
    ''' exception is traced and the markets gathered so far are returned.
    ''' </summary>
    Friend Function GetFirstOptionMarkets(ByVal penStrategyType As StrategyType, ByVal piExpiry As Integer) As ArrayList

        Dim poMarkets = New ArrayList

        Try

            Dim poMarketList = GetSortedList()
            Dim piExpiryDate As Integer = piExpiry

            For Each poMarket As Market In poMarketList
                If poMarket.Enabled AndAlso poMarket.StrategyType = penStrategyType Then
                    If poMarket.ContractType = ContractType.Call OrElse poMarket.ContractType = ContractType.Put Then
                        ' Only the first qualifying market sets the expiry; after that
                        ' piExpiryDate is non-zero and stays fixed.
                        If piExpiryDate = 0 Then
                            piExpiryDate = poMarket.ExpiryDate
                        End If
                        If poMarket.ExpiryDate = piExpiryDate Then
                            poMarkets.Add(poMarket)
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("MarketList::GetFirstOptionMarkets Error: {0}", ex.ToString), "Error")
        End Try

        Return poMarkets

    End Function

    ''' <summary>
    ''' Returns MarketData's send result, which Refresh keeps as its pending flag.
    ''' </summary>
    Friend Function SendMessage(ByVal poMessage As Message) As Boolean
        Return moData.SendMessage(poMessage)
    End Function

    ''' <summary>
    ''' Asks every member market to resubscribe. This list's own lock is held for the loop only in
    ''' TreeBeneath locking mode, and the Finally releases it even if a market throws, so enter and
    ''' exit stay paired.
    ''' </summary>
    Friend Sub InitialiseConnectionData()

        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("MarketList::InitialiseConnectionData")
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("MarketList::InitialiseConnectionData Resubscribing to markets", "API")

            For Each poMarket As Market In moHash.Values
                poMarket.Resubscribe()
            Next

        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("MarketList::InitialiseConnectionData")
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of InitialiseConnectionData, passing the disconnect to each member market under the
    ''' same conditional lock.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()

        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("MarketList::DeInitialiseConnectionData")

            For Each poMarket As Market In moHash.Values
                poMarket.DeInitialiseConnectionData()
            Next
        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("MarketList::DeInitialiseConnectionData")
        End Try

    End Sub

    ''' <summary>
    ''' Messages for markets that are not members are dropped silently; every handler below that
    ''' receives a MarketID follows the same lookup-then-delegate pattern.
    ''' </summary>
    Friend Sub ProcessDepth(poMessage As Message)

        Dim poDetails As MsgMarketDepth = poMessage

        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessDepth(poDetails)

    End Sub

    ''' <summary>
    ''' The ident form carries a short MarketIdent instead of a MarketID and wraps the depth
    ''' payload. The market is found only if ProcessIdent has already mapped that ident; the
    ''' Hashtable indexer yields Nothing for an unknown key, so unmapped messages are dropped.
    ''' </summary>
    Friend Sub ProcessDepth2(poMessage As Message)

        Dim poDetails As MsgMarketDepth2 = poMessage
        Dim poMarket As Market = moMarketIdents(poDetails.MarketIdent)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessDepth(poDetails.Depth)
    End Sub

    Friend Sub ProcessDepthUpdate(poMessage As Message)

        Dim poDetails As MsgMarketDepthUpdate = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessDepthUpdate(poDetails)

    End Sub

    Friend Sub ProcessDepthTrade(poMessage As Message)

        Dim poDetails As MsgMarketDepthTrade2 = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessDepthTrade(poDetails)

    End Sub

    Friend Sub ProcessSettlement(poMessage As Message)

        Dim poDetails As MsgMarketSettlement = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessSettlement(poDetails)

    End Sub

    ''' <summary>
    ''' Routed through the ident map like ProcessDepth2, passing the inner settlement payload.
    ''' </summary>
    Friend Sub ProcessSettlement2(poMessage As Message)

        Dim poDetails As MsgMarketSettlement2 = poMessage
        Dim poMarket As Market = moMarketIdents(poDetails.MarketIdent)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessSettlement(poDetails.Settlement)

    End Sub

    Friend Sub ProcessSnapshot(poMessage As Message)

        Dim poDetails As MsgMarketSnapshot = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessSnapshot(poDetails)

    End Sub

    Friend Sub ProcessHighLow(poMessage As Message)

        Dim poDetails As MsgMarketHighLow = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessHighLow(poDetails)

    End Sub

    ''' <summary>
    ''' Routed through the ident map like ProcessDepth2, passing the inner high/low payload.
    ''' </summary>
    Friend Sub ProcessHighLow2(poMessage As Message)

        Dim poDetails As MsgMarketHighLow2 = poMessage
        Dim poMarket As Market = moMarketIdents(poDetails.MarketIdent)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessHighLow(poDetails.HighLow)

    End Sub

    Friend Sub ProcessPriceLimits(poMessage As Message)

        Dim poDetails As MsgMarketPriceLimits = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessPriceLimits(poDetails)

    End Sub

    Friend Sub ProcessTradeVolume(poMessage As Message)

        Dim poDetails As MsgMarketTradeVolume = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessTradeVolume(poDetails)

    End Sub

    Friend Sub ProcessTradeHistory(poMessage As Message)

        Dim poDetails As MsgMarketTradeHistory = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then
            Exit Sub
        End If

        poMarket.ProcessTradeHistory(poDetails)

    End Sub

    ''' <summary>
    ''' A new market is created, filled and only then added, so Add wires its events after its
    ''' details are set. An existing market is updated only when pbIncludeExpired is False; with
    ''' True its current details are kept. The market is returned in every case.
    ''' </summary>
    Friend Function ProcessDetails(ByVal poMessage As Message, ByVal pbIncludeExpired As Boolean) As Market

        Dim poDetails As MsgMarketDetails = poMessage
        Dim poMarket As Market = Me.Item(poDetails.MarketID)

        If poMarket Is Nothing Then

            poMarket = New Market(moData, poDetails.MarketID)
            poMarket.ProcessDetails(poDetails)
            Me.Add(poMarket)

        ElseIf pbIncludeExpired = False Then

            poMarket.ProcessDetails(poDetails)

        End If

        Return poMarket

    End Function

    ''' <summary>
    ''' Rebinds an ident to the market with the given MarketID. The old entry is removed first
    ''' because Hashtable.Add throws on an existing key. If the market is not a member, the ident
    ''' stays unmapped and the error is traced, so later ident messages for it are dropped.
    ''' </summary>
    Friend Sub ProcessIdent(ByVal poMessage As Message)

        Dim poDetails As MsgMarketIdent = poMessage
        Dim poMarket As Market

        moMarketIdents.Remove(poDetails.MarketIdent)
        poMarket = Me.Item(poDetails.MarketID)

        If poMarket IsNot Nothing Then
            moMarketIdents.Add(poDetails.MarketIdent, poMarket)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("MarketList::ProcessIdent MarketID [{0}] not found for MarketIdent [{1}]", poDetails.MarketID, poDetails.MarketIdent), "Error")
        End If

    End Sub

    ''' <summary>
    ''' Processes each inner details message in order and returns the resulting markets in that same
    ''' order, one per message, duplicates included.
    ''' </summary>
    Friend Function ProcessDetailsMulti(ByVal poMessage As Message, ByVal pbIncludeExpired As Boolean) As ArrayList

        Dim poDetails As MsgMarketDetailsMulti = poMessage
        Dim poMarket As Market
        Dim poMarketArray As New ArrayList

        For Each poListMessage As Message In poDetails
            poMarket = ProcessDetails(poListMessage, pbIncludeExpired)

            poMarketArray.Add(poMarket)
        Next

        ' Only a non-master list marks itself complete and raises MarketListComplete here; the
        ' master list does so through RaiseMarketListComplete.
        If mbMaster = False Then
            mbComplete = True
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::ProcessDetailsMulti raising MarketListComplete", "API")
            RaiseEvent MarketListComplete(Me)
        End If

        Return poMarketArray

    End Function

    ''' <summary>
    ''' Handles the server's answer to a Refresh filter request: markets are added, skipping ones
    ''' already present. Complete is then set and Pending cleared, so another Refresh can be sent,
    ''' before MarketListComplete is raised.
    ''' </summary>
    Friend Sub ProcessFilterResult(ByVal poCol As ArrayList)

        Dim poMarket As Market

        For Each poMarket In poCol
            Me.Add(poMarket)
        Next

        mbComplete = True
        mbPending = False

        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::ProcessFilterResult raising MarketListComplete", "API")
        RaiseEvent MarketListComplete(Me)
    End Sub

    ''' <summary>
    ''' Raises MarketListComplete on the master list only, passing the given list rather than Me as
    ''' the event argument.
    ''' </summary>
    Friend Sub RaiseMarketListComplete(ByVal poList As MarketList)

        If mbMaster = True Then
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::RaiseMarketListComplete raising MarketListComplete", "API")
            RaiseEvent MarketListComplete(poList)
        End If

    End Sub

    ''' <summary>
    ''' Ignores a market already present, so its events are wired to the relay handlers at most once
    ''' per list. The sorted cache is cleared before the insert, and a failure while storing or
    ''' wiring is traced rather than rethrown.
    ''' </summary>
    Private Sub Add(ByVal poMarket As Market)

        If moHash.ContainsKey(poMarket.MarketID) = False Then

            moSortedMarketList = Nothing

            Try
                moHash.Item(poMarket.MarketID) = poMarket

                AddHandler poMarket.MarketDetails, AddressOf MarketDetailsHandler
                AddHandler poMarket.MarketDepthUpdate, AddressOf MarketDepthUpdateHandler
                AddHandler poMarket.MarketDepthTrade, AddressOf MarketDepthTradeHandler
                AddHandler poMarket.MarketHighLow, AddressOf MarketHighLowHandler
                AddHandler poMarket.MarketTradeVolume, AddressOf MarketTradeVolumeHandler
                AddHandler poMarket.MarketTradeHistory, AddressOf MarketTradeHistoryHandler
                AddHandler poMarket.MarketSettlement, AddressOf MarketSettlementHandler
                AddHandler poMarket.MarketCheckSubscription, AddressOf MarketCheckSubscriptionHandler
                AddHandler poMarket.MarketTickData, AddressOf MarketTickDataHandler
                AddHandler poMarket.MarketBarData, AddressOf MarketBarDataHandler
                AddHandler poMarket.ChartDataRequestFailed, AddressOf ChartDataRequestFailedHandler

            Catch ex As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("MarketList::Add Error: " & ex.ToString, "Error")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' For a filtered list, adopts any market MarketData reports that matches the criteria.
    ''' Exchange and contract must match exactly, while an expiry of 0 or an Unset contract type or
    ''' strategy type matches anything; with expiry 0 and contract type Unset, for example, every
    ''' strategy-matching market of that exchange and contract is added. The master list ignores
    ''' this event.
    ''' </summary>
    Private Sub moData_MarketDetails(ByVal poMarket As Market) Handles moData.MarketDetails

        If mbMaster = False Then

            If poMarket.ExchangeID = msExchangeID AndAlso _
                    poMarket.ContractID = msContractID Then

                If poMarket.ExpiryDate = miExpiryDate OrElse miExpiryDate = 0 Then

                    If poMarket.ContractType = menContractType OrElse menContractType = ContractType.Unset Then

                        If poMarket.StrategyType = menStrategyType OrElse menStrategyType = StrategyType.Unset Then

                            Add(poMarket)

                            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::moData_MarketDetails raising FilterMarketDetails", "API")
                            RaiseEvent FilterMarketDetails(Me, poMarket)

                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Set once the list's contents have been delivered, and cleared by Refresh.
    ''' </summary>
    Private mbComplete As Boolean
    ''' <summary>
    ''' True from a successfully sent filter request until ProcessFilterResult handles the answer.
    ''' </summary>
    Private mbPending As Boolean
    ''' <summary>
    ''' Sends a filter request built from this list's criteria and filter ID. Complete is cleared at
    ''' once, and Pending takes the result of SendMessage, so a failed send leaves Pending False and
    ''' Refresh can be tried again. Calls on the master list, or while a request is pending, do
    ''' nothing.
    ''' </summary>
    Public Sub Refresh()

        ' Make sure this is a subset list and a refresh isn't already pending (pending cleared when MarketListComplete arrives)

        If mbMaster = False AndAlso mbPending = False Then

            ' Unset the complete flag and set the pending flag

            mbComplete = False

            Dim poMessage As New MsgMarketFilterRequest

            poMessage.FilterID = msFilterID
            poMessage.ExchangeID = msExchangeID
            poMessage.ContractID = msContractID
            poMessage.ExpiryDate = miExpiryDate
            poMessage.ContractType = menContractType
            poMessage.StrategyType = menStrategyType
            poMessage.IncludeExpired = mbIncludeExpired

            mbPending = SendMessage(poMessage)

        End If

    End Sub

    Private msFilterID As String
    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Integer
    Private menContractType As ContractType
    Private menStrategyType As StrategyType
    Private mbIncludeExpired As Boolean
    Private mbMaster As Boolean

    ''' <summary>
    ''' True after ProcessFilterResult, or after ProcessDetailsMulti on a non-master list; False
    ''' from Refresh until the answer arrives.
    ''' </summary>
    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public ReadOnly Property IncludeExpired() As Boolean
        Get
            Return mbIncludeExpired
        End Get
    End Property

    ''' <summary>
    ''' The filter criteria below are fixed at construction; the master list leaves them at their
    ''' defaults.
    ''' </summary>
    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return miExpiryDate
        End Get
    End Property

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return menStrategyType
        End Get
    End Property

    ''' <summary>
    ''' Relay handlers, attached per market in Add, only trace and re-raise, so subscribers to the
    ''' list receive events from every member market.
    ''' </summary>
    Private Sub MarketDetailsHandler(ByVal poMarket As Market)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketDetailsHandler raising MarketDetails", "API")
        RaiseEvent MarketDetails(poMarket)
    End Sub

    Private Sub MarketDepthUpdateHandler(ByVal poMarket As Market)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketDepthUpdateHandler raising MarketDepthUpdate", "API")
        RaiseEvent MarketDepthUpdate(poMarket)
    End Sub

    Private Sub MarketDepthTradeHandler(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As Date)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketDepthTradeHandler raising MarketDepthTrade", "API")
        RaiseEvent MarketDepthTrade(poMarket, piLastTradeTicks, piLastTradeVolume, piLastTradeTotalVolume, piTotalTradedVolume, pbDueToSpread, penAtBidOrOffer, pdTime)
    End Sub

    Private Sub MarketSettlementHandler(ByVal poMarket As Market)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketSettlementHandler raising MarketSettlement", "API")
        RaiseEvent MarketSettlement(poMarket)
    End Sub

    Private Sub MarketHighLowHandler(ByVal poMarket As Market)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketHighLowHandler raising MarketHighLow", "API")
        RaiseEvent MarketHighLow(poMarket)
    End Sub

    Private Sub MarketTradeVolumeHandler(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketTradeVolumeHandler raising MarketTradeVolume", "API")
        RaiseEvent MarketTradeVolume(poMarket, poChanges)
    End Sub

    Private Sub MarketTradeHistoryHandler(ByVal poMarket As Market)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketTradeHistoryHandler raising MarketTradeHistory", "API")
        RaiseEvent MarketTradeHistory(poMarket)
    End Sub

    Private Sub MarketCheckSubscriptionHandler(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketCheckSubscription raising MarketCheckSubscription", "API")
        RaiseEvent MarketCheckSubscription(poMarket, penDepthBuffer, penDepthLevels)
    End Sub

    Private Sub MarketTickDataHandler(ByVal poMarket As Market, ByVal poTickData As Market.TickData)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketTickDataHandler raising MarketTickData", "API")
        RaiseEvent MarketTickData(poMarket, poTickData)
    End Sub

    Private Sub MarketBarDataHandler(ByVal poMarket As Market, ByVal poBarData As Market.BarData)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::MarketBarDataHandler raising MarketBarData", "API")
        RaiseEvent MarketBarData(poMarket, poBarData)
    End Sub

    Private Sub ChartDataRequestFailedHandler(ByVal poMarket As Market, ByVal psRequestID As String)
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("MarketList::ChartDataRequestFailedHandler raising ChartDataRequestFailed", "API")
        RaiseEvent ChartDataRequestFailed(poMarket, psRequestID)
    End Sub

#Region "Locking"

    ''' <summary>
    ''' Per-list lock object, used unless the host's locking mode calls for the host-wide SyncRoot.
    ''' </summary>
    Private ReadOnly moSyncRoot As Object = New Object

    ''' <summary>
    ''' In Host locking mode every list returns the host's SyncRoot, so one lock covers them all;
    ''' otherwise each list locks only its own object.
    ''' </summary>
    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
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
    ''' Blocks until the lock on SyncRoot is held. With lock tracing on, the wait is timed and
    ''' logged under Warning instead of API when it exceeds 1 ms; psTag only labels the trace lines.
    ''' Each call must be matched by ExitLock on the same thread, since Monitor tracks ownership per
    ''' thread.
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("MarketList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim poTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("MarketList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(poTimer.StopMilliseconds)), IIf(Convert.ToInt32(poTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' Releases the lock taken by EnterLock; Monitor.Exit throws if the calling thread does not
    ''' hold it. The traced branch times the release the same way EnterLock times the wait.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("MarketList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim poTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("MarketList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(poTimer.StopMilliseconds)), IIf(Convert.ToInt32(poTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Exit(SyncRoot)
        End If
    End Sub

#End Region

End Class
