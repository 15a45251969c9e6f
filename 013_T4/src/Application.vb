''' <summary>
''' Application codes counting up from None at -1, so API is 0 and DataExport is 16.
''' </summary>
Public Enum Application
	None = -1
	[API]
	UserHandler
	AccountHandler
	ExchangeHandler
	RemoteDataHandler
	AccountLoader
	DataImportHandler
	LicenseHandler
	ExchangeMaster
	NewsHandler
	Website
	SelfReg
	LetItTrade
	Simulator
	ChartServer
	Billing
	DataExport
End Enum
