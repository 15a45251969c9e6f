Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Xml
Imports T4.API
Imports T4.Connections
Imports T4.Messages
Imports Xunit

''' <summary>
''' The client API (part 011) from behind its licence check: no licence value exists, so Host is
''' built the way its constructor goes on after that check, and its connection logs in to this
''' test, which plays the broker's host on 127.0.0.1 with part 012's listener and hands the API
''' the server's messages.
''' </summary>
Public Class T4APITests
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private moListener As ConnectionSvr
    Private ReadOnly moServers As New List(Of Connection)
    Private ReadOnly moConnected As New ManualResetEvent(False)
    Private ReadOnly moReceived As New List(Of Message)
    Private ReadOnly moGotMessage As New AutoResetEvent(False)
    Private moHost As Host

    Public Sub Dispose() Implements IDisposable.Dispose
        If moHost IsNot Nothing Then moHost.Dispose()
        If moListener IsNot Nothing Then moListener.StopListening()
    End Sub

#Region " The server side "

    Private Function Listen() As Integer
        Dim loProbe As New TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        Dim liPort As Integer = CType(loProbe.LocalEndpoint, IPEndPoint).Port
        loProbe.Stop()
        Dim loSettings As New Hashtable
        loSettings("Type") = "SocketConnectionSvr"
        loSettings("HostAddress") = "127.0.0.1:" & liPort
        loSettings("Timer") = "1000"
        moListener = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(loSettings))
        AddHandler moListener.Connection, AddressOf OnServerConnection
        Assert.True(moListener.StartListening())
        Return liPort
    End Function

    Private Sub OnServerConnection(ByVal poServer As ConnectionSvr, ByVal poConnection As Connection)
        SyncLock moServers
            moServers.Add(poConnection)
        End SyncLock
        AddHandler poConnection.Message, Sub(poCon As Connection, poMessage As Message)
                                             poMessage.TagData1 = poCon
                                             SyncLock moReceived
                                                 moReceived.Add(poMessage)
                                             End SyncLock
                                             moGotMessage.Set()
                                         End Sub
        poConnection.ReadyForMessages = True
        moConnected.Set()
    End Sub

    ''' <summary>
    ''' The next message of a kind that the API has sent to the server.
    ''' </summary>
    Private Function Sent(Of T As Message)(Optional ByVal poWhich As Func(Of T, Boolean) = Nothing) As T
        Dim ldDeadline As Date = Now.AddSeconds(10)
        Do
            SyncLock moReceived
                For Each loMessage As T In moReceived.OfType(Of T)()
                    If poWhich Is Nothing OrElse poWhich(loMessage) Then
                        moReceived.Remove(loMessage)
                        Return loMessage
                    End If
                Next
            End SyncLock
            Assert.True(Now < ldDeadline, "the API sent no " & GetType(T).Name)
            moGotMessage.WaitOne(100)
        Loop
    End Function

    ''' <summary>
    ''' Sends the server's messages on the connection that a request came on.
    ''' </summary>
    Private Shared Sub ReplyTo(ByVal poRequest As Message, ByVal ParamArray paMessages() As Message)
        For Each loMessage As Message In paMessages
            Assert.True(CType(poRequest.TagData1, Connection).SendMessage(loMessage))
        Next
    End Sub

    ''' <summary>
    ''' Sends the server's messages on the API's first connection.
    ''' </summary>
    Private Sub Reply(ByVal ParamArray paMessages() As Message)
        For Each loMessage As Message In paMessages
            Assert.True(moServers(0).SendMessage(loMessage))
        Next
    End Sub

    Private Shared Sub WaitUntil(ByVal poCondition As Func(Of Boolean), ByVal psWhat As String)
        Dim ldDeadline As Date = Now.AddSeconds(10)
        While Not poCondition()
            Assert.True(Now < ldDeadline, psWhat)
            Thread.Sleep(20)
        End While
    End Sub

#End Region

#Region " The client side, behind the licence check "

    ''' <summary>
    ''' A Host whose constructor has run up to the licence check and stopped there, as it must
    ''' with no licence value; the test then goes on with the constructor's remaining steps. The
    ''' server list is the one the configuration service would give, pointing at this machine,
    ''' and there is no receive queue (the "UseReceiveQueue" setting "0").
    ''' </summary>
    Private Function StartHost(ByVal psUsername As String) As Host
        Dim liPort As Integer = Listen()
        Dim loHost As Host = CType(FormatterServices.GetUninitializedObject(GetType(Host)), Host)
        Dim loConstructor As ConstructorInfo = GetType(Host).GetConstructors().Single(Function(c) c.GetParameters().Length = 7)
        Dim loCheck As Exception = Assert.Throws(Of TargetInvocationException)(Sub() loConstructor.Invoke(loHost, New Object() {APIServerType.Simulator, "Tests", "", "Firm", psUsername, "secret", ""}))
        Assert.True(TypeOf loCheck.InnerException Is FormatException, loCheck.InnerException.ToString())

        SetField(loHost, "msAppName", "Tests")
        SetField(loHost, "msSpecificServer", "")
        Dim loConfig As New XmlDocument
        loConfig.LoadXml(String.Format("<T4API URL='http://localhost'><Connections><Local Type='SocketConnection' HostAddress='127.0.0.1:{0}' Description='Local' Timer='1000'/></Connections><ChartDataConnections><Chart Type='SocketConnection' HostAddress='127.0.0.1:{0}' Description='Chart' Timer='1000'/></ChartDataConnections></T4API>", liPort))
        SetField(loHost, "moConfig", New APIConfigurationSectionHandler().Create(Nothing, Nothing, loConfig.DocumentElement))
        SetField(loHost, "moPerformance", Make("Performance"))
        SetField(loHost, "moMarketData", Make("MarketData", loHost))
        SetField(loHost, "moAccountList", Make("AccountList", loHost, Nothing))
        Dim loUsers As Object = Make("UserList", loHost)
        SetField(loHost, "moUserList", loUsers)
        GetType(Host).GetProperty("moMasterUser", Flags).SetValue(loHost, Invoke(loUsers, "CreateMasterUser", psUsername, "secret", ""))
        moHost = loHost
        Invoke(loHost, "SetupConnections")
        Assert.True(moConnected.WaitOne(10000), "the API did not connect")
        Return loHost
    End Function

    Private Shared Function Make(ByVal psType As String, ByVal ParamArray paArgs() As Object) As Object
        Return Activator.CreateInstance(GetType(Host).Assembly.GetType("T4.API." & psType), Flags, Nothing, paArgs, Nothing)
    End Function

    Private Shared Sub SetField(ByVal poObject As Object, ByVal psName As String, ByVal poValue As Object)
        poObject.GetType().GetField(psName, Flags).SetValue(poObject, poValue)
    End Sub

    Private Shared Function Invoke(ByVal poObject As Object, ByVal psName As String, ByVal ParamArray paArgs() As Object) As Object
        Return poObject.GetType().GetMethod(psName, Flags).Invoke(poObject, paArgs)
    End Function

    Private Shared Function LoginResponse(ByVal poLogin As MsgLogin, ByVal penResult As LoginResult) As MsgLoginResponse
        Dim loResponse As New MsgLoginResponse
        loResponse.UserName = poLogin.Username
        loResponse.UserID = If(penResult = LoginResult.Success, "U1", "")
        loResponse.Result = penResult
        loResponse.Roles = "|Charting|"
        loResponse.ServerName = "Local"
        loResponse.ServerVersion = "4.0.10"
        Return loResponse
    End Function

    ''' <summary>
    ''' A logged in Host: the login response and the user settings have been handed to it.
    ''' </summary>
    Private Function LoggedIn() As Host
        Dim loHost As Host = StartHost("trader")
        Dim lbSuccess As Boolean = False
        AddHandler loHost.LoginSuccess, Sub() lbSuccess = True
        Reply(LoginResponse(Sent(Of MsgLogin)(), LoginResult.Success))
        Dim loSettings As MsgUserSettings = Sent(Of MsgUserSettings)()
        Assert.Equal("U1", loSettings.UserID)
        Reply(New MsgUserSettings With {.UserID = "U1", .Settings = "<Settings Layout='1'/>"})
        WaitUntil(Function() lbSuccess, "LoginSuccess was not raised")
        Return loHost
    End Function

#End Region

    <Fact>
    Public Sub LoginResponseAndUserSettingsRaiseLoginSuccess()
        Dim loHost As Host = StartHost("trader")
        Dim liSuccess As Integer = 0
        AddHandler loHost.LoginSuccess, Sub() Interlocked.Increment(liSuccess)

        Dim loLogin As MsgLogin = Sent(Of MsgLogin)()
        Assert.Equal("Firm", loLogin.Firm)
        Assert.Equal("trader", loLogin.Username)
        Assert.Equal("secret", loLogin.Password)
        Assert.Equal("Tests", loLogin.AppName)
        Assert.True(loLogin.FirstLogin)
        Reply(LoginResponse(loLogin, LoginResult.Success))

        ' The API answers with its connection settings, asks for the user's settings and the
        ' user list, and is logged in only once the settings have come.
        Sent(Of MsgConnectionSettings)()
        Dim loAsk As MsgUserSettings = Sent(Of MsgUserSettings)()
        Assert.Equal("", loAsk.Settings)
        Assert.Equal("U1", Sent(Of MsgAccountList)().UserID)
        Thread.Sleep(200)
        Assert.Equal(0, liSuccess)

        Reply(New MsgUserSettings With {.UserID = "U1", .Settings = "<Settings Layout='1'/>"})
        WaitUntil(Function() liSuccess = 1, "LoginSuccess was not raised")
        Assert.Equal("U1", loHost.UserID)
        Assert.True(loHost.IsInRole("Charting"))
        Assert.Equal("1", loHost.UserSettings.DocumentElement.GetAttribute("Layout"))
    End Sub

    <Fact>
    Public Sub RefusedLoginRaisesLoginFailure()
        Dim loHost As Host = StartHost("trader")
        Dim lbSuccess As Boolean = False
        Dim lenFailure As LoginResult = LoginResult.Success
        AddHandler loHost.LoginSuccess, Sub() lbSuccess = True
        AddHandler loHost.LoginFailure, Sub(penReason As LoginResult) lenFailure = penReason

        Reply(LoginResponse(Sent(Of MsgLogin)(), LoginResult.InvalidUser))
        WaitUntil(Function() lenFailure = LoginResult.InvalidUser, "LoginFailure was not raised")
        Assert.False(lbSuccess)
        Assert.Equal("", loHost.UserID)
    End Sub

    ''' <summary>
    ''' Loads the exchange list, the exchange's contracts and the contract's markets, answering
    ''' each request the API sends; returns the market.
    ''' </summary>
    Private Function MarketLoaded(ByVal poHost As Host) As Market
        Sent(Of MsgExchangeRequest)()
        Dim loExchanges As New MsgExchangeDetailsMulti
        loExchanges.Add(New MsgExchangeDetails2 With {.ExchangeID = "CME", .Description = "Chicago", .ContractType = ContractType.Future, .HasPermission = True})
        loExchanges.Add(New MsgExchangeDetails2 With {.ExchangeID = "EUX", .Description = "Eurex", .ContractType = ContractType.Future, .HasPermission = True})
        Reply(loExchanges)
        WaitUntil(Function() poHost.MarketData.Exchanges.Complete, "the exchange list did not complete")

        Dim loContracts As ContractList = poHost.MarketData.Exchanges("CME").Contracts
        Dim loContractRequest As MsgContractRequest = Sent(Of MsgContractRequest)()
        Assert.Equal("CME", loContractRequest.ExchangeID)
        Dim loContractDetails As New MsgContractDetailsMulti With {.ExchangeID = "CME"}
        loContractDetails.Add(New MsgContractDetails2 With {.ExchangeID = "CME", .ContractID = "ES", .Description = "E-mini S&P", .ContractType = ContractType.Future, .Currency = "USD"})
        ReplyTo(loContractRequest, loContractDetails)
        WaitUntil(Function() loContracts.Complete, "the contract list did not complete")

        Dim loMarkets As MarketList = loContracts("ES").Markets
        Dim loFilter As MsgMarketFilterRequest = Sent(Of MsgMarketFilterRequest)()
        Assert.Equal("ES", loFilter.ContractID)
        Dim loMarketDetails As New MsgMarketDetailsMulti With {.FilterID = loFilter.FilterID}
        For Each lsMonth As String In {"H", "M"}
            loMarketDetails.Add(New MsgMarketDetails With {.MarketID = "XCME_ES_" & lsMonth, .ExchangeID = "CME", .ContractID = "ES",
                                .Description = "ES " & lsMonth, .ContractType = ContractType.Future, .StrategyType = StrategyType.None,
                                .ExpiryDate = If(lsMonth = "H", 20250300, 20250600), .Numerator = 25, .Denominator = 100, .PriceCode = "", .TickValue = 12.5})
        Next
        ReplyTo(loFilter, loMarketDetails)
        WaitUntil(Function() loMarkets.Complete, "the market list did not complete")
        Return poHost.MarketData.Markets("XCME_ES_H")
    End Function

    ''' <summary>
    ''' Hands the API the user's account list, subscribes to the account and completes it with
    ''' its details, balance and one position in the market.
    ''' </summary>
    Private Function AccountLoaded(ByVal poHost As Host, ByVal poMarket As Market) As Account
        Dim lbListed As Boolean = False
        AddHandler poHost.Accounts.AccountListComplete, Sub(poAccounts As AccountList) lbListed = True
        Dim loListRequest As MsgAccountList = Sent(Of MsgAccountList)()
        Dim loList As New MsgAccountList2 With {.UserID = "U1"}
        loList.Accounts.Add(New MsgAccountList2.Account With {.AccountID = "A1", .Account = "Trading one"})
        ReplyTo(loListRequest, loList, New MsgAccountListComplete With {.UserID = "U1"})
        WaitUntil(Function() lbListed, "AccountListComplete was not raised")
        Dim loAccount As Account = poHost.Accounts("A1")

        loAccount.Subscribe()
        Dim loSubscribe As MsgAccountSubscribe = Sent(Of MsgAccountSubscribe)()
        Assert.Equal("A1", loSubscribe.Accounts.Single().AccountID)
        Dim loComplete As New MsgAccountComplete
        loComplete.AccountIDs.Add("A1")
        ReplyTo(loSubscribe,
                New MsgAccountDetails With {.AccountID = "A1", .Account = "Trading one", .Enabled = True},
                New MsgAccountUpdate2 With {.AccountID = "A1", .Status = AccountStatus.OK, .Balance = 10000, .RPL = 250},
                New MsgAccountPosition2 With {.AccountID = "A1", .MarketID = poMarket.MarketID, .Buys = 3, .Sells = 1, .WorkingBuys = 2},
                loComplete)
        WaitUntil(Function() loAccount.Complete, "the account did not complete")
        Return loAccount
    End Function

    <Fact>
    Public Sub ExchangesContractsAndMarketsLoad()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)

        Assert.Equal(2, loHost.MarketData.Exchanges.Count)
        Assert.Equal("Eurex", loHost.MarketData.Exchanges("EUX").Description)
        Dim loContract As Contract = loHost.MarketData.Exchanges("CME").Contracts("ES")
        Assert.Equal("E-mini S&P", loContract.Description)
        Assert.Equal(2, loContract.Markets.Count)
        Assert.Equal("ES H", loMarket.Description)
        Assert.Same(loContract, loMarket.Contract)
        Assert.Equal(5000.25, loMarket.ConvertTicks(500025), 6)
        Assert.Equal(500025, loMarket.ConvertPrice(5000.25))
    End Sub

    <Fact>
    Public Sub AccountListAndPositions()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)
        Dim loAccount As Account = AccountLoaded(loHost, loMarket)

        Assert.Equal(1, loHost.Accounts.Count)
        Assert.Equal(10000.0, loAccount.Balance)
        Dim loPosition As Position = loAccount.Positions(loMarket)
        Assert.Equal(2, loPosition.Net)
        Assert.Equal(2, loPosition.WorkingBuys)
        ' An open position wants prices to value it, so the API subscribes to the market's depth.
        Assert.Equal(loMarket.MarketID, Sent(Of MsgMarketDepthSubscribe)().MarketID)

        ' An account the server makes inaccessible is subscribed again when its details come back.
        Reply(New MsgAccountUpdate2 With {.AccountID = "A1", .Status = AccountStatus.NotAccessible, .Balance = 10000})
        WaitUntil(Function() loAccount.Status = AccountStatus.NotAccessible, "the update was not applied")
        Reply(New MsgAccountDetails With {.AccountID = "A1", .Account = "Trading one", .Enabled = True})
        Assert.Equal("A1", Sent(Of MsgAccountSubscribe)().Accounts.Single().AccountID)
    End Sub

    <Fact>
    Public Sub DepthSnapshotAndUpdates()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)
        Dim liUpdates As Integer = 0
        AddHandler loMarket.MarketDepthUpdate, Sub(poMarket As Market) Interlocked.Increment(liUpdates)

        loMarket.DepthSubscribe(DepthBuffer.Smart, DepthLevels.Normal)
        Dim loSubscribe As MsgMarketDepthSubscribe = Sent(Of MsgMarketDepthSubscribe)()
        Assert.Equal(("XCME_ES_H", "CME", "ES"), (loSubscribe.MarketID, loSubscribe.ExchangeID, loSubscribe.ContractID))
        Assert.Equal(DepthBuffer.Smart, loSubscribe.DepthBuffer)
        Assert.Equal(DepthLevels.Normal, loSubscribe.DepthLevels)

        Dim loDepth As New MsgMarketDepth With {.MarketID = "XCME_ES_H", .Mode = MarketMode.Open, .TotalTradedVolume = 100, .LastTradeTicks = 500000, .LastTradeVolume = 4}
        loDepth.UpdateDepthItem(BuySell.Buy, 499975, 7, 499975, 1, False)
        loDepth.UpdateDepthItem(BuySell.Buy, 500000, 5, 500000, 1, False)
        loDepth.UpdateDepthItem(BuySell.Sell, 500025, 3, 500025, 1, False)
        ReplyTo(loSubscribe, loDepth)
        WaitUntil(Function() liUpdates = 1, "the snapshot raised no depth update")
        Assert.Equal(2, loMarket.LastDepth.Bids.Count)
        Assert.Equal(500000, loMarket.LastDepth.Bids(0).Ticks)
        Assert.Equal(500025, loMarket.LastDepth.Offers(0).Ticks)
        Assert.Equal(3, loMarket.LastDepth.Offers(0).Volume)

        ' The best bid is taken out and a better offer comes in.
        Dim loBids As New MsgMarketDepthUpdate With {.MarketID = "XCME_ES_H", .BuySell = BuySell.Buy, .Sequence = 2}
        loBids.Items.Add(New MsgMarketDepthUpdate.DepthItem With {.Ticks = 500000, .Volume = 0})
        Dim loOffers As New MsgMarketDepthUpdate With {.MarketID = "XCME_ES_H", .BuySell = BuySell.Sell, .Sequence = 3}
        loOffers.Items.Add(New MsgMarketDepthUpdate.DepthItem With {.Ticks = 500000, .Volume = 9})
        ReplyTo(loSubscribe, loBids, loOffers)
        WaitUntil(Function() liUpdates = 3, "the updates raised no depth update")
        Assert.Equal(1, loMarket.LastDepth.Bids.Count)
        Assert.Equal(499975, loMarket.LastDepth.Bids(0).Ticks)
        Assert.Equal(2, loMarket.LastDepth.Offers.Count)
        Assert.Equal(500000, loMarket.LastDepth.Offers(0).Ticks)
        Assert.Equal(9, loMarket.LastDepth.Offers(0).Volume)
    End Sub

    <Fact>
    Public Sub TradeValueAndTradeVolumeComeBackAfterASnapshotWithout()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)
        Dim liUpdates As Integer = 0
        Dim loVolumes As New List(Of Market.TradeVolume)
        AddHandler loMarket.MarketDepthUpdate, Sub(poMarket As Market) Interlocked.Increment(liUpdates)
        AddHandler loMarket.MarketTradeVolume, Sub(poMarket As Market, poVolume As Market.TradeVolume)
                                                   SyncLock loVolumes
                                                       loVolumes.Add(poVolume)
                                                   End SyncLock
                                               End Sub
        loMarket.DepthSubscribe(DepthBuffer.Smart, DepthLevels.Normal)
        Dim loSubscribe As MsgMarketDepthSubscribe = Sent(Of MsgMarketDepthSubscribe)()
        ' A last trade, a snapshot with none and no settlement, then the same last trade again.
        ReplyTo(loSubscribe, New MsgMarketDepth With {.MarketID = "XCME_ES_H", .Mode = MarketMode.Open, .LastTradeTicks = 500000, .LastTradeVolume = 4},
                             New MsgMarketDepth With {.MarketID = "XCME_ES_H", .Mode = MarketMode.Open},
                             New MsgMarketDepth With {.MarketID = "XCME_ES_H", .Mode = MarketMode.Open, .LastTradeTicks = 500000, .LastTradeVolume = 4})
        WaitUntil(Function() liUpdates = 3, "the snapshots raised no depth update")
        Assert.True(CBool(GetType(Market).GetProperty("HasTradeValue", Flags).GetValue(loMarket)))

        ' An incremental trade volume is kept in the market's set and handed on.
        Dim loChange As New MsgMarketTradeVolume With {.MarketID = "XCME_ES_H", .Complete = False}
        loChange.UpdateVolume(500000, 6, Date.Today)
        ReplyTo(loSubscribe, loChange)
        WaitUntil(Function() loVolumes.Count = 1, "MarketTradeVolume was not raised")
        Assert.Equal(1, loVolumes(0).Count)
        Assert.Equal(6, loMarket.LastTradeVolume.Item("500000").Volume)
    End Sub

    <Fact>
    Public Sub OrderSubmittedRevisedPulledAndFilled()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)
        Dim loAccount As Account = AccountLoaded(loHost, loMarket)
        Dim loFills As New List(Of Order.Trade)
        AddHandler loHost.Accounts.OrderFill, Sub(poAccount As Account, poPosition As Position, poOrder As Order, poTrade As Order.Trade)
                                                  SyncLock loFills
                                                      loFills.Add(poTrade)
                                                  End SyncLock
                                              End Sub

        Dim loOrder As Order = loAccount.Positions(loMarket).SubmitNewOrder(BuySell.Buy, PriceType.Limit, TimeType.Normal, 5, 5000.0R)
        Dim loSubmission As MsgOrderSubmission2 = Sent(Of MsgOrderSubmission2)()
        Assert.Equal(("A1", "XCME_ES_H", "CME"), (loSubmission.AccountID, loSubmission.MarketID, loSubmission.ExchangeID))
        Dim loSubmitted As MsgOrderSubmission2.Order = loSubmission.Orders.Single()
        Assert.Equal(loOrder.UniqueID, loSubmitted.UniqueID)
        Assert.Equal((BuySell.Buy, PriceType.Limit, 5, 500000), (loSubmitted.BuySell, loSubmitted.PriceType, loSubmitted.Volume, loSubmitted.LimitTicks))
        Assert.Equal(ResponsePending.Submission, loOrder.ResponsePending)

        Dim loWorking As New MsgOrderUpdate With {.UniqueID = loOrder.UniqueID, .AccountID = "A1", .MarketID = "XCME_ES_H", .ExchangeID = "CME",
                                                  .BuySell = BuySell.Buy, .PriceType = PriceType.Limit, .TimeType = TimeType.Normal,
                                                  .Status = OrderStatus.Working, .ResponsePending = ResponsePending.None, .Change = OrderChange.SubmissionSuccess,
                                                  .CurrentVolume = 5, .NewVolume = 5, .WorkingVolume = 5, .CurrentLimitTicks = 500000, .NewLimitTicks = 500000}
        ReplyTo(loSubmission, Updates(loWorking))
        WaitUntil(Function() loOrder.IsWorking, "the order did not start working")

        ' A refused revision leaves the order working as it was.
        Assert.True(loOrder.ReviseTicks(4, 499950))
        Sent(Of MsgOrderRevision2)()
        ReplyTo(loSubmission, Updates(New MsgOrderUpdateFailed With {.UniqueID = loOrder.UniqueID, .Change = OrderChange.RevisionFailed, .ResponsePending = ResponsePending.None}))
        WaitUntil(Function() loOrder.ResponsePending = ResponsePending.None, "the failed revision was not applied")
        Assert.Equal((True, 5, 500000, 500000), (loOrder.IsWorking, loOrder.WorkingVolume, loOrder.CurrentLimitTicks, loOrder.NewLimitTicks))

        Assert.True(loOrder.ReviseTicks(5, 499975))
        Dim loRevised As MsgOrderRevision2.Order = Sent(Of MsgOrderRevision2)().Orders.Single()
        Assert.Equal((loOrder.UniqueID, 5, 499975), (loRevised.UniqueID, loRevised.Volume, loRevised.LimitTicks))
        Assert.Equal(ResponsePending.Revision, loOrder.ResponsePending)
        Assert.False(loOrder.ReviseTicks(4, 499975), "a second revision went out while the first was pending")
        ReplyTo(loSubmission, Updates(Status(loOrder, OrderChange.RevisionSuccess, OrderStatus.Working, 5, 499975)))
        WaitUntil(Function() loOrder.CurrentLimitTicks = 499975, "the revision was not applied")
        Assert.Equal(ResponsePending.None, loOrder.ResponsePending)

        ReplyTo(loSubmission, Updates(New MsgOrderUpdateTrade With {.UniqueID = loOrder.UniqueID, .Change = OrderChange.Trade, .Status = OrderStatus.Working,
                                                                    .Volume = 2, .Ticks = 499975, .WorkingVolume = 3, .TotalFillVolume = 2}))
        WaitUntil(Function() loFills.Count = 1, "OrderFill was not raised")
        ' The count is raised before the trade is stored, so the trade is read once the handler is done.
        SyncLock loFills
            Assert.Equal((2, 499975), (loFills(0).Volume, loFills(0).Ticks))
        End SyncLock
        Assert.Equal((2, 3), (loOrder.TotalFillVolume, loOrder.WorkingVolume))

        Assert.True(loOrder.Pull())
        Assert.Equal(loOrder.UniqueID, Sent(Of MsgOrderPull2)().Orders.Single().UniqueID)
        ReplyTo(loSubmission, Updates(Status(loOrder, OrderChange.PullSuccess, OrderStatus.Finished, 0, 499975)))
        WaitUntil(Function() loOrder.Status = OrderStatus.Finished, "the pull was not applied")
        Assert.Equal(0, loOrder.WorkingVolume)
    End Sub

    <Fact>
    Public Sub ChartDataBatchIsReadIntoBars()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)
        ' Days already in the chart cache are not asked for again, so the cache starts empty.
        Dim lsCache As String = CStr(GetType(Host).Assembly.GetType("T4.API.ChartDataCacheManager").GetMethod("GetConfiguredDiskCache").Invoke(Nothing, Nothing))
        If IO.File.Exists(lsCache) Then IO.File.Delete(lsCache)
        Dim ldTradeDate As Date = Date.Today.AddDays(-3)
        Dim loDone As New ManualResetEvent(False)

        Dim loRequest As IChartDataRequest = loMarket.BeginRequestChartData(ldTradeDate, ldTradeDate, ChartDataType.Minute, Sub(poRequest As IChartDataRequest) loDone.Set())

        ' Chart data has a connection of its own, which logs in as the main one did.
        Dim loChartLogin As MsgLogin = Sent(Of MsgLogin)()
        ReplyTo(loChartLogin, LoginResponse(loChartLogin, LoginResult.Success))
        Dim loAsk As MsgChartDataBatchRequest = Sent(Of MsgChartDataBatchRequest)()
        Assert.Equal(("CME", "ES", "XCME_ES_H", ChartDataType.Minute), (loAsk.ExchangeID, loAsk.ContractID, loAsk.MarketID, loAsk.DataType))
        Assert.Equal((ldTradeDate, ldTradeDate), (loAsk.TradeDateStart, loAsk.TradeDateEnd))

        Dim loStream As New IO.MemoryStream
        Dim loWriter As ChartDataWriter = ChartDataWriter.CreateChartDataWriter(loStream, ldTradeDate, "XCME_ES_H", ChartDataFormat.T4Bin, ChartDataType.Minute)
        Dim ldOpen As Date = ldTradeDate.AddHours(9)
        loWriter.SaveTradeBar(ldOpen.Ticks, ldOpen.AddMinutes(1).Ticks, 500000, 500050, 499975, 500025, 12, 5, 7, 4, 2, 2, 25, 100, "", 12.5)
        loWriter.SaveTradeBar(ldOpen.AddMinutes(1).Ticks, ldOpen.AddMinutes(2).Ticks, 500025, 500075, 500025, 500075, 8, 3, 5, 3, 1, 2, 25, 100, "", 12.5)
        loWriter.Dispose()
        Dim loBatch As New MsgChartDataBatch With {.RequestID = loAsk.RequestID, .Status = ChartRequestStatus.Success, .ExchangeID = "CME", .ContractID = "ES",
                                                   .MarketID = "XCME_ES_H", .DataType = ChartDataType.Minute, .TradeDateStart = ldTradeDate, .TradeDateEnd = ldTradeDate}
        loBatch.BatchData.Add(New MsgChartDataBatch.MarketData With {.MarketID = "XCME_ES_H", .TradeDate = ldTradeDate, .TTV = 20, .DataFormat = ChartDataFormat.Binary, .BinData = loStream.ToArray()})
        ReplyTo(loAsk, loBatch)
        Assert.True(loDone.WaitOne(10000), "the chart data request did not complete")

        Assert.Equal(ChartDataRequestStatus.Complete, loRequest.Status)
        Dim loData As MarketChartData = loRequest.Data
        Dim loBars As New List(Of (Integer, Integer, Integer, Integer, Integer))
        Dim loTimes As New List(Of Date)
        While loData.Read()
            If loData.Change = ChartDataChange.TradeBar Then
                loBars.Add((loData.OpenTicks, loData.HighTicks, loData.LowTicks, loData.CloseTicks, loData.BarVolume))
                loTimes.Add(loData.BarStartTime)
            End If
        End While
        Assert.Equal({(500000, 500050, 499975, 500025, 12), (500025, 500075, 500025, 500075, 8)}, loBars)
        Assert.Equal(TimeSpan.FromMinutes(1), loTimes(1) - loTimes(0))
        Assert.Equal(ldTradeDate, loTimes(0).Date)
    End Sub

    <Fact>
    Public Sub ChartDataUnusedForThirtyDaysIsPurged()
        Dim loType As Type = GetType(Host).Assembly.GetType("T4.API.ChartDataCacheManager")
        Dim lsFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".dat")
        Dim loConn As Data.Common.DbConnection = CType(loType.GetMethod("CreateCacheFile", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {lsFile}), Data.Common.DbConnection)
        Try
            Dim loCommand As Data.Common.DbCommand = loConn.CreateCommand()
            loCommand.CommandText = "INSERT INTO chart_data (market_id, trade_date, start_time, end_time, last_ref_date_time, data_type) VALUES ('XCME_ES_H', '20240315', '00:00', '00:00', " & Now.AddDays(-40).Ticks & ", 1);"
            loCommand.ExecuteNonQuery()
            Invoke(FormatterServices.GetUninitializedObject(loType), "PurgeOldData", loConn, Nothing)
            loCommand.CommandText = "SELECT COUNT(*) FROM chart_data;"
            Assert.Equal(0L, CLng(loCommand.ExecuteScalar()))
        Finally
            loConn.Dispose()
            IO.File.Delete(lsFile)
        End Try
    End Sub

    <Fact>
    Public Sub FailedChartRepliesFailTheirRequests()
        Dim loHost As Host = LoggedIn()
        Dim loMarket As Market = MarketLoaded(loHost)
        Dim loDone As New AutoResetEvent(False)
        Dim ldTradeDate As Date = Date.Today.AddDays(-3)

        Dim loActive As ActiveMarketRequest = loMarket.Contract.BeginRequestActiveMarket(ldTradeDate, Sub(poRequest As ActiveMarketRequest) loDone.Set())
        Dim loChartLogin As MsgLogin = Sent(Of MsgLogin)()
        ReplyTo(loChartLogin, LoginResponse(loChartLogin, LoginResult.Success))
        Dim loAsk As MsgChartContractDataRequest = Sent(Of MsgChartContractDataRequest)()
        ReplyTo(loAsk, New MsgChartContractData With {.RequestID = loAsk.RequestID, .Status = ChartRequestStatus.Failed, .TradeDate = loAsk.TradeDate})
        Assert.True(loDone.WaitOne(10000), "the active market request did not complete")
        Assert.Equal((ChartDataRequestStatus.Failure, "Request failed at the server."), (loActive.Status, loActive.StatusMessage))

        Dim loVolume As ChartDataMarketVolumeRequest = loMarket.Contract.BeginRequestMarketTradeVolumeData(ldTradeDate, Sub(poRequest As ChartDataMarketVolumeRequest) loDone.Set())
        loAsk = Sent(Of MsgChartContractDataRequest)()
        ReplyTo(loAsk, New MsgChartContractData With {.RequestID = loAsk.RequestID, .Status = ChartRequestStatus.Failed, .TradeDate = loAsk.TradeDate})
        Assert.True(loDone.WaitOne(10000), "the trade volume request did not complete")
        Assert.Equal((ChartDataRequestStatus.Failed, "Request failed at the server."), (loVolume.Status, loVolume.StatusMessage))
    End Sub

    <Fact>
    Public Sub AnotherUserLogsInWithItsNewPassword()
        Dim loHost As Host = LoggedIn()
        loHost.Users.LoginUser("second", "old", "fresh")
        Dim loLogin As MsgLogin = Sent(Of MsgLogin)(Function(m) m.Username = "second")
        Assert.Equal(("old", "fresh"), (loLogin.Password, loLogin.NewPassword))
    End Sub

    Private Shared Function Updates(ByVal poUpdate As MsgOrderUpdateBase) As MsgOrderUpdateMulti
        Dim loUpdates As New MsgOrderUpdateMulti With {.AccountID = "A1", .MarketID = "XCME_ES_H"}
        loUpdates.Add(poUpdate)
        Return loUpdates
    End Function

    Private Shared Function Status(ByVal poOrder As Order, ByVal penChange As OrderChange, ByVal penStatus As OrderStatus, ByVal piWorking As Integer, ByVal piLimitTicks As Integer) As MsgOrderUpdateStatus
        Return New MsgOrderUpdateStatus With {.UniqueID = poOrder.UniqueID, .Change = penChange, .Status = penStatus, .ResponsePending = ResponsePending.None,
                                              .PriceType = PriceType.Limit, .CurrentVolume = 5, .NewVolume = 5, .WorkingVolume = piWorking,
                                              .CurrentLimitTicks = piLimitTicks, .NewLimitTicks = piLimitTicks}
    End Function

End Class
