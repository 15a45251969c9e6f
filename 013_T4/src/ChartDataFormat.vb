' Chart data encodings 0 to 2; FormatBin and Binary both alias T4Bin, value 2.
Imports System.Reflection

<Obfuscation(Feature:="renaming", Exclude:=True)> _
Public Enum ChartDataFormat
	CSV = 0
	T4C = 1
	T4Bin = 2
	FormatBin = T4Bin
	Binary = T4Bin
End Enum 'ChartDataFormat
