Namespace Messages
    Partial Public Class Message
        ''' <summary>
        ''' The empty message of each type code that names a message class.
        ''' </summary>
        Private Shared Function NewMessage(ByVal penType As MessageType) As Message
            Select Case penType
                Case MessageType.Heartbeat
                    Return New MsgHeartbeat
                Case MessageType.HeartbeatResponse
                    Return New MsgHeartbeatResponse
                Case MessageType.Disconnect
                    Return New MsgDisconnecting
                Case MessageType.LOGIN
                    Return New MsgLogin
                Case MessageType.LoginResponse
                    Return New MsgLoginResponse
                Case MessageType.ConnectionSettings
                    Return New MsgConnectionSettings
                Case MessageType.UserSettings
                    Return New MsgUserSettings
                Case MessageType.ChangePassword
                    Return New MsgChangePassword
                Case MessageType.ChangePasswordResponse
                    Return New MsgChangePasswordResponse
                Case MessageType.Notification
                    Return New MsgNotification
                Case MessageType.TraceSubscribe
                    Return New MsgTraceSubscribe
                Case MessageType.PerformanceSubscribe
                    Return New MsgPerformanceSubscribe
                Case MessageType.TraceMessage
                    Return New MsgTraceMessage
                Case MessageType.TracePerformance
                    Return New MsgTracePerformance
                Case MessageType.HostingMessage
                    Return New MsgTracePerformanceMulti
                Case MessageType.UserLoginAttempts
                    Return New MsgTracePortStatus
                Case MessageType.AccountList
                    Return New MsgAccountList
                Case MessageType.AccountList2
                    Return New MsgAccountList2
                Case MessageType.AccountListComplete
                    Return New MsgAccountListComplete
                Case MessageType.AccountSubscribe
                    Return New MsgAccountSubscribe
                Case MessageType.AccountDetails
                    Return New MsgAccountDetails
                Case MessageType.AccountDetails2
                    Return New MsgAccountDetails2
                Case MessageType.AccountUpdate
                    Return New MsgAccountUpdate2
                Case MessageType.AccountPosition
                    Return New MsgAccountPosition2
                Case MessageType.AccountComplete
                    Return New MsgAccountComplete
                Case MessageType.AccountSnapshot
                    Return New MsgAccountSnapshot
                Case MessageType.AccountDayChange
                    Return New MsgAccountDayChange
                Case MessageType.AccountNotify
                    Return New MsgAccountNotify
                Case MessageType.OrderStatus
                    Return New MsgOrderUpdateStatus
                Case MessageType.OrderTrade
                    Return New MsgOrderUpdateTrade
                Case MessageType.OrderTradeLeg
                    Return New MsgOrderUpdateTradeLeg
                Case MessageType.OrderFailed
                    Return New MsgOrderUpdateFailed
                Case MessageType.OrderUpdate
                    Return New MsgOrderUpdateMulti
                Case MessageType.OrderUpdate2
                    Return New MsgOrderUpdateMulti2
                Case MessageType.OrderPerformance
                    Return New MsgOrderPerformance3
                Case MessageType.OrderHistoryRequest
                    Return New MsgOrderHistoryRequest
                Case MessageType.OrderHistoryItem
                    Return New MsgOrderHistoryItem2
                Case MessageType.OrderHistory2
                    Return New MsgOrderHistory2
                Case MessageType.OrderHistory
                    Return New MsgOrderHistory
                Case MessageType.OrderSubmission2
                    Return New MsgOrderSubmission2
                Case MessageType.OrderRevision2
                    Return New MsgOrderRevision2
                Case MessageType.OrderPull2
                    Return New MsgOrderPull2
                Case MessageType.OrderTag
                    Return New MsgOrderTag
                Case MessageType.ExchangeRequest
                    Return New MsgExchangeRequest
                Case MessageType.EXCHANGE_DETAILS
                    Return New MsgExchangeDetails2
                Case MessageType.EXCHANGE_DETAILS_MULTI
                    Return New MsgExchangeDetailsMulti
                Case MessageType.ContractRequest
                    Return New MsgContractRequest
                Case MessageType.MsgContractDetails2
                    Return New MsgContractDetails2
                Case MessageType.MsgContractDetailsMulti
                    Return New MsgContractDetailsMulti
                Case MessageType.MarketFilterRequest
                    Return New MsgMarketFilterRequest
                Case MessageType.MARKET_DETAILS
                    Return New MsgMarketDetails
                Case MessageType.MARKET_DETAILS_MULTI
                    Return New MsgMarketDetailsMulti
                Case MessageType.MARKET_IDENT
                    Return New MsgMarketIdent
                Case MessageType.MarketDepthSubscribe
                    Return New MsgMarketDepthSubscribe
                Case MessageType.MARKET_DEPTH_TRADE
                    Return New MsgMarketDepthTrade2
                Case MessageType.MARKET_DEPTH_UPDATE
                    Return New MsgMarketDepthUpdate
                Case MessageType.MARKET_DEPTH2
                    Return New MsgMarketDepth2
                Case MessageType.MARKET_HIGHLOW
                    Return New MsgMarketHighLow
                Case MessageType.MARKET_HIGHLOW2
                    Return New MsgMarketHighLow2
                Case MessageType.MARKET_PRICELIMITS
                    Return New MsgMarketPriceLimits
                Case MessageType.MARKET_SETTLEMENT
                    Return New MsgMarketSettlement
                Case MessageType.MARKET_SETTLEMENT2
                    Return New MsgMarketSettlement2
                Case MessageType.MARKET_SNAPSHOT
                    Return New MsgMarketSnapshot
                Case MessageType.MARKET_RFQ
                    Return New MsgMarketRFQ
                Case MessageType.ChartDataBatchRequest
                    Return New MsgChartDataBatchRequest
                Case MessageType.ChartContractDataRequest
                    Return New MsgChartContractDataRequest
                Case MessageType.ChartTradeDataResponse
                    Return New MsgChartDataBatch
                Case MessageType.ChartDailyVolResponse
                    Return New MsgChartContractData
                Case MessageType.ChartTickDataResponse
                    Return New MsgChartData
                Case MessageType.ChartBarDataResponse
                    Return New MsgChartDataDay
                Case MessageType.Raw
                    Return New MsgRawData
                Case MessageType.Compressed
                    Return New MsgCompressed
                Case MessageType.MessageArray
                    Return New MessageArray
                Case MessageType.OrderSubmission
                    Return New MsgOrderSubmission
                Case MessageType.OrderRevise
                    Return New MsgOrderRevision
                Case MessageType.OrderPull
                    Return New MsgOrderPull
                Case MessageType.OrderStatusRequest
                    Return New MsgOrderStatusRequest
                Case MessageType.MARKET_DEPTH
                    Return New MsgMarketDepth
                Case MessageType.MARKET_TRADEVOLUME
                    Return New MsgMarketTradeVolume
                Case MessageType.MARKET_TRADEHISTORY
                    Return New MsgMarketTradeHistory
                Case Else
                    Return Nothing
            End Select
        End Function
    End Class
End Namespace
