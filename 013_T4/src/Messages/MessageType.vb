Namespace Messages
    ''' <summary>
    ''' The wire type code of each message. Several names share one value where callers spell the
    ''' same message differently, so that every routing switch that names it reaches the same
    ''' handler. Heartbeat, HeartbeatResponse, MessageArray, TraceSubscribe and TraceMessage keep
    ''' the codes of the trace listener's own message set.
    ''' </summary>
    Public Enum MessageType
        Unknown = -1

        ' Connection and session.
        Heartbeat = 0
        HeartbeatResponse = 1
        HEARTBEAT_RESPONSE = HeartbeatResponse
        ''' <summary>Sent by a side that is about to close; Host also queues it locally as Disconnected.</summary>
        Disconnect = 2
        Disconnected = Disconnect
        ConnectionStatus = 3
        Compressed = 4
        Raw = 5
        msgRawData = Raw
        OTRawData = Raw
        LOGIN = 10
        LoginResponse = 11
        LOGIN_RESPONSE = LoginResponse
        VERSION_REQUEST = 12
        ConnectionSettings = 13
        UserSettings = 14
        ChangePassword = 15
        ChangePasswordResponse = 16
        Notification = 17

        MessageArray = 50
        [Array] = MessageArray

        ' The JSON gateway's message kinds.
        OTLogin = 60
        OTStat = 61
        OTHBPrim = 62
        OTItem = 63
        OTDel = 64
        OTRefresh = 65

        ' Trace and performance monitoring. Host routes the first name of each pair and the
        ' performance monitor switches on the second.
        TraceSubscribe = 70
        TraceMessage = 71
        ftFormattedMEssage = TraceMessage
        HostingMessage = 72
        ftPerformanceMulti = HostingMessage
        UserLoginAttempts = 73
        ftPortStatus = UserLoginAttempts
        TracePerformance = 74
        PerformanceSubscribe = 75
        PerformanceCounter = 76
        PerformanceUpdate = 77

        ' Accounts. Host routes the second name of each pair to the account list, which switches
        ' on the first.
        AccountList = 100
        AccountList2 = 101
        AccountListComplete = 102
        AccountSubscribe = 103
        AccountDetails = 104
        BulkAccountRow = AccountDetails
        AccountDetails2 = 105
        PositionRow = AccountDetails2
        AccountUpdate = 106
        AccountPosition = 107
        AccountComplete = 108
        SubscribeCompleted = AccountComplete
        AccountSnapshot = 109
        ResetPosition = AccountSnapshot
        AccountDayChange = 110
        ResetTrade = AccountDayChange
        AccountNotify = 111
        TradeRow = AccountNotify

        ' Orders. OrderUpdate names both the update batch and the full order update inside it; the
        ' batch reads its items with its own factory.
        OrderUpdate = 200
        OrderUpdate2 = 201
        OrderUpdateMulti = OrderUpdate2
        OrderFailed = 202
        OrderStatus = 203
        OrderTrade = 204
        OrderTradeLeg = 205
        OrderHistory = 206
        OrderRow = OrderHistory
        OrderHistory2 = 207
        Order = OrderHistory2
        OrderHistoryItem = 208
        OrderPerformance = 209
        OrderMgmt = OrderPerformance
        OrderSubmission = 210
        OrderSubmission2 = 211
        OrderRevise = 212
        OrderRevision2 = 213
        OrderPull = 214
        OrderPull2 = 215
        OrderStatusRequest = 216
        OrderTag = 217
        OrderHistoryRequest = 218

        ' Exchanges and contracts. The exchange list takes contract details through the names
        ' that market data hands on to it.
        ExchangeRequest = 300
        EXCHANGE_DETAILS = 301
        EXCHANGE_DETAILS_MULTI = 302
        ContractRequest = 303
        BROKER_ENTITLEMENT_RESP = 304
        MsgContractDetails2 = BROKER_ENTITLEMENT_RESP
        ECBO_CONTROLS_RESP = 305
        MsgContractDetailsMulti = ECBO_CONTROLS_RESP
        EXCHANGE_CONTROLS_RESP = 306
        MARKET_CONTROLS_RESP = 307
        ORDERBOOK_CONTROLS_RESP = 308
        TRADER_CONTROLS_RESP = 309
        GET_EXCHANGE_TIMES_RESP = 310
        EXCHANGE_TIME_NOTICE = 311
        Exchange = 312
        MarketExchange = 313

        ' Markets. The depth stream shares Host's market names, so all of it goes through the
        ' same receive priority and keeps its order.
        MARKET_DETAILS = 401
        MARKET_DETAILS_CHG = 402
        MARKET_DEPTH = 403
        MsgMarketDepth = MARKET_DEPTH
        MarketDepth = MARKET_DEPTH
        MARKET_DEPTH_UPDATE = 404
        MarketChange = MARKET_DEPTH_UPDATE
        MARKET_DEPTH_TRADE = 405
        MarketTrade = MARKET_DEPTH_TRADE
        MARKET_DETAILS_MULTI = 406
        MARKET_SETTLEMENT = 407
        MsgMarketSettlement = MARKET_SETTLEMENT
        MarketPrice = MARKET_SETTLEMENT
        MARKET_HIGHLOW = 408
        MsgMarketHighLow = MARKET_HIGHLOW
        MarketLevel1Changes = MARKET_HIGHLOW
        MARKET_SNAPSHOT = 409
        MarketAggregatedDepth = MARKET_SNAPSHOT
        MARKET_IDENT = 410
        MARKET_RFQ = 411
        MARKET_TRADEVOLUME = 412
        MsgMarketTradeVolume = MARKET_TRADEVOLUME
        MarketVolume = MARKET_TRADEVOLUME
        ''' <summary>Host sends this name on the quote connection when quotes and orders are split.</summary>
        MarketDepthSubscribe = 413
        SubmitOrder = MarketDepthSubscribe
        MARKET_TRADEHISTORY = 414
        MsgMarketTradeHistory = MARKET_TRADEHISTORY
        MarketTradeAggregated = MARKET_TRADEHISTORY
        MARKET_DEPTH2 = 415
        MsgMarketDepth2 = MARKET_DEPTH2
        MarketBook = MARKET_DEPTH2
        MarketFilterRequest = 416
        MARKET_SETTLEMENT2 = 417
        MsgMarketSettlement2 = MARKET_SETTLEMENT2
        MarketOrderBook = MARKET_SETTLEMENT2
        MARKET_HIGHLOW2 = 418
        MsgMarketHighLow2 = MARKET_HIGHLOW2
        MarketOrderChain = MARKET_HIGHLOW2
        MARKET_PRICELIMITS = 419
        MsgMarketPriceLimits = MARKET_PRICELIMITS
        MarketResetBuffers = MARKET_PRICELIMITS
        MarketHeartbeat = 420
        MarketTradeCondition = 421
        MarketTradeRequest = 422
        MarketTradeResponse = 423
        MarketRequestComplete = 424

        ' Chart data, on the chart connection.
        ChartDataBatchRequest = 500
        ChartContractDataRequest = 501
        ChartTradeDataResponse = 502
        ChartDailyVolResponse = 503
        ChartTickDataResponse = 504
        ChartBarDataResponse = 505
    End Enum

    ''' <summary>
    ''' Which connection log switch covers a message. System messages are logged by what they
    ''' carry.
    ''' </summary>
    Public Enum MessageCategory
        Misc = 0
        System = 1
        AccountData = 2
        OrderData = 3
        DepthData = 4
    End Enum
End Namespace
