''' <summary>
''' Implicit values 0 to 9 end at All; ExecuteAndQuotePro jumps to 11, so no member has 10.
''' </summary>
Public Enum DriverMode
	QuoteOnly
	ExecuteOnly			   'same as admin only
	ExecuteAndQuote		   'BrokerAPI & DealerAPI
	ChartData
	Heartbeat
	TraceUsers
	WebTrader
	AdminUsers
	WebSite
	All					 'used for NumDriverCalls == -1, all drivers are used
	[ExecuteAndQuotePro] = 11    'BrokerAPI & DealerAPI with Orders-Only Heartbeats
	StandardAccount = ExecuteAndQuote
	API = ExecuteAndQuote
	T4TradingLive = ExecuteAndQuote
	ExecOnly = ExecuteOnly
	SLAVE = ExecuteOnly
	FX_ONLY = QuoteOnly
	ChartDataClient = ChartData
	HEARTBEAT_TEST = Heartbeat
	FX_Prices = ExecuteAndQuotePro
	BCClear = WebTrader
	T4Price = WebSite
End Enum
