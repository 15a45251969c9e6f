''' <summary>
''' Requesting application kinds numbered 0 to 6 from Unknown; T4CHART aliases Chart, value 1.
''' </summary>
Public Enum ChartDataRequestApplication
	Unknown
	[Chart]
	MarketProfile
	QuoteBoard
	[API]
	Spreader
	OptionSheet
	T4CHART = Chart
End Enum 'ChartDataRequestApplication
