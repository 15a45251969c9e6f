' Chart granularities Tick through TickChange are numbered implicitly 0 to 6, then ActiveMarket is
' 7.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ChartDataType
Tick
Second
Minute
Hour
Day
TPO
TickChange
    ActiveMarket = 7
End Enum 'ChartDataType
