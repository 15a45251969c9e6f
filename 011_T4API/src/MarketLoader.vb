''' <summary>
''' This class facilitates loading a market. It can be used to quickly load up a particular market 
''' correctly by exchange, productID, contractID and marketID. If market details are supplied it's 
''' possible to load a specific market and it's settings e.g. non standard tick rates.
''' </summary>
Public Class MarketLoader

    ''' <summary>
    ''' Raised with poMarket Nothing when the contract or the market could not be found. Complete is
    ''' already True when handlers run.
    ''' </summary>
    Public Event MarketLoadComplete(ByVal poMarketLoader As MarketLoader, ByVal poMarket As Market)

    Private moHost As Host
    Private msExchangeID As String
    Private msContractID As String
    Private msMarketID As String
    Private msMarketDetails As String
    Private mbAllowAlternate As Boolean

    Private WithEvents moContractLoader As ContractLoader
    Private WithEvents moMarkets As MarketList
    Private moMarket As Market
    Private mbComplete As Boolean = False
    Private moTag As Object

    Private mbLoadRequested As Boolean = False
    Private mbListHandled As Boolean = False
    Private ReadOnly moListLock As New Object

    ''' <summary>
    ''' Exchange ID
    ''' </summary>
    Public ReadOnly Property ExchangeID() As String
        Get
            ExchangeID = msExchangeID
        End Get
    End Property

    ''' <summary>
    ''' Contract ID
    ''' </summary>
    Public ReadOnly Property ContractID() As String
        Get
            ContractID = msContractID
        End Get
    End Property

    ''' <summary>
    ''' Market ID
    ''' </summary>
    Public ReadOnly Property MarketID() As String
        Get
            MarketID = msMarketID
        End Get
    End Property

    ''' <summary>
    ''' Market details ( for loading complex market details)
    ''' </summary>
    Public ReadOnly Property MarketDetails() As String
        Get
            MarketDetails = msMarketDetails
        End Get
    End Property

    ''' <summary>
    ''' Market object
    ''' </summary>
    Public ReadOnly Property Market() As Market
        Get
            Market = moMarket
        End Get
    End Property

    ''' <summary>
    ''' Whether this loading operation is complete
    ''' </summary>
    Public ReadOnly Property Complete() As Boolean
        Get
            Complete = mbComplete
        End Get
    End Property

    ''' <summary>
    ''' A user defined value
    ''' </summary>
    Public Property Tag() As Object
        Get
            Tag = moTag
        End Get

        Set(ByVal poTag As Object)
            moTag = poTag
        End Set
    End Property

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="poHost">The host object for the connection</param>
    Public Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    ''' <summary>
    ''' Load a particular market
    ''' </summary>
    ''' <param name="psExchangeID">Exchange ID</param>
    ''' <param name="psContractID">ContractID</param>
    ''' <param name="psMarketID">MarketID</param>
    Public Sub LoadMarket(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String)
        LoadMarket(psExchangeID, psContractID, psMarketID, False, "")
    End Sub

    ''' <summary>
    ''' When details are given, the lookup order is: the market with this ID if its details match,
    ''' then the first market in sorted order with equal details, then the market with this ID
    ''' regardless of details, then a benchmark market from the list if pbAllowAlternate. The public
    ''' overload passes no details and no alternate, so it resolves by market ID only.
    ''' </summary>
    Private Sub LoadMarket(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal pbAllowAlternate As Boolean, ByVal psMarketDetails As String)

        If mbLoadRequested = False Then
            mbLoadRequested = True
            msExchangeID = psExchangeID
            msContractID = psContractID
            msMarketID = psMarketID
            msMarketDetails = psMarketDetails
            mbAllowAlternate = pbAllowAlternate

            ' Assigning the WithEvents field hooks ContractLoadComplete to the handler below and
            ' unhooks any earlier loader.
            moContractLoader = New ContractLoader(moHost)
            moContractLoader.LoadContract(msExchangeID, msContractID)

        Else
            Throw New Exception("Only one request can be made per instance")

        End If

    End Sub

    Private Sub ContractLoaded()

        If moContractLoader.Contract IsNot Nothing Then
            ' Assigning the WithEvents list subscribes to MarketListComplete. A list that is
            ' already complete is resolved now; otherwise resolution waits for that event.
            moMarkets = moContractLoader.Contract.Markets
            If moMarkets.Complete Then
                MarketsLoaded()
            End If

        Else
            If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("MarketLoader::ContractLoaded [{0}], [{1}], [{2}]: Contract was not loaded.", msExchangeID, msContractID, msMarketID), "Warning")
            mbComplete = True
            RaiseEvent MarketLoadComplete(Me, Nothing)
        End If
    End Sub

    Private Sub MarketsLoaded()
        SyncLock moListLock
            If mbListHandled Then Exit Sub
            mbListHandled = True
        End SyncLock

        Dim loMarket As Market

        'Try to find market based on details matching
        'If the details are supplied and the marketID match...
        If msMarketDetails <> "" Then
            moMarket = moMarkets(msMarketID)

            'Then if the detail's don't match...
            If moMarket Is Nothing OrElse moMarket.Details <> msMarketDetails Then
                moMarket = Nothing

                'Look for a new market.
                For Each loMarket In moMarkets.GetSortedList
                    ' The first match in sorted order wins, and later markets with the same
                    ' details are ignored.
                    If loMarket.Details = msMarketDetails Then
                        moMarket = loMarket
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MarketLoader::MarketsLoaded [{0}], [{1}], [{2}], [{3}]: Using market based off details: [{4}, {5}].", msExchangeID, msContractID, msMarketID, msMarketDetails, moMarket.MarketID, moMarket.Description), "API")
                        Exit For
                    End If
                Next loMarket
            End If
        End If

        If moMarket Is Nothing Then
            ' Also reached when details were given but no market matched them, so here the ID
            ' alone decides.
            moMarket = moMarkets(msMarketID)
        End If

        ' The Count check keeps an empty list from being asked for a first market.
        If moMarket Is Nothing AndAlso mbAllowAlternate AndAlso moMarkets.Count > 0 Then
            moMarket = moMarkets.GetFirstMarket(StrategyType.Benchmark, msMarketDetails, True)
        End If

        If moMarket Is Nothing Then
            If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("MarketLoader::MarketsLoaded [{0}], [{1}], [{2}], [{3}]: Market was not found in market list for contract.", msExchangeID, msContractID, msMarketID, msMarketDetails), "Warning")
            mbComplete = True

            RaiseEvent MarketLoadComplete(Me, Nothing)
        Else
            mbComplete = True

            RaiseEvent MarketLoadComplete(Me, moMarket)

        End If

    End Sub

    Private Sub moContractLoader_ContractLoadComplete(ByVal poContractLoader As ContractLoader, ByVal poContract As Contract) Handles moContractLoader.ContractLoadComplete

        ' This path raises completion without the warning that ContractLoaded writes for a missing
        ' contract.
        If poContract Is Nothing Then
            mbComplete = True
            RaiseEvent MarketLoadComplete(Me, Nothing)
        Else
            ContractLoaded()
        End If

    End Sub

    Private Sub moMarkets_MarketListComplete(ByVal poMarketList As MarketList) Handles moMarkets.MarketListComplete

        MarketsLoaded()

    End Sub

End Class
