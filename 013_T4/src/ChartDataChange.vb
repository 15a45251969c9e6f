' Kinds of chart data change, numbered 0 to 13 with None as zero and no aliases.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ChartDataChange
None = 0
Trade = 1
Quote = 2
MarketMode = 3
Settlement = 4
TradeBar = 5
TradeDate = 6
TPO = 7
TickChange = 8
RFQ = 9
HeldSettlement = 10
ClearedVolume = 11
OpenInterest = 12
VWAP = 13
End Enum 'ChartDataChange
